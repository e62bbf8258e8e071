using System;
using dramevel.nw.nwbc.browser.events;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.api.windowexternal;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.browser.api;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.httpruntime.session;
using dramevel.nw.nwbc.uiutil.api;
using SapBrowser = dramevel.nw.nwbc.browser.SapBrowser;

namespace dramevel.nw.nwbc.core.implementation.canvas.browser
{
    /// <summary>
    /// OpenTabInterceptor
    /// 
    /// Navigation logic   
    /// - When a <code>BeforeNavigate2</code> (IE) event occurs with a connection url and URL, we evtl. create session data, 
    /// but will NOT navigate yet.
    /// - When a <code>DocumentCompleted</code> (IE) event occurs with a URL, we complete the navigation activity.
    /// </summary>
    internal class OpenTabInterceptor : IOpenInterceptor
    {
        private const string DSM_TRACE_TOKEN = "\r\n===== DSM ===== ";
        private const string HTTP_URL_PREFIX = "http://";
        private const string HTTPS_URL_PREFIX = "https://";
        public  const string MAILTO_URL_PREFIX = "mailto:";
        public  const string DMS_TARGET_PREFIX = "dmstargetwindowdsmsender";
        private const string ABORT_COMMAND = "USR_ABORT";
        public const string TERMINATORURL = "/irj/servlet/prt/portal/prtroot/dramevel.portal.dsm.Terminator";

        private readonly string _startUrl;
        private MainCanvasContainer _container;
        private bool _closed;
        private SapBrowser _ie;
        private readonly string _browserSessionId;
        private string _dsmStartUrl;
        private SapBrowserCanvas _parentCanvas;
        private bool _hiddenFileDownload;
        private SapBrowserCanvas _browserCanvas;
        private readonly ISessionInfo _openerSessionInfo;


        private SapBrowser.BeforeNavigate2Registrar _beforeNavigate2Registrar;
        private SapBrowser.DocumentCompleteRegistrar _documentCompleteRegistrar;
         private SapBrowser.NavigateErrorRegistrar _navigateErrorRegistrar;
        private SapBrowser.FileDownloadRegistrar _fileDownloadRegistrar;
        private int _nRequest;
        private bool _completed;
        private bool _alreadyDisposed;
        private bool _isMarkedForDisposing;

        /// <summary>
        /// Ctor
        /// </summary>
        /// <param name="container">Sapbrowser container</param>
        /// <param name="startUrl">Url to navigate to.</param>
        /// <param name="ie">Browsercontrol that will navigate.</param>
        /// <param name="parentCanvas">Parent Browser Canvas</param>
        /// <param name="hiddenFileDownload">Whether this should be a real download, with pop-up window etc.</param>
        /// <param name="openerSessionInfo">The session info of the window which opened the current window, if any</param>
        public OpenTabInterceptor(string startUrl, MainCanvasContainer container, SapBrowser ie,
            SapBrowserCanvas browserCanvas, SapBrowserCanvas parentCanvas, bool hiddenFileDownload, ISessionInfo openerSessionInfo = null)
        {
            _startUrl = startUrl;
            _container = container;
            _ie = ie;
            if (_ie != null)
            {
                _ie.IsInterceptorWnd = true;
                _browserSessionId = _ie.Id;
            }

            _browserCanvas = browserCanvas;
            _parentCanvas = parentCanvas;
            _hiddenFileDownload = hiddenFileDownload;
            _openerSessionInfo = openerSessionInfo;
        }


        /// <summary>
        /// Subscribe to events.
        /// </summary>
        internal void Subscribe()
        {
            // Subscribe must run before any navigation on _ie, and must run before Unsubscribe or
            // Dispose, since Unsubscribe disposes all four registrars without a null check.
            _beforeNavigate2Registrar = new SapBrowser.BeforeNavigate2Registrar(_ie, IeBeforeNavigate2);
            _documentCompleteRegistrar = new SapBrowser.DocumentCompleteRegistrar(_ie, IeDocumentComplete);
            _navigateErrorRegistrar = new SapBrowser.NavigateErrorRegistrar(_ie, IeNavigateError);
            _fileDownloadRegistrar = new SapBrowser.FileDownloadRegistrar(_ie, IeFileDownload);
        }

