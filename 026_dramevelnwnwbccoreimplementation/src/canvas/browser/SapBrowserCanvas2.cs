using System;
using System.Collections.Generic;
using System.Linq;
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.browser.search;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.httpruntime.windowexternal.implementation;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.core.implementation.ui.windows;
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
                _browser.NavigationCompleted += OnNavigationCompleted;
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

        private void OnNavigationCompleted(object sender, IWebResourceEventArgs e)
        {
            OnScreenComplete();
            ScreenComplete?.Invoke(this, EventArgs.Empty);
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
                _browser.NavigationCompleted -= OnNavigationCompleted;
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

        public override string FavIconUrl => null;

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
