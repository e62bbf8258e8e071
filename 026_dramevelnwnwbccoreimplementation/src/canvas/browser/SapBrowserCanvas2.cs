using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.browser.events;
using dramevel.nw.nwbc.browser.search;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.httpruntime.windowexternal.implementation;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.core.implementation.ui.controls;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.core.implementation.util;

namespace dramevel.nw.nwbc.core.implementation.canvas.browser
{
    /// <summary>
    /// The web canvas: a browser control of the configured kind (made by <see cref="BrowserFactory"/>
    /// over the common browser API) with the page's window.external, zoom, find in page and the
    /// developer tools window shared by all web canvases.
    /// </summary>
    public class SapBrowserCanvas2 : Canvas, ISapBrowserCanvas
    {
        private static readonly List<SapBrowserCanvas2> OPEN_CANVASES = new List<SapBrowserCanvas2>();
        private static PopupWindow _devToolsPopup;

        private IWebBrowserCtrl _browser;
        private bool _zoomChangedByMouseWheel;
        private string _favIconUrl;
        internal WindowExternal _lastSetWindowExternal;

        public SapBrowserCanvas2(ICanvasContainer canvasContainer, ICanvasCallback canvasCallback) : base(canvasContainer, canvasCallback)
        {
        }

        /// <summary>The zoom (percent) new web canvases start with; the font size setting changes it.</summary>
        public static int DefaultZoom { get; set; } = 100;

        /// <summary>The web canvases that are open (the developer tools menu lists them).</summary>
        public static IEnumerable<SapBrowserCanvas2> OpenBrowserCanvases => OPEN_CANVASES.ToList();

        /// <summary>The browser the developer tools window shows.</summary>
        public static IWebBrowserCtrl DevToolsOwner { get; set; }

        /// <summary>The developer tools window: a popup whose canvas holds a <see cref="BrowserDevToolsCanvas"/> behind its container.</summary>
        public static PopupWindow DevToolsPopup
        {
            get
            {
                if (_devToolsPopup == null || _devToolsPopup.IsClosed)
                {
                    _devToolsPopup = new PopupWindow { Width = 800, Height = 600, SizeToContent = System.Windows.SizeToContent.Manual };
                    _devToolsPopup._canvas.Children.Add(new BrowserDevToolsCanvas());
                    _devToolsPopup.Closed += (sender, e) => DevToolsOwner = null;
                }

                return _devToolsPopup;
            }
        }

        /// <summary>Shows the developer tools of a web canvas.</summary>
        public static void OpenBrowserDevTools(SapBrowserCanvas2 canvas)
        {
            if (canvas?.SapBrowserControl == null)
            {
                return;
            }

            PopupWindow popup = DevToolsPopup;
            ((BrowserDevToolsCanvas)popup._canvas.Children[1]).DebugTools = canvas.SapBrowserControl.DebugTools;
            DevToolsOwner = canvas.SapBrowserControl;
            popup.SetTitle(canvas.CanvasDescription);
            if (!popup.IsVisible)
            {
                popup.Show();
            }
            else
            {
                popup.Activate();
            }
        }

        public IWebBrowserCtrl SapBrowserControl => _browser;

        /// <summary>Title and address of the page, as the developer tools menu names the canvas.</summary>
        public string CanvasDescription => CurrentTitle + " - " + CurrentUrl;

        /// <summary>Whether the control supports find in page.</summary>
        public bool DisplaySearchBar => (_browser as dramevel.nw.nwbc.browser.SapBrowser)?.DisplaySearchBar ?? _browser is ISearchUiHandler;

        public void Find(string searchText, List<MatchOptions> matchOptions, bool forward, bool findNext) =>
            (_browser as ISearchUiHandler)?.Find(searchText, matchOptions, forward, findNext);

        public void StopFinding() => (_browser as ISearchUiHandler)?.StopFinding();