        /// <summary>
        /// Unsubscribe from events.
        /// </summary>
        private void Unsubscribe()
        {
            // Called at most once: both Dispose and DisposeInterceptorAndCloseTab set
            // _alreadyDisposed before calling this, so the registrars are never disposed twice.
            _beforeNavigate2Registrar.Dispose();
            _documentCompleteRegistrar.Dispose();
            _navigateErrorRegistrar.Dispose();
            _fileDownloadRegistrar.Dispose();
        }

        /// <summary>
        /// Process navigation error, e.g. "webpage not available".
        /// </summary>
        private void IeNavigateError(SapBrowser sender, navigateErrorEventArgs e)
        {
            using (new Footprint<Ambits.Browser>(null, "Error=", e.StatusCode, DSM_TRACE_TOKEN))
            {
                // A NavigateError carrying status 200 is dropped without completing, so _completed
                // stays unchanged and a pending MarkForDisposing is not acted on here.
                if ((int)e.StatusCode == 200)
                {
                    // When e.g. typing "abc" into address bar, IE redirects to "mysapsearch",
                    // which then raises an unrecoverable NavigateError with StatusCode=200 (Success)
                    // see http://forums.asp.net/t/708417.aspx
                    Log.Debug("Ignoring unexpected: NavigateError with Status 200: " + e.Url);
                    return;
                }
                var url = e.Url as string; 
                // For an unknown protocol the tab is closed at once instead of waiting for a
                // document to complete; the Substring call assumes the URL contains a colon,
                // otherwise IndexOf returns -1 and Substring throws.
                if ((int) e.StatusCode == -2146697203 /*SCHEME_UNKNOWN*/)
                    {
                    Log.Debug("Url '" + url + "' cannot be opened in NWBC tab - protocol '" + url.Substring(0, url.IndexOf(':')) + ":' is not supported. Tab will be closed.");
                    // we need new method her to signal tab deletion before the end of the html document loading
                    // but keeps the console with all warnings and errors show within the console
                    DisposeInterceptorAndCloseTab();
                }
                else
                {
                    CompleteOrError(url);
                }
            }
        }

        ///<summary>
        /// IE file download event.
        ///</summary>
        private void IeFileDownload(SapBrowser sender, fileDownloadEventArgs e)
        {
            using (new Footprint<Ambits.Browser>(null, "IsNormalDocument=", e.ActiveDocument))
            {
                // Counts every download event; only the very first one, when it is not an active
                // document, is treated as a download that opened this tab.
                _nRequest++;

                // && binds tighter than ||, so this reads (first request AND not an active
                // document) OR hidden download; a hidden download closes the tab on every event,
                // not only the first.
                if (_nRequest == 1 && !e.ActiveDocument || _hiddenFileDownload)
                {
                    // The active document is not a part of file download request. We handle file download anyway
                    // and close Internet Explorer window after file download is complete.
                    MouldyFileDownloadContainer
                        .MarkContainerForDisposalAndDisposePreviouslyMarkedContainer(_browserSessionId, _container);
                    DisposeInterceptorAndCloseTab();
                }
            }
        }

