// Stand-in for CefSharp.WinForms.ChromiumWebBrowser: a plain WinForms control, no Chromium inside. It loads pages from
// files, loopback/HTTP servers and registered schemes (ChromiumWebBrowser.Loading.cs), draws their words, links and
// images as text, and raises the handler calls CEF would: request, resource, load, display, download, find, keyboard,
// focus, context menu, popup, life span and beforeunload dialog. It runs no JavaScript.
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using CefSharp.WinForms.Internals;

namespace CefSharp.WinForms
{
    public partial class ChromiumWebBrowser : Control, IWebBrowser
    {
        private static readonly object LogLock = new object();
        private readonly Browser _browser;
        private Page _page = Page.Empty;
        private string _pendingUrl;
        private double _zoomLevel;
        private Form _devTools;
        private string[] _findMatches = new string[0];
        private int[] _findOffsets = new int[0];
        private int _findActive;

        public ChromiumWebBrowser(string address)
        {
            _browser = new Browser(this);
            _pendingUrl = address;
            SetStyle(ControlStyles.Selectable | ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer, true);
            BackColor = Color.White;
        }

        /// <summary>Whether WriteToLog also prints to the console.</summary>
        public static bool ActivateConsole { get; set; }

        /// <summary>Whether WriteToLog appends to the CEF log file named in the CefSettings.</summary>
        public static bool WriteToLogFile { get; set; }

        public static void WriteToLog(string message, int instanceNumber)
        {
            var line = DateTime.Now.ToString("HH:mm:ss.fff") + " [" + instanceNumber + "] " + message;
            if (ActivateConsole)
            {
                Console.WriteLine(line);
            }
            var logFile = Cef.Settings?.LogFile;
            if (WriteToLogFile && !string.IsNullOrEmpty(logFile))
            {
                try
                {
                    lock (LogLock)
                    {
                        File.AppendAllText(logFile, line + Environment.NewLine);
                    }
                }
                catch (IOException)
                {
                    // the log is best effort, as CEF's own
                }
                catch (UnauthorizedAccessException)
                {
                }
            }
        }

        public IBrowserSettings BrowserSettings { get; } = new BrowserSettings();
        public IJavascriptObjectRepository JavascriptObjectRepository { get; } = new JavascriptObjectRepository();
        public IRequestHandler RequestHandler { get; set; }
        public ILoadHandler LoadHandler { get; set; }
        public IDisplayHandler DisplayHandler { get; set; }
        public ILifeSpanHandler LifeSpanHandler { get; set; }
        public IContextMenuHandler MenuHandler { get; set; }
        public IKeyboardHandler KeyboardHandler { get; set; }
        public IDownloadHandler DownloadHandler { get; set; }
        public IFindHandler FindHandler { get; set; }
        public IFocusHandler FocusHandler { get; set; }
        public IJsDialogHandler JsDialogHandler { get; set; }

        public event EventHandler<IsBrowserInitializedChangedEventArgs> IsBrowserInitializedChanged;

        public bool IsBrowserInitialized { get; private set; }

        /// <summary>Address of the page shown; empty before the first page.</summary>
        public string Address { get; private set; } = "";

        public bool CanGoBack => _historyIndex > 0;

        /// <summary>Marks this control's browser as a popup of another one.</summary>
        public void SetAsPopup()
        {
            _browser.IsPopup = true;
        }

        /// <summary>
        /// Runs the action on the UI thread and waits for it. Returns false instead of waiting on when the UI thread does
        /// not get to it in time (it may be waiting for this thread) or the control is gone.
        /// </summary>
        public bool InvokeSafety(Action action)
        {
            if (!InvokeRequired)
            {
                action();
                return true;
            }
            if (IsDisposed || Disposing || !IsHandleCreated)
            {
                return false;
            }
            var result = BeginInvoke(action);
            if (!result.AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(10)))
            {
                return false;
            }
            EndInvoke(result);
            return true;
        }