        /// <summary>The search options the control's find in page offers (null: none).</summary>
        public List<SearchFeatures> SearchFeatures => (_browser as ISearchUiHandler)?.SearchFeatures;

        /// <summary>The find bar of the canvas's shell window.</summary>
        private TabbedBrowsing.ViewModels.FindViewModel FindBar => (_canvasContainer as MainCanvasContainer).FetchShellWindow()?.TabbedContainer?.ViewModel.Find;

        public override object Create()
        {
            using (new Footprint())
            {
                BrowserType type = NwbcConfiguration.Instance.GetSinglePropertyValue<BrowserType>(CfgEnums.BROWSER_TYPE);
                _browser = BrowserFactory.Instance.CreateBrowser(type);
                if (_browser == null)
                {
                    throw new InvalidOperationException("No browser control for " + type);
                }

                if (_browser is IControlWrapper wrapper)
                {
                    wrapper.Canvas = this;
                }

                _browser.OpticalZoom = DefaultZoom;
                _browser.DomContentLoaded += OnDomContentLoaded;
                _browser.FaviconUrlChanged += OnFaviconUrlChanged;
                _browser.NewWindowRequested += OnNewWindowRequested;
                _browser.OpenUrlWithTargetDisposition += OnOpenUrlWithTargetDisposition;
                _browser.NavigationStarting += OnNavigationStarting;
                _browser.Closing += (sender, e) => CloseTabOrWindow();
                _browser.InstanceCrashed += OnInstanceCrashed;
                _browser.BasicAuthenticationRequested += LoginControl.OnBasicAuthenticationRequested;
                _browser.CertificateIssue += OnCertificateIssue;
                _browser.NavigationFailed += OnNavigationFailed;
                if (_browser is INotifyPropertyChanged notifying)
                {
                    notifying.PropertyChanged += OnBrowserPropertyChanged;
                }

                if (_browser is ISearchUiHandler search)
                {
                    // The find bar shows the number of matches and the one selected.
                    search.MatchCountChanged += (sender, e) => FindBar?.BrowserFindOnMatchCountChanged(this, e.MatchCount);
                    search.SelectionChanged += (sender, e) => FindBar?.BrowserFindOnSelectionChanged(this, e.CurrentMatch);
                }

                OPEN_CANVASES.Add(this);
                return (_browser as IControlWrapper)?.Control ?? _browser.ActiveX;
            }
        }

        /// <summary>
        /// The page is loaded: the container takes its title, address and icon; the tab is no longer busy and its lock
        /// shows the page's security level.
        /// </summary>
        private void OnDomContentLoaded(object sender, IDomContentLoadedEventArgs e)
        {
            OnScreenComplete();
            ScreenComplete?.Invoke(this, EventArgs.Empty);
            if (e.TopLevel)
            {
                _canvasContainer.SetIdle();
                ShowSecurityLevel();
            }
        }

        /// <summary>The page failed to load: the tab is no longer busy.</summary>
        private void OnNavigationFailed(object sender, INavigationFailedEventArgs e)
        {
            if (e.TopLevel)
            {
                _canvasContainer.SetIdle();
            }
        }