        /// <summary>
        /// Collect interesting data of navigation events.
        /// </summary>
        private void IeBeforeNavigate2(SapBrowser sender, beforeNavigate2EventArgs e)
        {
            using (new Footprint<Ambits.Browser>("Url=", e.Url, " ,BrowserSessionId=", _browserSessionId))
            {
                var url = e.Url as string;
                var targetFramme = e.TargetFrameName as string;
                if (url != null && (url.ToLower().StartsWith(HTTP_URL_PREFIX) 
                        || url.ToLower().StartsWith(HTTPS_URL_PREFIX)))
                {
                    // OK, here's the navigation target.
                    var url2 = url;
                    // Connection is taken from this container's session, then from the opener's
                    // session, and finally falls back to the plain web connection, so it is never
                    // taken from a null session.
                    var connection = _container._sessionInfo.Session != null ?
                        _container._sessionInfo.Session.Connection
                        // this case appears if we open a new window with window.open where a javascript code has
                        // opened an URL in the same session - e.g. Logout with DigiCert is implemented that way
                        : _openerSessionInfo != null && _openerSessionInfo.Session != null ?
                        _openerSessionInfo.Session.Connection
                        : SyntheticRuntime.WEB_CONNECTION;

                    // Start URLs are recorded only for the first navigation that reaches here;
                    // once StartURLWithEsid is set, later navigations skip this whole block.
                    if (!_container._sessionInfo.StartupInfo.StartURLWithEsid.IsSet())
                    {
                        _container._sessionInfo.StartupInfo.StartURL = url2;
                        // The URL already carries session parameters, so the session belongs to
                        // someone else and this window must not send a logoff when it closes.
                        if (URLTools.ContainsSessionParams(url2))
                        {
                            _container._sessionInfo.StartupInfo.StartURLWithEsid = url2;
                            _container._sessionInfo.StartupInfo.Node = null;
                            Log.Verbose("The new window was opened WITH existing esid, so we should not send logoff url if window gets closed in any case");
                        }
                        else
                        {
                            // all other URLs we have to check
                            var webPath = App.FederatedRuntime.GetConnectionUrl(connection);
                            ConnectionType type = connection.Type;
                            string wuiMangling = ThemeManager.CurrentInstance.CurrentTheme.WUIManglingParameterValue;
                            string changedUrl = url2;
                            // PimpSapUrl may add session parameters to changedUrl; the check below
                            // compares the result, not the original url2.
                            dramevel.nw.nwbc.core.implementation.canvas.browser.URLTools.PimpSapUrl(ref changedUrl,
                                CanvasAppType.WEBDYNPRO_WINDOW, type, webPath, wuiMangling);

                            if (URLTools.ContainsSessionParams(changedUrl))
                            {
                                Log.Verbose("Detected that the navigation URL needs additional session parameters");
                                _container._sessionInfo.StartupInfo.StartURLWithEsid = changedUrl;
                                _container._sessionInfo.StartupInfo.Node = null;
                                Log.Verbose("The new window was opened WITHOUT existing esid, maybe we have to send logoff url later");

                                // Re-navigation needs the IWebBrowser2 of the frame that raised
                                // the event; if the cast fails, navigation continues with the
                                // unmodified URL.
                                var webBrowser = e.PPDisp as IWebBrowser2;

                                // close current navigation and use html path with geteditor query string
                                if (webBrowser != null)
                                {
                                    // Cancel first, then Navigate2 with the same flags, target
                                    // frame, post data and headers, so only the URL changes. This
                                    // Navigate2 raises BeforeNavigate2 again, but StartURLWithEsid
                                    // is now set, so the rewrite is not repeated.
                                    e.Cancel = true;
                                    Log.Verbose("Stop navigation and renavigate to url = " + changedUrl);
                                    webBrowser.Navigate2(changedUrl, e.Flags, e.TargetFrameName, e.PostData, e.Headers);
                                    return;
                                }
                            }
                        }
                    }

                    //When an application is used inside an iframe then NWBC cannot handle the session and, can't clean up properly
                    if (_container._sessionInfo.StartupInfo.Node == null && _openerSessionInfo != null)
                    {
                        var oldStartUrl = _container._sessionInfo.StartupInfo.StartURL;
                        var oldStartUrlWithEsid = _container._sessionInfo.StartupInfo.StartURLWithEsid;

                        // Prefers the URL with session parameters, e.g. StartURLWithEsid
                        // "…?sap-contextid=…" over the bare StartURL.
                        var url3 = oldStartUrlWithEsid.IsSet() ? oldStartUrlWithEsid : oldStartUrl;

                        var node = new MutableNode(connection, null, null, url3, CanvasAppType.WEBDYNPRO_WINDOW);

                        PrepareCanvasContainer(node, _container, url3, _openerSessionInfo);

                        var currentTab = _container.FetchTab();
                        if (currentTab != null)
                        {
                            currentTab.NavigationContext = new NavigationContext(node);
                            // PrepareCanvasContainer may not leave a session behind; if the opener
                            // had no session, the context was disposed and Session may be null
                            // here.
                            currentTab.SessionId = _container._sessionInfo.Session != null ? _container._sessionInfo.Session.Id : null;
                        }
                        _container.UpdateSidePanelContent(node);

                        // The canvas was just created with url3, but we want to remember the original url
                        _container._sessionInfo.StartupInfo.StartURL = oldStartUrl;
                        _container._sessionInfo.StartupInfo.StartURLWithEsid = oldStartUrlWithEsid;
                        _container._sessionInfo.StartupInfo.Node = node;
                    }

                    // Ordinal, case-sensitive search: "usr_abort" in lower case would not count as
                    // an abort.
                    var isAbortCommand = url2.IndexOf(ABORT_COMMAND) >= 0;

                    // Either a target frame whose name starts with the DMS prefix (compared in
                    // lower case) or an abort command begins the session-termination flow.
                    var isDmsTarget = targetFramme != null &&
                        targetFramme.ToLower().StartsWith(DMS_TARGET_PREFIX);
                    if (isDmsTarget || isAbortCommand)
                    {
                        using (new Footprint("DSM begins...", DSM_TRACE_TOKEN))
                        {
                            HandleDsmTab();
                            // Saved so that CompleteOrError can tell when this exact URL finishes
                            // loading (compared case-insensitively) and then dispose the tab.
                            _dsmStartUrl = url2;
                            // there is one situation when we close all tabs and want the tab with DSM terminator
                            // to not close right away but wait for the State to be changed from DisposeOnHold
                            // to Undefined. The idea is to not let the Canvas be disposed when MainWindow is empty
                            // but keep it until the terminator page is visible to the user and perform the window closing
                            // after it reaches the state">ReadyToDispose"
                            if (ShellWindow.LastUsedShellWindow.IsClosed)
                            {
                                if (isDmsTarget)
                                {
                                    // subscribe DSM tab to disposestatechanged
                                    Log.Verbose("OpenTabInterceptor: Browser with ID=" +
                                                _ie.Id + " and URL=" + url2 +
                                        " is a terminator canvas and subsribes to disposestatechanged");
                                    ShellWindow.LastUsedShellWindow.
                                        SubscribeTerminatorCanvasDisposeStateChanged(_browserCanvas);
                                    Log.Verbose("OpenTabInterceptor: Set Dispose state to DestructionOnHold");
                                    _browserCanvas.DisposeState = Canvas.DisposeStateType.DestructionOnHold;
                                }
                            }
                            Log.Verbose("::--:: Register closing tab after DSM: ", GetTabTitle());
                            // Workaround for 340534 - if JAVA backend doesn't call explicitly javascript::self.close()
                            // we have to close window from client side based on time as JAVA backend doesn't provide any notification
                            // Therefore we have to start timer here and close window in case we don't receive event about window closing from JAVA backend.
                            UI.Thread.BeginRun(new Task((TaskState _, object[] __) => CloseWindowAfterDsm()), 
                                5000, "Forcing DSM terminator window to close after 15 sec");
                        }
                    }
                    // A URL that closes the window through script gets the same handling: leave
                    // the tab, then force a close after 5000 ms.
                    if (URLTools.IsJavascriptWndClosingUrl(url2))
                    {
                        HandleDsmTab();
                        UI.Thread.BeginRun(new Task((TaskState _, object[] __) => CloseWindowAfterDsm()),
                            5000, "Forcing DSM terminator window to close after 5 sec");
                    }
                }
            }
        }