        /// <summary>The browser exists once the control has its window; a load asked for before then starts now.</summary>
        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            if (IsBrowserInitialized)
            {
                return;
            }
            if (!Cef.IsInitialized)
            {
                Cef.Initialize(new CefSettings());
            }
            IsBrowserInitialized = true;
            LifeSpanHandler?.OnAfterCreated(this, _browser);
            IsBrowserInitializedChanged?.Invoke(this, new IsBrowserInitializedChangedEventArgs(true));
            if (!string.IsNullOrEmpty(_pendingUrl))
            {
                Load(_pendingUrl);
            }
        }

        public IBrowser GetBrowser() => IsBrowserInitialized ? _browser : null;

        public IBrowserHost GetBrowserHost() => _browser;

        public IFrame GetMainFrame() => _browser.MainFrame;

        public void SetZoomLevel(double zoomLevel)
        {
            _zoomLevel = zoomLevel;
            this.InvokeOnUiThreadIfRequired(Invalidate);
        }

        public Task<double> GetZoomLevelAsync() => Task.FromResult(_zoomLevel);

        /// <summary>No script engine: the script is not run.</summary>
        public void ExecuteScriptAsync(string script)
        {
            WriteToLog("ExecuteScriptAsync: not run, the stand-in has no script engine", 0);
        }

        public Task<JavascriptResponse> EvaluateScriptAsync(string script)
        {
            // Every call gives back a failed response, whereas CefSharp runs the script in the
            // main frame and returns its result or its error.
            return Task.FromResult(new JavascriptResponse { Success = false, Message = "The browser stand-in has no script engine" });
        }

        #region find

        /// <summary>
        /// Searches the page text. A new search starts at the first (forward) or last match; findNext moves one match on,
        /// wrapping around. The result goes to the find handler as one final update.
        /// </summary>
        public void Find(int identifier, string searchText, bool forward, bool matchCase, bool findNext)
        {
            var text = _page.Text;
            var comparison = matchCase ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            if (!findNext || _findMatches.Length == 0 || !string.Equals(_findMatches[0], searchText, comparison))
            {
                var offsets = new System.Collections.Generic.List<int>();
                for (int at = string.IsNullOrEmpty(searchText) ? -1 : text.IndexOf(searchText, comparison); at >= 0; at = text.IndexOf(searchText, at + searchText.Length, comparison))
                {
                    offsets.Add(at);
                }
                _findOffsets = offsets.ToArray();
                _findMatches = new[] { searchText };
                _findActive = _findOffsets.Length == 0 ? 0 : forward ? 1 : _findOffsets.Length;
            }
            else if (_findOffsets.Length > 0)
            {
                _findActive = forward ? _findActive % _findOffsets.Length + 1 : (_findActive + _findOffsets.Length - 2) % _findOffsets.Length + 1;
            }
            this.InvokeOnUiThreadIfRequired(Invalidate);

            var bounds = ActiveMatchToken()?.Bounds ?? Rectangle.Empty;
            FindHandler?.OnFindResult(this, _browser, identifier, _findOffsets.Length, new Structs.Rect(bounds.X, bounds.Y, bounds.Width, bounds.Height), _findActive, true);
        }

        public void StopFinding(bool clearSelection)
        {
            _findMatches = new string[0];
            _findOffsets = new int[0];
            _findActive = 0;
            this.InvokeOnUiThreadIfRequired(Invalidate);
        }

        private PageToken ActiveMatchToken()
        {
            if (_findActive == 0)
            {
                return null;
            }
            var offset = _findOffsets[_findActive - 1];
            return _page.Tokens.LastOrDefault(t => !t.Break && t.Offset <= offset);
        }

        #endregion

        #region developer tools

        /// <summary>Shows the page source in a window of its own; closing it is reported like CEF's devtools browser.</summary>
        public void ShowDevTools()
        {
            if (_devTools != null)
            {
                _devTools.Activate();
                return;
            }
            var source = new TextBox { Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Both, WordWrap = false, Dock = DockStyle.Fill };
            source.Text = _page.Html.Replace("\r\n", "\n").Replace("\n", Environment.NewLine);
            _devTools = new Form { Text = "DevTools - " + Address, Width = 800, Height = 600 };
            _devTools.Controls.Add(source);
            _devTools.FormClosed += (sender, e) =>
            {
                _devTools = null;
                if (!_browser.IsDisposed)
                {
                    LifeSpanHandler?.OnBeforeClose(this, new Browser(this, Browser.DevToolsUrl));
                }
            };
            _devTools.Show();
        }

        public void CloseDevTools()
        {
            _devTools?.Close();
        }

        #endregion

        #region closing

        /// <summary>
        /// Closes the browser. Unless forced, a page with a beforeunload handler asks the dialog handler first (the
        /// stand-in has no dialog of its own and leaves the page). The life span handler may keep the browser (DoClose).
        /// </summary>
        internal void CloseBrowser(bool forceClose)
        {
            this.InvokeOnUiThreadIfRequired(() =>
            {
                if (_browser.IsDisposed)
                {
                    return;
                }
                var answer = new Answer();
                if (!forceClose && _page.HasBeforeUnload && JsDialogHandler != null
                    && JsDialogHandler.OnBeforeUnloadDialog(this, _browser, "", false, answer))
                {
                    Task.Run(() =>
                    {
                        if (answer.WaitAllowed(() => !_browser.IsDisposed))
                        {
                            this.InvokeOnUiThreadIfRequired(FinishClose);
                        }
                    });
                    return;
                }
                FinishClose();
            });
        }

        private void FinishClose()
        {
            if (_browser.IsDisposed || LifeSpanHandler?.DoClose(this, _browser) == true)
            {
                return;
            }
            Stop();
            _browser.IsDisposed = true;
            LifeSpanHandler?.OnBeforeClose(this, _browser);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                Interlocked.Increment(ref _navigation);
                // Only flags the browser as disposed: DoClose is not asked and OnBeforeClose is
                // not raised here, unlike disposing CefSharp's control, which closes the browser
                // and still reports OnBeforeClose to the life span handler.
                _browser.IsDisposed = true;
                _devTools?.Close();
            }
            base.Dispose(disposing);
        }

        #endregion

        #region drawing and input

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var page = _page;
            var active = ActiveMatchToken();
            float pixels = (float)((BrowserSettings.DefaultFontSize > 0 ? BrowserSettings.DefaultFontSize : 16) * Math.Pow(1.2, _zoomLevel));
            using (var font = new Font(Font.FontFamily, pixels, GraphicsUnit.Pixel))
            using (var linkFont = new Font(font, FontStyle.Underline))
            {
                int x = 4, y = 4;
                foreach (var token in page.Tokens)
                {
                    if (token.Break)
                    {
                        x = 4;
                        y += font.Height;
                        continue;
                    }
                    var tokenFont = token.Link != null ? linkFont : font;
                    var width = TextRenderer.MeasureText(e.Graphics, token.Text + " ", tokenFont).Width;
                    if (x > 4 && x + width > ClientSize.Width)
                    {
                        x = 4;
                        y += font.Height;
                    }
                    token.Bounds = new Rectangle(x, y, width, font.Height);
                    if (token == active)
                    {
                        e.Graphics.FillRectangle(Brushes.Yellow, token.Bounds);
                    }
                    var color = token.Link != null ? Color.Blue : token.Image != null ? Color.Gray : ForeColor;
                    TextRenderer.DrawText(e.Graphics, token.Text, tokenFont, new Point(x, y), color);
                    x += width;
                }
            }
        }

        private PageToken TokenAt(Point point) => _page.Tokens.FirstOrDefault(t => !t.Break && t.Bounds.Contains(point));

        protected override void OnMouseDown(MouseEventArgs e)
        {
            if (FocusHandler?.OnSetFocus(this, _browser, CefFocusSource.FocusSourceSystem) != true)
            {
                Focus();
            }
            base.OnMouseDown(e);
        }

        /// <summary>
        /// A click on a link navigates; Ctrl/middle click opens it in a background tab, Shift click in a new window and a
        /// link with target "_blank" as a popup. A right click shows the context menu.
        /// </summary>
        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            var token = TokenAt(e.Location);
            if (e.Button == MouseButtons.Right)
            {
                ShowContextMenu(token, e.Location);
                return;
            }
            if (token?.Link == null || (e.Button != MouseButtons.Left && e.Button != MouseButtons.Middle))
            {
                return;
            }
            var url = token.Link;
            if (e.Button == MouseButtons.Middle || (ModifierKeys & Keys.Control) != 0)
            {
                Task.Run(() => OpenFromTab(url, WindowOpenDisposition.NewBackgroundTab));
            }
            else if ((ModifierKeys & Keys.Shift) != 0)
            {
                Task.Run(() => OpenFromTab(url, WindowOpenDisposition.NewWindow));
            }
            else if (string.Equals(token.Target, "_blank", StringComparison.OrdinalIgnoreCase))
            {
                Task.Run(() => OpenPopup(url, "", WindowOpenDisposition.NewForegroundTab));
            }
            else
            {
                StartLoad(new Request { Url = url }, true, true);
            }
        }

        private void OpenFromTab(string url, WindowOpenDisposition disposition)
        {
            if (RequestHandler?.OnOpenUrlFromTab(this, _browser, _browser.MainFrame, url, disposition, true) != true)
            {
                OpenPopup(url, "", disposition);
            }
        }

        /// <summary>
        /// Asks the life span handler; it may cancel, or hand back the browser the popup loads in. Otherwise the popup
        /// gets a window of its own.
        /// </summary>
        private void OpenPopup(string url, string frameName, WindowOpenDisposition disposition)
        {
            var windowInfo = new WindowInfo();
            var settings = new BrowserSettings { ImageLoading = BrowserSettings.ImageLoading, Javascript = BrowserSettings.Javascript, DefaultFontSize = BrowserSettings.DefaultFontSize };
            bool noJavascriptAccess = false;
            IWebBrowser newBrowser = null;
            if (LifeSpanHandler != null && LifeSpanHandler.OnBeforePopup(this, _browser, _browser.MainFrame, url, frameName, disposition, true,
                    new PopupFeatures(), windowInfo, settings, ref noJavascriptAccess, out newBrowser))
            {
                return;
            }
            if (newBrowser != null)
            {
                newBrowser.Load(url);
                return;
            }
            this.InvokeOnUiThreadIfRequired(() =>
            {
                var popup = new ChromiumWebBrowser(url) { Dock = DockStyle.Fill };
                popup.SetAsPopup();
                popup.BrowserSettings.ImageLoading = settings.ImageLoading;
                popup.BrowserSettings.Javascript = settings.Javascript;
                popup.BrowserSettings.DefaultFontSize = settings.DefaultFontSize;
                var window = new Form { Text = url, Width = windowInfo.Width > 0 ? windowInfo.Width : 800, Height = windowInfo.Height > 0 ? windowInfo.Height : 600 };
                window.Controls.Add(popup);
                window.Show();
            });
        }

        private void ShowContextMenu(PageToken token, Point location)
        {
            var parameters = new ContextMenuParams { TypeFlags = ContextMenuType.Page };
            if (token?.Link != null)
            {
                parameters.TypeFlags |= ContextMenuType.Link;
                parameters.LinkUrl = token.Link;
            }
            if (token?.Image != null)
            {
                parameters.TypeFlags |= ContextMenuType.Media;
                parameters.MediaType = ContextMenuMediaType.Image;
                parameters.SourceUrl = token.Image;
            }
            var model = new MenuModel();
            model.AddItem(CefMenuCommand.Back, "Back");
            model.AddItem(CefMenuCommand.Forward, "Forward");
            model.AddSeparator();
            model.AddItem(CefMenuCommand.ViewSource, "View page source");
            MenuHandler?.OnBeforeContextMenu(this, _browser, _browser.MainFrame, parameters, model);
            if (MenuHandler?.RunContextMenu(this, _browser, _browser.MainFrame, parameters, model, null) == true)
            {
                return;
            }
            var menu = new ContextMenuStrip();
            foreach (var item in model.Items)
            {
                var command = item.Key;
                if (item.Value == null)
                {
                    menu.Items.Add(new ToolStripSeparator());
                }
                else
                {
                    menu.Items.Add(item.Value, null, (sender, e) => RunMenuCommand(parameters, command));
                }
            }
            menu.Closed += (sender, e) =>
            {
                MenuHandler?.OnContextMenuDismissed(this, _browser, _browser.MainFrame);
                BeginInvoke((Action)menu.Dispose);
            };
            menu.Show(this, location);
        }

        private void RunMenuCommand(IContextMenuParams parameters, CefMenuCommand command)
        {
            if (MenuHandler?.OnContextMenuCommand(this, _browser, _browser.MainFrame, parameters, command, Flags(ModifierKeys)) == true)
            {
                return;
            }
            switch (command)
            {
                case CefMenuCommand.Back: Back(); break;
                case CefMenuCommand.Forward: Forward(); break;
                case CefMenuCommand.Reload: Reload(); break;
                case CefMenuCommand.StopLoad: Stop(); break;
                case CefMenuCommand.ViewSource: ShowDevTools(); break;
            }
        }

        protected override void OnGotFocus(EventArgs e)
        {
            base.OnGotFocus(e);
            FocusHandler?.OnGotFocus(this, _browser);
        }

        /// <summary>The page has nothing to tab through, so Tab hands the focus on at once.</summary>
        protected override bool ProcessDialogKey(Keys keyData)
        {
            if ((keyData & Keys.KeyCode) == Keys.Tab && FocusHandler != null)
            {
                FocusHandler.OnTakeFocus(this, _browser, (keyData & Keys.Shift) == 0);
                return true;
            }
            return base.ProcessDialogKey(keyData);
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            e.Handled = RaiseKeyEvent(KeyType.RawKeyDown, e);
            base.OnKeyDown(e);
        }

        protected override void OnKeyUp(KeyEventArgs e)
        {
            e.Handled = RaiseKeyEvent(KeyType.KeyUp, e);
            base.OnKeyUp(e);
        }

        /// <summary>Offers a key first to OnPreKeyEvent, then (not taken) to OnKeyEvent; true when the handler took it.</summary>
        private bool RaiseKeyEvent(KeyType type, KeyEventArgs e)
        {
            if (KeyboardHandler == null)
            {
                return false;
            }
            var modifiers = Flags(e.Modifiers);
            bool isSystemKey = e.Alt || e.KeyCode == Keys.F10;
            bool isKeyboardShortcut = false;
            return KeyboardHandler.OnPreKeyEvent(this, _browser, type, (int)e.KeyCode, e.KeyValue, modifiers, isSystemKey, ref isKeyboardShortcut)
                   || KeyboardHandler.OnKeyEvent(this, _browser, type, (int)e.KeyCode, e.KeyValue, modifiers, isSystemKey);
        }

        private static CefEventFlags Flags(Keys modifiers)
        {
            return ((modifiers & Keys.Control) != 0 ? CefEventFlags.ControlDown : CefEventFlags.None)
                   | ((modifiers & Keys.Alt) != 0 ? CefEventFlags.AltDown : CefEventFlags.None)
                   | ((modifiers & Keys.Shift) != 0 ? CefEventFlags.ShiftDown : CefEventFlags.None);
        }

        #endregion
    }
}