        /// <summary>
        /// The control's security level changed: the tab's lock shows it (Edge and Chromium set it after the page-loaded
        /// event).
        /// </summary>
        private void OnBrowserPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(IWebBrowserCtrl.SecurityLevel))
            {
                ShowSecurityLevel();
            }
        }

        /// <summary>
        /// Sets the container's lock status from the control's security level, with the older web canvas's texts (256 bit,
        /// for which its lock icon has no value, in the same form).
        /// </summary>
        private void ShowSecurityLevel()
        {
            SecurityEncryptionLevel level = _browser.SecurityLevel;
            if (level == SecurityEncryptionLevel.Encrypted256Bit)
            {
                _canvasContainer.SetLockStatus("\n  Cypher: 256 Bit");
            }
            else
            {
                SapBrowserCanvas.HandleSetSecureLockIcon(_canvasContainer, _browser, new setSecureLockIconEventArgs((int)level));
            }
        }

        /// <summary>The control reports the page's icon (after the page loaded): it is kept, and the tab shows it.</summary>
        private void OnFaviconUrlChanged(object sender, IWebResourceEventArgs e)
        {
            _favIconUrl = e.Url;
            UI.Thread.RunOrBeginRun(delegate (TaskState a, object[] b)
            {
                TabModel tab = (_canvasContainer as MainCanvasContainer)?.FetchTab();
                if (tab != null)
                {
                    tab.IconPath = _favIconUrl;
                }
            });
        }

        /// <summary>
        /// The connection of the canvas's session (the active connection without one).
        /// </summary>
        private Connection Connection => _canvasContainer.SessionInfo?.Session?.Connection ?? FederatedRuntime.INSTANCE.ActiveConnection;

        /// <summary>
        /// A page opens a window (target or window.open): a new tab behind this one in its shell window, or a popup window
        /// where the page asks for a window or the canvas has no shell window. The new canvas is not navigated: its
        /// control goes back to the engine, which loads the page into it.
        /// </summary>
        private void OnNewWindowRequested(object sender, INewWindowRequestedEventArgs e)
        {
            using (new Footprint(null, "url=", e.Url))
            {
                try
                {
                    var node = new MutableNode(Connection, null, null, e.Url, CanvasAppType.CanvasBrowserInterceptorApplication);
                    ShellWindow shellWindow = (_canvasContainer as MainCanvasContainer)?.FetchShellWindow();
                    ICanvasContainer container;
                    if (!e.EnforceWindow && shellWindow?._tabbedContainer != null)
                    {
                        var tabModel = new TabModel { TabType = TabType.NORMAL, TabState = TabState.NavigationTriggered, NavigationContext = new NavigationContext(node) };
                        shellWindow._tabbedContainer.ViewModel.AddTab(tabModel, shellWindow._tabbedContainer.ViewModel.CurrentTab);
                        container = shellWindow._tabbedContainer.GetCanvasContainer();
                    }
                    else
                    {
                        var popupWindow = new PopupWindow
                        {
                            SizeToContent = System.Windows.SizeToContent.Manual,
                            Width = e.Width > 0 ? e.Width : 800,
                            Height = e.Height > 0 ? e.Height : 600
                        };
                        popupWindow.SetTitle(e.Url);
                        popupWindow.Show();
                        popupWindow.RegisterAsOpenWindow();
                        container = popupWindow.CanvasContainer;
                    }

                    container.EnsureTypeAndReturnCanvasControl(CanvasAppType.CanvasBrowserInterceptorApplication);
                    e.NewWebBrowserCtrl = (container.Canvas as SapBrowserCanvas2)?.SapBrowserControl as IControlWrapper;
                }
                catch (Exception exc)
                {
                    Log.LogException(exc, "Failed in processing NewWindowRequested call.");
                }
            }
        }

        /// <summary>A link the user opens in a new tab or window: the shell navigates there.</summary>
        private void OnOpenUrlWithTargetDisposition(object sender, IOpenUrlWithTargetDispositionEventArgs e)
        {
            var node = new MutableNode(Connection, null, null, e.Url, CanvasAppType.Web);
            App.Current.NavigationController.Navigate(new NavigationContext(node)
            {
                NavigationMode = e.NavigationMode == BrowserNavigationMode.Window ? LsapiNavMode.NewWindow : LsapiNavMode.TabInsert
            });
        }

        /// <summary>
        /// Navigations to URLs outside the connection's whitelist are stopped with a warning (javascript:, about: and res:
        /// pass). A top-level navigation to another page (http or the shell's own res: pages; not a jump within the page)
        /// sets the tab busy until the page is loaded.
        /// </summary>
        private void OnNavigationStarting(object sender, INavigationStartingEventArgs e)
        {
            string url = e.NavigationData.Url;
            if (!url.StartsWith("javascript:") && !url.StartsWith("res:")
                && !CanvasContainerBase.IsSecurityCheckPassed(Connection, url, CanvasAppType.CanvasBrowserInterceptorApplication))
            {
                e.Cancel = true;
            }
            else if (e.TopLevel && (url.ToLower().StartsWith("http") || url.ToLower().StartsWith("res://nwbc.exe")))
            {
                string[] urlParts = url.Split('#');
                if (urlParts.Length <= 1 || !urlParts[0].Equals(CurrentUrl))
                {
                    _canvasContainer.SetBusy();
                }
            }
        }

        /// <summary>The page closes its window: the tab is closed (the popup window, where the canvas is in one).</summary>
        private void CloseTabOrWindow()
        {
            if (_canvasContainer.ParentWindow is PopupWindow popupWindow)
            {
                popupWindow.Close();
            }
            else
            {
                _canvasContainer.CloseTab();
            }
        }

        /// <summary>The browser process crashed: the user is told, and the tab (or popup window) is closed.</summary>
        private void OnInstanceCrashed(object sender, EventArgs e)
        {
            bool inPopup = _canvasContainer.ParentWindow is PopupWindow;
            string ok = Translation.Get(NwbcTextID.SH_OK_BUTTON);
            MessageDialog.Show(new MessageDialog.Form(Translation.Get(NwbcTextID.SH_APP_BROWSER_CRASH_TITLE),
                Translation.Get(inPopup ? NwbcTextID.SH_APP_BROWSER_CRASH_IN_POPUP : NwbcTextID.SH_APP_BROWSER_CRASH_IN_TAB),
                MessageDialogCanvas.Icon.Error, ok, ok));
            CloseTabOrWindow();
        }

        /// <summary>
        /// A certificate problem: a navigation the control must block is stopped with a warning; otherwise the user
        /// decides whether to go on.
        /// </summary>
        private void OnCertificateIssue(object sender, ICertificateIssueEventArgs e)
        {
            Log.Warn("Certificate issue ", e.CertStatus, " for ", e.Url);
            string title = Translation.Get(NwbcTextID.SH_SECURITY_WARNING);
            string message = Translation.Get(NwbcTextID.SH_APP_BROWSER_CERTIFICATE_ERROR);
            if (e.MustBlockNavigation)
            {
                string ok = Translation.Get(NwbcTextID.SH_OK_BUTTON);
                MessageDialog.Show(new MessageDialog.Form(title, message, MessageDialogCanvas.Icon.Warning, ok, ok));
                e.Cancel = true;
            }
            else
            {
                string yes = Translation.Get(NwbcTextID.SH_YES_BUTTON);
                string no = Translation.Get(NwbcTextID.SH_NO_BUTTON);
                e.Cancel = MessageDialog.Show(new MessageDialog.Form(title, message, MessageDialogCanvas.Icon.Warning, no, yes, no)) != yes;
            }
        }

        public override void Initialize()
        {
        }

        public override void AsyncNavigate(string url, NavigationContext context)
        {
            using (new Footprint(null, "url=", url))
            {
                _browser?.Navigate(url);
            }
        }

        public override void Dispose()
        {
            OPEN_CANVASES.Remove(this);
            if (DevToolsOwner == _browser && _devToolsPopup != null && !_devToolsPopup.IsClosed)
            {
                _devToolsPopup.Close();
            }

            ReleaseWindowExternal();
            if (_browser != null)
            {
                _browser.DomContentLoaded -= OnDomContentLoaded;
                if (_browser is INotifyPropertyChanged notifying)
                {
                    notifying.PropertyChanged -= OnBrowserPropertyChanged;
                }

                _browser.Dispose();
                _browser = null;
            }
        }

        public override string CurrentUrl => _browser?.LocationUrl;

        public override string CurrentTitle => _browser?.DocumentTitle;

        /// <summary>The page of the session gets the session's window.external.</summary>
        public override void OnCreateSessionContext()
        {
            _lastSetWindowExternal = (_canvasContainer.SessionInfo?.Session as SapSession)?.WindowExternal as WindowExternal;
            _browser?.SetExternal(_lastSetWindowExternal);
        }

        public override void OnDisposeSessionContext(bool suspend)
        {
            if (!suspend)
            {
                ReleaseWindowExternal();
            }
        }

        public override void OnHelp()
        {
        }

        public override void Refresh() => _browser?.Refresh(false);

        public override void OnPersonalizeWorkArea()
        {
        }

        public override IntPtr GetCanvasHandle() => ((_browser as IControlWrapper)?.Control as System.Windows.Forms.Control)?.Handle ?? IntPtr.Zero;

        public override event EventHandler ScreenComplete;

        public override object ActiveX => _browser?.ActiveX;

        public override string GetContent() =>
            _browser == null ? null : System.Threading.Tasks.Task.Run(() => _browser.GetDocumentTextAsync()).GetAwaiter().GetResult();

        public override string GetFileExtension() => "html";

        public override void ExecScript(string script) => _browser?.ExecuteScript(script);

        public override object ExecScript(object callbackObj, string callbackMethod, object[] args) =>
            _browser?.InvokeJsObjectMethod(callbackObj, callbackMethod, args)?.Result;

        public override object GetScriptObject() => _browser?.JavascriptObject;

        /// <summary>The page's icon as the control last reported it.</summary>
        public override string FavIconUrl => _favIconUrl;

        /// <summary>The text size of the canvas setting, passed to the browser's font size.</summary>
        public NwbcCanvasFontSize FontSize
        {
            set
            {
                if (_browser != null)
                {
                    _browser.FontSize = value == NwbcCanvasFontSize.FONTSIZE_SMALL ? dramevel.nw.nwbc.browser.FontSize.Small
                        : value == NwbcCanvasFontSize.FONTSIZE_MEDIUM_SMALL ? dramevel.nw.nwbc.browser.FontSize.Intermediate
                        : value == NwbcCanvasFontSize.FONTSIZE_MEDIUM ? dramevel.nw.nwbc.browser.FontSize.Default
                        : dramevel.nw.nwbc.browser.FontSize.Large;
                }
            }
        }

        #region ISapBrowserCanvas

        public int BrowserZoom
        {
            get => _browser?.OpticalZoom ?? DefaultZoom;
            set
            {
                if (_browser != null)
                {
                    _browser.OpticalZoom = value;
                }
            }
        }

        public bool IsZoomChangedByMouseWheel => _zoomChangedByMouseWheel;

        public void ResetZoomToDefault()
        {
            BrowserZoom = DefaultZoom;
            _zoomChangedByMouseWheel = false;
        }

        public void SendLogOffUrl(string logoffUrl, bool shutdown) => _browser?.Navigate(logoffUrl);

        public List<string> OpenSearchProviderUrls { get; } = new List<string>();

        public void SetIgnoreJavascriptErrors(bool ignoreErrors)
        {
            if (_browser != null)
            {
                _browser.IgnoreScriptErrors = ignoreErrors;
            }
        }

        public void ToggleHttpInterceptor(bool bStart)
        {
        }

        public void ReleaseWindowExternal()
        {
            if (_lastSetWindowExternal != null)
            {
                _browser?.SetExternal(null);
                _lastSetWindowExternal = null;
            }
        }

        #endregion

        public class SapBrowserCanvas2Factory : CanvasFactory
        {
            public override Canvas Create(CanvasContainerBase canvasContainer, CanvasType type, ICanvasCallback canvasCallback) =>
                new SapBrowserCanvas2(canvasContainer, canvasCallback);

            public override bool NeedsAsyncDispose(Canvas currentCanvas, CanvasAppType currentType, CanvasType newType) => false;
        }
    }
}