        /// <summary>
        /// Prepare MainCanvasContainer for new window navigation
        /// </summary>
        /// <param name="node"></param>
        /// <param name="canvasContainer"></param>
        /// <param name="url"></param>
        /// <param name="openerSessionInfo"></param>
        private static void PrepareCanvasContainer(Node node, ICanvasContainer canvasContainer, string url, ISessionInfo openerSessionInfo)
        {
            // Precondition: openerSessionInfo is not null; the only caller checks this first.
            var lastAccessedSessionId = openerSessionInfo.Session != null ? openerSessionInfo.Session.Id : null;
            
            canvasContainer.LastNavigatedPoint = new CanvasContainerBase.LastNavigationParameters(node, lastAccessedSessionId, null, false, null);

            var canvas = (SapBrowserCanvas)canvasContainer.Canvas;
            var currentSession = canvasContainer.SessionInfo.Session;

            // when filling a session info for a new window which is opened by some another window and has the same session,
            // the new session will be contained in WindowOpenHandler which opens new window, in openerSessionInfo.Session
            // so we just fill the original session info with its properties
            if (openerSessionInfo.Session != null)
            {
                // The current session is dropped before the opener's session is adopted, with
                // false passed to DisposeSessionContext per the comment below.
                if (currentSession != null)
                {
                    // if we already has one session in session info,
                    // then we have to close it without garbage collector - we don't want touch the terminator of it
                    canvasContainer.DisposeSessionContext(false);
                }
                var systemNode = new MutableNode(openerSessionInfo.Session.Connection, null);
                
                canvasContainer.CreateSessionContext(systemNode, lastAccessedSessionId, url);
            }
            else
            {
                // Without an opener session, any existing context is dropped and the window runs
                // with no session.
                canvasContainer.DisposeSessionContext(false);
            }
            
            // Read again because the session may have been replaced above; WindowExternal is wired
            // only for SapSession.
            currentSession = canvasContainer.SessionInfo.Session;
            if(currentSession is SapSession)
                 canvas.WindowExternal = ((SapSession)currentSession).WindowExternal;
        }

        /// <summary>
        /// Dispose interceptor and close tab. Should be called when we need to close tab without waiting for the document to finish loading.
        /// </summary>
        private void DisposeInterceptorAndCloseTab()
        {
            // Sets _alreadyDisposed and _closed but skips the rest of Dispose, so the browser
            // canvas control is not disposed and the interceptor is not removed from the parent
            // here.
            if (_browserCanvas != null)
                _browserCanvas.SetIdle();

            if (_container != null)
            {
                var shellWindow = _container.FetchShellWindow();
                var tabModel = _container.FetchTab();
                // Without both a shell window and a tab nothing is closed and the flags stay
                // false, so a later Dispose still does the full cleanup.
                if (shellWindow != null && tabModel != null)
                {
                    // Set before CloseTab, presumably so closing does not also tear down the tab
                    // model this interceptor still refers to.
                    tabModel.KeepAlive = true;
                    if (shellWindow._tabbedContainer != null )
                        shellWindow._tabbedContainer.ViewModel.CloseTab(tabModel, shellWindow);
                    _alreadyDisposed = true;
                    Unsubscribe();
                    _closed = true;
                }
            }
        }

        private void HandleDsmTab()
        {
            if (_container != null)
            {
                var shellWindow = _container.FetchShellWindow();
                var tabModel = _container.FetchTab();
                if (shellWindow != null && tabModel != null)
                {
                    if (shellWindow._tabbedContainer != null)
                         shellWindow._tabbedContainer.ViewModel.SwitchToNextBestTab(tabModel);
                    tabModel.IsDisposing = true;
                    if (tabModel.NavigationContext != null) // should not be the case but still exists, hard to reproduce
                        tabModel.NavigationContext.PutToHistory = false;
                }
            }
        }

        private void CloseWindowAfterDsm()
        {
            // we are in a "try catch" - everything should run asynchron so an exception would not be causal for somthing else
            try
            { 
                // Runs later from the UI timer; by then the tab may already have been closed
                // through DocumentComplete or a script close.
                if (!_closed)
                {
                    Log.Verbose("::--:: Closing tab after DSM: ", GetTabTitle(), _browserSessionId);
                    Dispose();
                }
                else
                {
                    var tabTitle = string.Empty;
                    if (_container != null)
                    {
                        tabTitle = GetTabTitle();
                    }
                    Log.Verbose("::--:: Already closed: tab after DSM ", tabTitle);
                }
            }
            catch (Exception ex)
            {
                Log.LogException(ex, "Forced close of DSM terminator tab failed");
            }
        }

        ///<summary>
        /// IE document complete.
        ///</summary>
        private void IeDocumentComplete(SapBrowser sender, documentCompleteEventArgs e)
        {
            using (new Footprint<Ambits.Browser>(null, DSM_TRACE_TOKEN))
            {
                var url = e.Url as string;
                CompleteOrError(url);
            }
        }

        /// <summary>
        /// If all required info for navigation is present, finally navigate and inform application.
        /// </summary>
        private void CompleteOrError(string url)
        {
            using (new Footprint<Ambits.Browser>(null, DSM_TRACE_TOKEN, url, _browserSessionId))
            {
                // The terminator URL has finished loading; the tab is disposed now instead of
                // waiting for the timer.
                if (url != null && _dsmStartUrl != null && url.ToLower() == _dsmStartUrl.ToLower())
                {
                    // DSM is complete  ...
                    using (new Footprint("DSM complete, closing tab...", DSM_TRACE_TOKEN))
                    {
                        Log.Verbose("::--:: Closing used tab after DSM finished: ", GetTabTitle());
                        Dispose();
                    }
                }
                // A disposal requested by MarkForDisposing while the page was still loading is
                // carried out here. Calling Dispose twice is harmless because of _alreadyDisposed.
                if (_isMarkedForDisposing)
                {
                    Dispose();
                }
                _completed = true;
            }
        }

        /// <summary>
        /// return the title of our tab.
        /// </summary>
        private string GetTabTitle()
        {
            if (_container != null)
            {
                var tab = _container.FetchTab();
                if (tab != null) 
                    return tab.Title;
            }
            return string.Empty;
        }

        /// <summary>
        /// Dispose of the navigator, consolidate with closing of browser control's hosting form.
        /// </summary>
        public void Dispose()
        {
            using (new Footprint(_browserSessionId))
            {
                // we need _alreadyDisposed because Unsubscribe we need to be called only once, and
                // _closed is just to let us call CloseTab() only once
                if (_alreadyDisposed)
                {
                    Log.Verbose("Already Disposed");
                    return;
                }

                _alreadyDisposed = true;
                Unsubscribe();

                if (!_closed)
                {
                    _container.CloseTab();
                    _closed = true;
                }
                // After this, code that uses _container, such as GetTabTitle, returns empty and
                // HandleDsmTab does nothing.
                _container = null;
                
                _browserCanvas.DisposeControl();
                _browserCanvas = null;
                _ie = null;
                // Assumes _parentCanvas and _browserCanvas are not null; Dispose does not check
                // them.
                _parentCanvas.RemoveInterceptor(this);
            }
        }

        public void MarkForDisposing()
        {
            using (new Footprint<Ambits.Browser>(null, _browserSessionId))
            {
                _isMarkedForDisposing = true;
                // Disposes at once only if the browser is idle and a document has already
                // completed; otherwise CompleteOrError does it once loading ends.
                var busy = ((IWebBrowser2)_ie.WebBrowser).Busy;

                if (!busy && _completed)
                    Dispose();
            }
        }
    }
}
