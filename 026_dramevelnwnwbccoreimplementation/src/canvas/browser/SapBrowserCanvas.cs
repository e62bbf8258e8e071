/*
 * Hosts a web page in an application canvas by wrapping a SapBrowser control and tying its browser
 * events to the surrounding tab, session and popup objects. Create builds the control; if the
 * control is not ready yet, InternalCreate and Initialize run later from OnSapBrowserReadyToUse,
 * and AsyncNavigate calls made in between are queued and replayed there in order. Page scripts
 * register JavaScript function names in the _ie_* lists, and the Ev* methods call them back
 * through generated scripts; some of these scripts return a value through
 * window.external.lsapi.tmpval, which the C# side polls for up to two seconds. Windows opened by
 * the page become either a modal PopupWindow or a hidden interceptor tab through NewWindowGeneric.
 * Dispose may post an abort form, blanks the page with a synchronous navigation, and schedules the
 * release of the control five seconds later unless the blank navigation does not end in Destroyed.
 */
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.httpruntime.session;
using dramevel.nw.nwbc.httpruntime.util;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using System;
using System.Collections;
using dramevel.nw.nwbc.browser.api;
using dramevel.nw.nwbc.browser.events;
using System.Collections.Generic;
using SHDocVw;
using dramevel.nw.nwbc.browser.util;
using System.Diagnostics;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.win32;
using dramevel.nw.nwbc.util.config;
using System.Text;
using dramevel.nw.nwbc.browser.html;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.browser_com.implementation.cookies;
using dramevel.nw.nwbc.fioriruntime.session;
using dramevel.nw.nwbc.httpruntime.windowexternal.implementation;
using dramevel.nw.nwbc.model.api.windowexternal;
using dramevel.nw.nwbc.browser.ie.util;
using mshtml;

namespace dramevel.nw.nwbc.core.implementation.canvas.browser
{
    /// <summary>
    /// Browser canvas. The constructor is private, so instances come only from
    /// SapBrowserCanvasFactory. All state is per canvas except __openPopups, which is static and
    /// shared by every instance.
    /// </summary>
    public class SapBrowserCanvas : Canvas, ISessionContextEvents
    {
        #region Event handler implementation

        /// <summary>
        /// Upper bound for each polling wait in EvIsDirty and EvCalculateTargetURL. With 50 ms
        /// sleeps, one wait runs at most about 40 rounds before the answer is treated as missing.
        /// </summary>
        private const long EXEC_SCRIPT_TIMEOUT_MILLIS = 2000;
        /// <summary>
        /// Blank page used to drop the current document. AsyncNavigate falls back to it for an
        /// unset url. Dispose and the FileDownload add accessor navigate to it synchronously and
        /// wait for a DocumentComplete or NavigateError whose url equals this string exactly.
        /// </summary>
        private const string DISPOSAL_URL = "about:blank";

        /// <summary>
        /// The hosted control. It is set in Create and reset to null only in DisposeControl.
        /// Members that use it without a null check assume that Create has run and DisposeControl
        /// has not.
        /// </summary>
        private SapBrowser _webBrowserControl;
        /// <summary>
        /// Stays null until a top-level DocumentComplete finds an icon link tag. Until then
        /// FavIconUrl returns a fixed root-relative path.
        /// </summary>
        private String _favIconUrl = null;

        // These function names are stored inside this class for legacy reasons.
        private readonly ArrayList _ie_openHelpCenterCallbackFunctionNames = new ArrayList();
        /// <summary>
        /// Each of these lists holds the JavaScript function names that page scripts registered
        /// through the matching Ev...CallbackRegistered method. Names are called as
        /// window.&lt;name&gt;(...) in registration order. Duplicates are kept, and the
        /// Unregistered methods remove only the first equal entry, so a name registered twice is
        /// also called twice.
        /// </summary>
        private readonly ArrayList _ie_primaryHelpActivationCallbackFunctionNames = new ArrayList();
        private readonly ArrayList _ie_dirtyCheckCallbackFunctionNames = new ArrayList();
        private readonly ArrayList _ie_beforeSessionClosureCallbackFunctionNames = new ArrayList();
        private readonly ArrayList _ie_targetUrlCalculationCallbackFunctionNames = new ArrayList();
        private readonly ArrayList _ie_receiveEventCallbackFunctionNames = new ArrayList();
        private readonly ArrayList _ie_menuSelectionCallbackFunctionNames = new ArrayList();
        private readonly ArrayList _ie_printCallbackFunctionNames = new ArrayList();
        /// <summary>
        /// Last title reported by TitleChange; CurrentTitle returns it.
        /// </summary>
        private string _title = "";
        /// <summary>
        /// Holds either the last url AsyncNavigate loaded or the last top-level document url other
        /// than the start url. The FileDownload handler compares against it to tell a download of a
        /// known page from one that needs a hidden window.
        /// </summary>
        private string _internalLocationUrl = "";
        /// <summary>
        /// Holds navigations requested before the control was ready. OnSapBrowserReadyToUse replays
        /// and clears it.
        /// </summary>
        private ArrayList _asyncNavigateQueue;
        /// <summary>
        /// Maps a target frame name to the data of the interceptor serving it. There is at most one
        /// entry per frame, and a later addition replaces the earlier one.
        /// </summary>
        private Dictionary<string, TargetFrameData> _listOfChildInterceptors;
        /// <summary>
        /// Set on canvases that NewWindowGeneric or TerminateApp create for popups and hidden tabs.
        /// When it is present, CloseBrowserWindow, ForceDirectDispose and the delayed part of
        /// Dispose route closing through it.
        /// </summary>
        internal IOpenInterceptor Interceptor;
        /// <summary>
        /// Key put into the abort form body. Dispose runs TerminateApp only when it is set. The
        /// value comes from the navigation context, from the dsm attribute-key event, or from a
        /// lazy read in GetTerminatorPostBody.
        /// </summary>
        private string _terminationAttrKey;
        /// <summary>
        /// Becomes true only at the end of DisposeControl. Dispose and its delayed callback return
        /// early once it is set.
        /// </summary>
        private bool _alreadyDisposed;
        /// <summary>
        /// Busy status entry in the parent window. SetBusy creates or updates it, and the delayed
        /// SetIdle callback finishes it and drops it.
        /// </summary>
        private UiStatus _uiStatus;
        /// <summary>
        /// Watchdog for busy phases that never get an end signal. Each tick at ApplicationIdle
        /// priority calls SetIdle, every 15 seconds. The initializer enables it at construction,
        /// SetBusy starts it again, and the delayed SetIdle callback stops it.
        /// </summary>
        private readonly System.Windows.Threading.DispatcherTimer _infiniteLoopTimer = new System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle) { IsEnabled = true, Interval = new TimeSpan(0, 0, 0, 15) };


        /// <summary>
        /// This event will be fired as soon as the browsercontrol has been created.
        /// </summary>
        public event EventHandler SapBrowserReadyToUse;

        #endregion

        /// <summary>
        /// The browser control itself is not created here; that happens in Create.
        /// </summary>
        private SapBrowserCanvas(ICanvasContainer canvasContainer, ICanvasCallback canvasCallback)
            : base(canvasContainer, canvasCallback)
        {
            using (new Footprint<Ambits.Browser>())
            {
            }
            // The tick handler is attached once per canvas; no member of this class detaches it.
            _infiniteLoopTimer.Tick += new EventHandler(_infiniteLoopTimer_Tick);
        }

        /// <summary>
        /// IMPORTANT: Every canvas supports
        /// - Navigate(String url)
        /// - GetCanvasHandle() - SapBrowserControl has to be initialized
        /// </summary>
        /// <returns></returns>
        public override object Create()
        {
            using (new Footprint<Ambits.Browser>())
            {
                // Both subscriptions are to app-wide sources. Dispose removes them and adds them
                // again when disposal is cancelled.
                App.Current.OnRecordingStateChanged += OnAppRecordingStateChanged;
                NWBCCommands.DOMExplorerCommand.Executed += OnDomExplorerCommandExecuted;
                // The provider lives until DisposeControl disposes it, which also disposes every
                // WebBrowser2Service the provider handed out.
                _webBrowserServiceProvider = new WebBrowserServiceProvider(this);

                // Dock Fill makes the control fill whatever host the returned object is placed in.
                _webBrowserControl = new SapBrowser { Dock = System.Windows.Forms.DockStyle.Fill };

                // The queue must exist before the ready check, because AsyncNavigate queues into
                // it whenever the control is not ready.
                _asyncNavigateQueue = new ArrayList();
                // A control that is already ready gets its early handlers and ActiveX creation
                // now. Otherwise InternalCreate and then Initialize run later from
                // OnSapBrowserReadyToUse.
                if (_webBrowserControl.IsReady)
                {
                    InternalCreate();
                }
                else
                {
                    _webBrowserControl.SapBrowserReadyToUse += OnSapBrowserReadyToUse;
                }

                // The interceptor map is created after the ready branch.
                // AddInterceptorForTargetFrame and RemoveInterceptor assume it exists.
                _listOfChildInterceptors = new Dictionary<string, TargetFrameData>();

                // The caller receives the raw control to host; the canvas keeps its own reference
                // for all later calls.
                return _webBrowserControl;
            }
        }

        /// <summary>
        /// Returns the icon url found on the last top-level document, or a fixed root-relative path
        /// before any icon has been found.
        /// </summary>
        public override String FavIconUrl
        {
            get
            {
                return (_favIconUrl ?? "/favicon.ico");
            }
        }

        /// <summary>
        /// This member is used for mapping OpenInterceptors to their corresponding targetFrame id
        /// This is needed for handling overlayed popups, and also needed for detecting already 
        /// existing interceptors.
        /// </summary>
        /// <param name="newInterceptor">this is teh interceptor instance</param>
        internal void AddInterceptorForTargetFrame(String browserUrl, String frameUrl, String targetFrame, IOpenInterceptor newInterceptor, String browserSessionId)
        {
            // Records which interceptor serves a target frame. If the frame already has a
            // different interceptor whose url lies in the same security zone as the new url, the
            // old interceptor is marked for disposing. In every case the new entry replaces the
            // old one. Example: frame w1 holds interceptor A for a zone X url, and B opens a zone
            // X url in w1, so A is marked and w1 maps to B. If the zones differ, A is left alone,
            // but w1 still maps to B.
            using (new Footprint<Ambits.Browser>("browserUrl=", browserUrl, "frameUrl=", frameUrl, "targetFrame=", targetFrame))
            {

                // The browser url wins when it is set, and the frame url is the fallback. The
                // chosen url determines the zone and is stored as the entry's url.
                String url = browserUrl.IsSet() ? browserUrl : frameUrl;

                /* bugId 70275 - added the int as zonefilter */
                SecurityUtil.Zone ieZone = SecurityUtil.GetZone(url);

                if (_listOfChildInterceptors.ContainsKey(targetFrame))
                {
                    var existingInterceptorData = _listOfChildInterceptors[targetFrame];


                    if (existingInterceptorData != null)
                    {
                        // Adding the same interceptor for a frame again only refreshes its stored
                        // data.
                        if (existingInterceptorData.Interceptor != newInterceptor)
                        {
                            if (existingInterceptorData.SecurityZone == ieZone)
                            {
                                Log.Verbose("Found another tab with the same targetframe (" + targetFrame + ") with an URL in the same security zone (old = " + existingInterceptorData.SecurityZone + ", current = " + ieZone + ") !!! Mark the old tabinterceptor for disposing.");
                                // MarkForDisposing calls Dispose() if canvas window control is not navigating to a javascript url
                                existingInterceptorData.Interceptor.MarkForDisposing();
                            }

                        }

                    }
                    // Indexer assignment overwrites the existing entry, whereas Add would throw
                    // for the duplicate key.
                    var targetFrameData = new TargetFrameData(url, frameUrl, targetFrame, newInterceptor, browserSessionId, ieZone);
                    _listOfChildInterceptors[targetFrame] = targetFrameData;

                }
                else
                {
                    var targetFrameData = new TargetFrameData(url, frameUrl, targetFrame, newInterceptor, browserSessionId, ieZone);
                    // Add cannot meet a duplicate key here, because ContainsKey was false.
                    _listOfChildInterceptors.Add(targetFrame, targetFrameData);

                    Log.Verbose("Added new url/targetframe ===>");
                    Log.Verbose("    browserURL = " + url);
                    Log.Verbose("    frameURL = " + frameUrl);
                    Log.Verbose("    targetFrame = " + targetFrame);
                    Log.Verbose("    ieZone = " + ieZone);
                    Log.Verbose("    BrowserSession = " + browserSessionId);
                }
            }
        }

        internal void RemoveInterceptor(IOpenInterceptor closingInterceptor)
        {
            // Keys are collected first because removing from a Dictionary while enumerating its
            // Keys throws InvalidOperationException. One interceptor may be mapped to several
            // frames, and each of those entries is removed.
            var tagetframesToRemove = new List<string>();
            foreach (var tartgetFrame in _listOfChildInterceptors.Keys)
            {
                var targetFrameData = _listOfChildInterceptors[tartgetFrame];

                if (targetFrameData.Interceptor == closingInterceptor)
                {
                    tagetframesToRemove.Add(tartgetFrame);
                }
            }

            foreach (var tartgetFrame in tagetframesToRemove)
            {
                _listOfChildInterceptors.Remove(tartgetFrame);
            }
        }

        private void OnDomExplorerCommandExecuted(object sender, EventArgs e)
        {
            // Every canvas subscribes to the shared DOM explorer command. This chain lets only the
            // canvas of the tab its view model shows as current open an explorer; the others fall
            // through without action.
            TabModel existingTab = (_canvasContainer as MainCanvasContainer).FetchTab();
            if (existingTab != null)
            {
                TabbedViewModel existingViewModel = existingTab.FetchViewModel();
                if (existingViewModel != null)
                {
                    if (existingViewModel.CurrentTab == existingTab)
                    {
                        // The explorer reads the live document through the control's domAccessor
                        // and takes the page title as its caption.
                        var explorer = new DomExplorer() { DomAccessor = _webBrowserControl.domAccessor, Text = CurrentTitle };
                        explorer.Show();
                    }
                }
            }
        }

        /// <summary>
        /// Actions that should be performed after SapBrowserReadyToUse == true. 
        /// </summary>
        private void InternalCreate()
        {
            // The early handlers are hooked before the ActiveX control is created, so events
            // raised during creation already find them.
            RegisterEarlyWebBrowserEventHandler();
            _webBrowserControl.CreateActiveXControl();
            _webBrowserControl.SetScrollbarStyle("auto");
            // Element events are needed only while recording. OnAppRecordingStateChanged keeps the
            // flag in step afterwards.
            if (App.Current.IsRecording)
            {
                _webBrowserControl.EnableElementEvents = true;
            }
        }

        /// <summary>
        /// Runs when the control becomes ready after Create. It finishes creation, hooks the full
        /// handler set through Initialize, then replays queued navigations in arrival order.
        /// IsReady is true at this point, so AsyncNavigate takes its direct path during the replay
        /// and nothing is queued again.
        /// </summary>
        private void OnSapBrowserReadyToUse(Object sender, EventArgs e)
        {
            InternalCreate();
            Initialize();

            foreach (NavigateData element in _asyncNavigateQueue)
            {
                AsyncNavigate(element._url, element.Context);
            }
            // The queue is cleared after the loop rather than during it, since an ArrayList must
            // not change while a foreach enumerates it.
            _asyncNavigateQueue.Clear();
        }

        internal SapBrowser SapBrowserControl
        {
            get
            {
                return _webBrowserControl;
            }
        }

        /// <summary>
        /// One deferred AsyncNavigate call: the url and its navigation context.
        /// </summary>
        internal class NavigateData
        {
            /// <summary>
            /// A public mutable field that OnSapBrowserReadyToUse reads directly.
            /// </summary>
            public string _url;
            readonly NavigationContext _context;

            public NavigateData(string url, NavigationContext context)
            {
                _url = url;
                _context = context;
            }

            public NavigationContext Context
            {
                get { return _context; }
            }
        }

        /// <summary>
        /// Keeps element events switched on exactly while the app is recording. A failure is
        /// logged, so the exception does not reach the code raising the app event.
        /// </summary>
        private void OnAppRecordingStateChanged(Object sender, EventArgs e)
        {
            try
            {
                _webBrowserControl.EnableElementEvents = App.Current.IsRecording;
            }
            catch (Exception exc)
            {
                Log.LogException(exc, "OnAppRecordingStateChanged");
            }
        }

        /// <summary>
        /// Sets the control's IgnoreScriptErrors flag and attaches this canvas's script error
        /// logger only when ignoreErrors is false; true detaches the logger. A failure is logged
        /// and leaves the previous setup in place.
        /// </summary>
        internal void SetIgnoreJavascriptErrors(bool ignoreErrors)
        {
            using (new Footprint<Ambits.Browser>("Configure ScriptError handling", "ignore=", ignoreErrors))
            {
                try
                {

                    // If IgnoreScriptErrors = false then browserControl will NOT fire OnScriptError events
                    // If IgnoreScriptErrors = true  then browserControl will fire OnScriptError events
                    //
                    if (ignoreErrors)
                    {
                        _webBrowserControl.IgnoreScriptErrors = true;
                        _webBrowserControl.OnScriptError -= webBrowserControl_OnScriptError;
                    }
                    else
                    {
                        _webBrowserControl.IgnoreScriptErrors = false;
                        _webBrowserControl.OnScriptError += webBrowserControl_OnScriptError;
                    }
                }
                catch (Exception e)
                {
                    Log.LogException(e, "Failed to configure script error handling");
                }
            }
        }

        /// <summary>
        /// Starts or stops the process-wide HttpInterceptor singleton. The IsStarted checks make a
        /// repeated call with the same value do nothing.
        /// </summary>
        internal void ToggleHttpInterceptor(bool bStart)
        {
            using (new Footprint<Ambits.Browser>("Toggle HttpInterceptor", "Start = ", bStart))
            {
                try
                {
                    if (bStart)
                    {
                        if (!HttpInterceptor.Instance.IsStarted)
                        {
                            HttpInterceptor.Instance.Start();
                        }
                    }
                    if (!bStart)
                    {
                        if (HttpInterceptor.Instance.IsStarted)
                        {
                            HttpInterceptor.Instance.Stop();
                        }
                    }

                }
                catch (Exception e)
                {
                    Log.LogException(e, "Failed to Toggle HttpInterceptor");
                }

            }
        }

        #region OnScriptError-Handler implementation

        /// <summary>
        /// Logs a script error built from e.Val, which is read as alternating keys and values.
        /// Trace for [line, 12, msg, x]: line then =, 12 then a comma, msg then =, x then a comma,
        /// giving line=12, msg=x, with a trailing separator. An odd number of items ends with a key
        /// followed by =.
        /// </summary>
        static void webBrowserControl_OnScriptError(SapBrowser sender, onScriptErrorEventArgs e)
        {
            using (new Footprint<Ambits.Browser>())
            {
                try
                {
                    StringBuilder sb = new StringBuilder();
                    // False while the next item is a key and true while it is a value; it flips
                    // after every item.
                    bool key = false;
                    foreach (object o in e.Val)
                    {
                        sb.Append(o);
                        if (key)
                        {
                            sb.Append(", ");
                        }
                        else
                        {
                            sb.Append("=");
                        }
                        key = !key;

                    }

                    Log.Error("ScriptError: ", sb);
                }
                catch (Exception ex)
                {
                    Log.LogException(ex, "Failed to log script error");
                }
            }
        }

        #endregion

        #region File download event

        /// <summary>
        /// Thin wrapper around the browser's download arguments that exposes only ActiveDocument
        /// and Cancel. The setters write through, so a subscriber that sets Cancel changes the
        /// original event.
        /// </summary>
        internal class FileDownloadEvent
        {
            private readonly fileDownloadEventArgs _wrappedEvent;

            public FileDownloadEvent(fileDownloadEventArgs wrappedEvent)
            {
                _wrappedEvent = wrappedEvent;
            }

            internal Boolean ActiveDocument
            {
                get { return _wrappedEvent.ActiveDocument; }
                set { _wrappedEvent.ActiveDocument = value; }
            }

            internal bool Cancel
            {
                get { return _wrappedEvent.Cancel; }
                set { _wrappedEvent.Cancel = value; }
            }
        }

        /// <summary>
        /// Event support. Use exclusively via +=, because we always register with WebBrowser
        /// safely to support standalone operation.
        /// </summary>
        private event FileDownloadEventHandler _fileDownload;

        /// <summary>
        /// Handler signature for FileDownload subscribers; the sender is the canvas, not the raw
        /// control.
        /// </summary>
        internal delegate void FileDownloadEventHandler(SapBrowserCanvas sender, FileDownloadEvent e);
        /// <summary>
        /// Lets callers subscribe to the private FileDownload event through the RegisterCommand
        /// base. As a nested class it can reach that private event.
        /// </summary>
        internal class FileDownloadRegistrar : RegisterCommand<SapBrowserCanvas, FileDownloadEventHandler>
        {
            /// <summary>
            /// NoInlining keeps the JIT from inlining this constructor into its caller.
            /// </summary>
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            internal FileDownloadRegistrar(SapBrowserCanvas browser, FileDownloadEventHandler handler)
                : base(browser, handler)
            {
            }

            /// <summary>
            /// Register and Unregister go through the custom accessors below, so subscribing also
            /// triggers the blank navigation in add.
            /// </summary>
            protected override void Register(SapBrowserCanvas eventSource, FileDownloadEventHandler eventHandler)
            {
                eventSource.FileDownload += eventHandler;
            }

            protected override void Unregister(SapBrowserCanvas eventSource, FileDownloadEventHandler eventHandler)
            {
                eventSource.FileDownload -= eventHandler;
            }
        }

        // Naming _fileDownload instead of ... to make clear that's not a regular event.
        // This extra layer exists,because browser never de-registers the delegate.
        // We have to make sure correct state, especially ..RemoteSystemInfoWorker is interested in the event.

        private event FileDownloadEventHandler FileDownload
        {
            // Subscribing first blanks the page with a synchronous navigation and only then adds
            // the handler, so a document already loaded is gone before the new subscriber is
            // attached. Registration as a browser is tried afterwards, and a failure is only
            // logged.
            add
            {
                // ensure no event is delivered, while we're surfing in the canvas, but have registered.
                // note: we're the only ones who should be registered currently, if anyone else is registered,
                // we'd have to avoid navigating.
                SynchronousBrowserNavigation.Do(_webBrowserControl, DISPOSAL_URL);

                _fileDownload += value;
                // currently we're not using "local scope event registration", but always register,
                // because otherwise I don't know where to initiaze the event into useful state.
                // StandAlone support
                try
                {
                    _webBrowserControl.RegisterAsBrowser = true;
                }
                catch (Exception e)
                {
                    Log.LogException(e, "Failed to register as browser when registering for FileDownload");
                }
            }
            // Removing only detaches the handler. It neither navigates nor changes
            // RegisterAsBrowser.
            remove
            {
                _fileDownload -= value;
            }
        }

        /// <summary>
        /// Raised by the control for each download decision. When the content will not be shown as
        /// the active document, and the browser's location is neither the session start url nor the
        /// last url this canvas loaded, that location is reopened through NewWindowGeneric with
        /// hiddenFileDownload true. The event is then forwarded to FileDownload subscribers in
        /// every case, and any exception is logged.
        /// </summary>
        private void webBrowserControl_FileDownload(SapBrowser sender, fileDownloadEventArgs e)
        {

            {
                try
                {
                    // ActiveDocument false means the content will not be displayed in this
                    // browser, so it counts as a download.
                    bool isFiledownload = !e.ActiveDocument;


                    using (new Footprint<Ambits.Browser>("isFiledownload=", isFiledownload))
                    {
                        if (isFiledownload)
                        {
                            // A missing session info, startup info or start url leaves startUrl
                            // empty, and a non-empty location never equals an empty string.
                            var sessionInfoInternal = _canvasContainer.SessionInfo;

                            string startUrl = "";
                            string intLocationURL = "";

                            if (sessionInfoInternal != null)
                            {
                                if (sessionInfoInternal.StartupInfo != null)
                                {
                                    if (sessionInfoInternal.StartupInfo.StartURL != null)
                                    {
                                        startUrl = sessionInfoInternal.StartupInfo.StartURL.ToLower();
                                    }
                                }
                            }

                            if (_internalLocationUrl != null)
                            {
                                intLocationURL = _internalLocationUrl.ToLower();
                            }

                            // Both sides are lower-cased, so urls that differ only in case count
                            // as equal. Example: a start url ending in /Start and a location
                            // ending in /start match, so no hidden window opens.
                            if (_webBrowserControl.WebBrowser.LocationURL.ToLower() != startUrl && _webBrowserControl.WebBrowser.LocationURL.ToLower() != intLocationURL)
                            {
                                NewWindowGeneric(SessionInfo_Internal, _webBrowserControl.WebBrowser.LocationURL, _canvasContainer, true);
                            }
                        }
                        // forward the event
                        if (_fileDownload != null)
                        {
                            // Subscribers get a wrapper around the same arguments, so a Cancel
                            // they set reaches the browser's event.
                            _fileDownload(this, new FileDownloadEvent(e));
                        }
                    }
                }
                catch (Exception exc)
                {
                    Log.LogException(exc, "Filedownload-Listener failed");
                }
            }
        }


        #endregion

        /// <summary>
        /// Forwards to the static handler with this canvas's container.
        /// </summary>
        private void webBrowserControl_SetSecureLockIcon(SapBrowser sender, setSecureLockIconEventArgs e)
        {
            HandleSetSecureLockIcon(_canvasContainer, sender, e);
        }

        /// <summary>
        /// Maps the browser's lock icon state to the container's lock text. Unsecure, mixed,
        /// unknown bits and any other value give null. The 40-bit, 56-bit, Fortezza and 128-bit
        /// states give a line naming the cipher. The method is static so that popups built in
        /// NewWindowGeneric can reuse it with their own container.
        /// </summary>
        internal static void HandleSetSecureLockIcon(ICanvasContainer canvasContainer, object sender, setSecureLockIconEventArgs e)
        {
            SecureLockIconConstants secureLockIconEnm = (SecureLockIconConstants)e.SecureLockIcon;
            // Enum.GetName returns null for a value that SecureLockIconConstants does not define;
            // the switch still sends such a value to the default branch.
            String secureLockIcon = Enum.GetName(typeof(SecureLockIconConstants), secureLockIconEnm);
            using (new Footprint<Ambits.Browser>(secureLockIcon))
            {

                if (canvasContainer != null)
                {
                    switch (secureLockIconEnm)
                    {
                        case SecureLockIconConstants.secureLockIconUnsecure:
                            canvasContainer.SetLockStatus(null);
                            break;

                        case SecureLockIconConstants.secureLockIconMixed:
                        case SecureLockIconConstants.secureLockIconSecureUnknownBits:
                            canvasContainer.SetLockStatus(null);
                            break;

                        case SecureLockIconConstants.secureLockIconSecure40Bit:
                            canvasContainer.SetLockStatus("\n  Cypher: 40 Bit");
                            break;

                        case SecureLockIconConstants.secureLockIconSecure56Bit:
                            canvasContainer.SetLockStatus("\n  Cypher: 56 Bit");
                            break;

                        case SecureLockIconConstants.secureLockIconSecureFortezza:
                            canvasContainer.SetLockStatus("\n  Cypher: Fortezza");
                            break;

                        case SecureLockIconConstants.secureLockIconSecure128Bit:
                            canvasContainer.SetLockStatus("\n  Cypher: 128 Bit");
                            break;

                        default:
                            canvasContainer.SetLockStatus(null);
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Replaces window.external on the control and moves the attribute-key listener from the
        /// old object's dsm to the new one. The old handler is removed before
        /// _lastSetWindowExternal is overwritten, because the old object can no longer be reached
        /// afterwards. Removing a newly created delegate works, since delegates compare equal by
        /// target and method. A null value is passed on to the control and leaves no listener
        /// attached. Any failure is logged and swallowed.
        /// </summary>
        internal IWindowExternal WindowExternal
        {
            set
            {
                using (new Footprint<Ambits.Browser>("value=", value))
                {
                    try
                    {
                        // deregister from dsm event, we register on new ones...
                        if (this._lastSetWindowExternal != null && this._lastSetWindowExternal.epcm != null && this._lastSetWindowExternal.epcm.dsm != null)
                        {
                            this._lastSetWindowExternal.epcm.dsm.AttributeKeyChanged -= new EventHandler<EventArgs>(this.OnDSMAttributeKeyChanged);
                        }
                        _webBrowserControl.SetExternal(value);

                        // keep track, if we need to de-register on different instances
                        this._lastSetWindowExternal = value;
                        if (this._lastSetWindowExternal != null && this._lastSetWindowExternal.epcm != null && this._lastSetWindowExternal.epcm.dsm != null)
                        {
                            this._lastSetWindowExternal.epcm.dsm.AttributeKeyChanged += new EventHandler<EventArgs>(this.OnDSMAttributeKeyChanged);
                        }
                    }
                    catch (Exception e)
                    {
                        Log.LogException(e, "(Ignoring:) Failed to set WindowExternal");
                    }
                }
            }
        }

        /// <summary>
        /// Passes through to the control; it is ignored once DisposeControl has cleared the
        /// control.
        /// </summary>
        public bool RegisterAsBrowser
        {
            set
            {
                if (_webBrowserControl != null)
                {
                    _webBrowserControl.RegisterAsBrowser = value;
                }
            }
        }

        #region OnDSMAttributeKeyChanged

        //since we share the same DSM object across the SDT for a connection, we need to deregister/register 
        //for the correct instance of the DSM so that we're not always tied to the DSM object tied to the last connection
        //used because  of the global static DSM object (wrongly) being used.
        internal IWindowExternal _lastSetWindowExternal;

        /// <summary>
        /// Copies the dsm's current attribute key into _terminationAttrKey, so Dispose knows to
        /// post the abort form with that key.
        /// </summary>
        void OnDSMAttributeKeyChanged(object sender, EventArgs e)
        {
            _terminationAttrKey = _lastSetWindowExternal.epcm.dsm.AttributeKey;
        }
        #endregion

        #region Conversation with window.external

        /// <summary>
        /// Reads through to the container on every access, so it reflects the container's current
        /// session info rather than a copy.
        /// </summary>
        private dramevel.nw.nwbc.model.api.windowexternal.ISessionInfo SessionInfo_Internal => _canvasContainer.SessionInfo;

        /// <summary>
        /// Forgets every registered JavaScript callback. OnDisposeSessionContext calls it after the
        /// logoff url is sent.
        /// </summary>
        private void ClearCallbackFunctionNames()
        {
            using (new Footprint<Ambits.Browser>())
            {
                _ie_openHelpCenterCallbackFunctionNames.Clear();
                _ie_primaryHelpActivationCallbackFunctionNames.Clear();
                _ie_dirtyCheckCallbackFunctionNames.Clear();
                _ie_beforeSessionClosureCallbackFunctionNames.Clear();
                _ie_targetUrlCalculationCallbackFunctionNames.Clear();
                _ie_receiveEventCallbackFunctionNames.Clear();
                _ie_menuSelectionCallbackFunctionNames.Clear();
                _ie_printCallbackFunctionNames.Clear();
            }
        }

        #region Help
        /// <summary>
        /// Calls each registered help-center function as window.&lt;name&gt;() in registration
        /// order. A failing call is logged and the loop continues with the next name, so one broken
        /// callback does not stop the others.
        /// </summary>
        public void EvOpenHelpCenter()
        {
            using (new Footprint<Ambits.Browser>("session=", SessionInfo_Internal.Session))
            {
                if (_ie_openHelpCenterCallbackFunctionNames.Count == 0)
                {
                    Log.Debug("EvOpenHelpCenter: no JS function registered (session ", SessionInfo_Internal.Session, ")");
                    return;
                }
                for (var idx = 0; idx < _ie_openHelpCenterCallbackFunctionNames.Count; idx++)
                {
                    var action = "";

                    action += "{ window.";
                    action += _ie_openHelpCenterCallbackFunctionNames[idx];
                    action += "(); }";

                    try
                    {
                        _webBrowserControl.ExecScript(action);
                    }
                    catch (Exception e)
                    {
                        var msg = "EvOpenHelpCenter: JS script " + action + " failed (session " + SessionInfo_Internal.Session + ")";
                        Log.LogException(e, msg);
                    }
                }
            }
        }

        /// <summary>
        /// Same pattern as EvOpenHelpCenter with one boolean literal argument: state true produces
        /// window.&lt;name&gt;(true).
        /// </summary>
        public void EvPrimaryHelpActivationChanged(bool state)
        {
            using (new Footprint<Ambits.Browser>())
            {
                if (_ie_primaryHelpActivationCallbackFunctionNames.Count == 0)
                {
                    Log.Debug("ie_session_EvPrimaryHelpActivationChanged: no JS function registered (session ", SessionInfo_Internal.Session, ")");
                    return;
                }
                for (var idx = 0; idx < _ie_primaryHelpActivationCallbackFunctionNames.Count; idx++)
                {

                    // build JS action
                    var action = "";

                    action += "{ window.";
                    action += _ie_primaryHelpActivationCallbackFunctionNames[idx];
                    action += "(";
                    action += state ? "true" : "false";
                    action += "); }";

                    // execute JS script
                    try
                    {
                        _webBrowserControl.ExecScript(action);
                    }
                    catch (Exception e)
                    {
                        var msg = "ie_session_EvPrimaryHelpActivationChanged: JS script " + action + " failed (session " + SessionInfo_Internal.Session + ")";
                        Log.LogException(e, msg);
                    }
                }
            }
        }

        /// <summary>
        /// A null name is rejected with ArgumentNullException before the list is touched;
        /// duplicates are accepted.
        /// </summary>
        public void EvOpenHelpCenterCallbackRegistered(string functionName)
        {
            using (new Footprint<Ambits.Browser>())
            {
                if (functionName == null)
                {
                    throw new ArgumentNullException();
                }
                _ie_openHelpCenterCallbackFunctionNames.Add(functionName);
            }
        }

        /// <summary>
        /// ArrayList.Remove drops only the first equal name and does nothing when the name is
        /// absent.
        /// </summary>
        public void EvOpenHelpCenterCallbackUnregistered(string functionName)
        {
            using (new Footprint<Ambits.Browser>())
            {
                if (functionName == null)
                {
                    throw new ArgumentNullException();
                }
                _ie_openHelpCenterCallbackFunctionNames.Remove(functionName);
            }
        }

        /// <summary>
        /// Same rules as the other registration methods: null throws, and duplicates are kept.
        /// </summary>
        public void EvPrimaryHelpActivationCallbackRegistered(string functionName)
        {
            using (new Footprint<Ambits.Browser>())
            {
                if (functionName == null)
                {
                    throw new ArgumentNullException();
                }
                _ie_primaryHelpActivationCallbackFunctionNames.Add(functionName);
            }
        }

        /// <summary>
        /// Removes one occurrence; a name registered twice must be unregistered twice.
        /// </summary>
        public void EvPrimaryHelpActivationCallbackUnregistered(string functionName)
        {
            using (new Footprint<Ambits.Browser>())
            {
                if (functionName == null)
                {
                    throw new ArgumentNullException();
                }
                _ie_primaryHelpActivationCallbackFunctionNames.Remove(functionName);
            }
        }

        #endregion

        /// <summary>
        /// Asks the page whether it has unsaved changes and reports the answer through the ref
        /// parameter. Phase one calls each registered dirty-check function and stops at the first
        /// that answers true. Phase two runs whenever dirty is still false and evaluates
        /// EPCM.getGlobalDirty in the window or in its first frame that has EPCM. The caller's
        /// incoming value survives when no callback is registered and phase two gets no answer, and
        /// an incoming true skips phase two. The finally block records the final value on the
        /// footprint, also after the early returns.
        /// </summary>
        public void EvIsDirty(ref bool dirty)
        {
            using (Footprint<Ambits.Browser> footprint = new Footprint<Ambits.Browser>("dirty=", dirty))
            {
                try
                {
                    if (_ie_dirtyCheckCallbackFunctionNames.Count == 0)
                    {
                        // per default no application method is registered!
                        Log.Debug("ie_session_EvIsDirty: no JS function registered (session ", SessionInfo_Internal.Session, ")");
                    }
                    else
                    {
                        // Phase one needs an enabled WindowExternalAbstract, because the scripts
                        // return their answers through window.external.lsapi.tmpval. Without it,
                        // dirty is forced to false, and the return also skips phase two.
                        WindowExternalAbstract windowExternal = _lastSetWindowExternal as WindowExternalAbstract;
                        if (windowExternal == null || !windowExternal.IsEnabled())
                        {
                            Log.Error("window.external not set or window external not enabled!");
                            dirty = false;
                            return;
                        }

                        // first check, if a registration of application file happened for any documents and if these wants a feedback that they are dirty
                        for (var idx = 0; idx < _ie_dirtyCheckCallbackFunctionNames.Count; idx++)
                        {
                            // build JS action
                            var action = "";

                            // The generated script stores the function's return value in tmpval,
                            // which the C# side reads back below.
                            action += "{ window.external.lsapi.tmpval = window.";
                            action += _ie_dirtyCheckCallbackFunctionNames[idx];
                            action += "(); }";

                            // execute JS script
                            try
                            {
                                // tmpval is cleared before each call, so a value left by an
                                // earlier script is not taken as this answer.
                                _lastSetWindowExternal.lsapi.tmpval = null;
                                _webBrowserControl.ExecScript(action);

                                // Polls every 50 ms until EXEC_SCRIPT_TIMEOUT_MILLIS has passed.
                                // With 2000 ms that is at most about 40 sleeps, and this thread
                                // blocks throughout.
                                DateTime stampTimeout = DateTime.Now.AddMilliseconds(EXEC_SCRIPT_TIMEOUT_MILLIS);
                                while (_lastSetWindowExternal.lsapi.tmpval == null)
                                {
                                    System.Threading.Thread.Sleep(50);
                                    if (DateTime.Now >= stampTimeout)
                                    {
                                        break;
                                    }
                                }

                                if (_lastSetWindowExternal.lsapi.tmpval != null)
                                {
                                    // The cast expects a boolean. Any other type throws, the catch
                                    // below logs it, and the loop moves on with dirty unchanged.
                                    dirty = (bool)_lastSetWindowExternal.lsapi.tmpval;
                                    Log.Debug("ie_session_EvIsDirty: JS function ", _ie_dirtyCheckCallbackFunctionNames[idx], "() returned ", dirty, " (session ", SessionInfo_Internal.Session, ")");
                                }
                                else
                                {
                                    // No answer within the timeout counts as clean for this
                                    // callback.
                                    dirty = false;
                                }

                                // The first true answer ends phase one; later callbacks are not
                                // asked.
                                if (dirty)
                                {
                                    break;
                                }
                            }
                            catch (Exception e)
                            {
                                var msg = "ie_session_EvIsDirty: JS script " + action + " failed (session " + SessionInfo_Internal.Session + ")";
                                Log.LogException(e, msg);
                            }
                        }
                    }

                    // Phase two also runs when no callback is registered, as long as dirty is
                    // still false.
                    if (!dirty)
                    {
                        // second, check the global stamp of epcm-conform pages as backup for not registered callbacks
                        // because:
                        // 1. At the moment, no JS-like framework exists that is consequently using that registration mechanism in SAP Standard.
                        // 2. Both BW models where dirty will not be recognized with both registrations via SAP standard and JS application files

                        var action = "";

                        // The script prefers window.EPCM and otherwise scans the child frames,
                        // taking the first frame whose EPCM is not null. Errors inside single
                        // frames are swallowed, so frames the script cannot access are skipped.
                        action += "{\n";
                        action += "  var _nwbc_dirty=false;\n";
                        action += "  if(typeof window.EPCM==\"object\"){\n";
                        action += "     try {\n";
                        action += "       if(window.EPCM!=null) {\n";
                        action += "         _nwbc_dirty = window.EPCM.getGlobalDirty();\n";
                        action += "       }\n";
                        action += "     } catch (ex) {}\n";
                        action += "  }\n";
                        action += "  else{\n";
                        action += "     for (var idx = 0; idx < window.frames.length; idx++) {\n";
                        action += "       try {\n";
                        action += "         if(window.frames[idx].EPCM!=null) {\n";
                        action += "           _nwbc_dirty = window.frames[idx].EPCM.getGlobalDirty();\n";
                        action += "           break;\n";
                        action += "         }\n";
                        action += "       } catch (ex) {}\n";
                        action += "    }\n";
                        action += "  }\n";

                        // build JS action
                        action += "  try {\n";
                        // The result goes into tmpval inside its own try. If window.external is
                        // missing in the page, tmpval stays null and the C# wait runs until the
                        // timeout.
                        action += "    window.external.lsapi.tmpval = _nwbc_dirty;\n";
                        action += "  } catch (ex) {}\n";
                        action += "}\n";

                        // execute JS script
                        try
                        {
                            // Unlike phase one, this phase checks only that a window.external
                            // exists, not that it is enabled.
                            if (_lastSetWindowExternal == null)
                            {
                                Log.Error("window.external not set!");
                                return;
                            }

                            _lastSetWindowExternal.lsapi.tmpval = null;
                            _webBrowserControl.ExecScript(action);

                            DateTime stampTimeout = DateTime.Now.AddMilliseconds(EXEC_SCRIPT_TIMEOUT_MILLIS);
                            while (_lastSetWindowExternal.lsapi.tmpval == null)
                            {
                                System.Threading.Thread.Sleep(50);
                                if (DateTime.Now >= stampTimeout)
                                {
                                    break;
                                }
                            }

                            // Without an answer, dirty keeps its current value, which is false at
                            // this point.
                            if (_lastSetWindowExternal.lsapi.tmpval != null)
                            {
                                dirty = (bool)_lastSetWindowExternal.lsapi.tmpval;
                                Log.Debug("ie_session_EvIsDirty: JS function EPCM.getGlobalDirty() returned ", dirty, " (session ", SessionInfo_Internal.Session, ")");
                            }

                            // The early return ends the same way as falling through; finally still
                            // records the result.
                            if (dirty)
                            {
                                // do not continue calls on this canvas...
                                return;
                            }
                        }
                        catch (Exception e)
                        {
                            var msg = "ie_session_EvIsDirty: JS script " + action + " failed (session " + SessionInfo_Internal.Session + ")";
                            Log.LogException(e, msg);
                        }
                    }

                }
                finally
                {
                    footprint.SetResult(dirty);
                }
            }
        }

        /// <summary>
        /// Notifies each registered closure callback before the session ends. Return values are
        /// ignored, and each failure is logged on its own.
        /// </summary>
        public void EvBeforeSessionClosure()
        {
            using (new Footprint<Ambits.Browser>("session=", SessionInfo_Internal.Session))
            {
                if (_ie_beforeSessionClosureCallbackFunctionNames.Count == 0)
                {
                    Log.Debug("ie_session_EvBeforeSessionClosure: no JS function registered (session ", SessionInfo_Internal.Session, ")");
                    return;
                }
                for (var idx = 0; idx < _ie_beforeSessionClosureCallbackFunctionNames.Count; idx++)
                {

                    // build JS action
                    var action = "";

                    action += "{ window.";
                    action += _ie_beforeSessionClosureCallbackFunctionNames[idx];
                    action += "(); }";

                    try
                    {
                        // execute JS script
                        _webBrowserControl.ExecScript(action);
                    }
                    catch (Exception e)
                    {
                        var msg = "ie_session_EvBeforeSessionClosure: JS script " + action + " failed (session " + SessionInfo_Internal.Session + ")";
                        Log.LogException(e, msg);
                    }
                }
            }
        }

        /// <summary>
        /// Null throws before the list changes; the same name may be registered more than once.
        /// </summary>
        public void EvDirtyCheckCallbackRegistered(string functionName)
        {
            using (new Footprint<Ambits.Browser>("functionName=", functionName))
            {
                if (functionName == null)
                {
                    throw new ArgumentNullException();
                }
                _ie_dirtyCheckCallbackFunctionNames.Add(functionName);
            }
        }

        /// <summary>
        /// Removes only the first equal entry.
        /// </summary>
        public void EvDirtyCheckCallbackUnregistered(string functionName)
        {
            using (new Footprint<Ambits.Browser>("functionName=", functionName))
            {
                if (functionName == null)
                {
                    throw new ArgumentNullException();
                }
                _ie_dirtyCheckCallbackFunctionNames.Remove(functionName);
            }
        }

        /// <summary>
        /// Null throws; the function name is also recorded on the footprint.
        /// </summary>
        public void EvBeforeSessionClosureCallbackRegistered(string functionName)
        {
            using (new Footprint<Ambits.Browser>("functionName=", functionName))
            {
                if (functionName == null)
                {
                    throw new ArgumentNullException();
                }
                _ie_beforeSessionClosureCallbackFunctionNames.Add(functionName);
            }
        }

        /// <summary>
        /// Removes one occurrence, and an absent name is ignored.
        /// </summary>
        public void EvBeforeSessionClosureCallbackUnregistered(string functionName)
        {
            using (new Footprint<Ambits.Browser>("functionName=", functionName))
            {
                if (functionName == null)
                {
                    throw new ArgumentNullException();
                }
                _ie_beforeSessionClosureCallbackFunctionNames.Remove(functionName);
            }
        }

        /// <summary>
        /// Asks registered functions for the url to use and returns it through url; target is only
        /// null-checked and is never passed to the script. Callbacks are tried in order, and the
        /// first non-empty string wins. With no callbacks, no window.external or no usable answer,
        /// url ends as an empty string. Example: callback A returns an empty string and B returns a
        /// url, so the result is B's url.
        /// </summary>
        public void EvCalculateTargetURL(string target, ref string url)
        {
            using (new Footprint<Ambits.Browser>())
            {
                if (target == null || url == null)
                {
                    throw new ArgumentNullException();
                }

                if (_ie_targetUrlCalculationCallbackFunctionNames.Count == 0)
                {
                    url = "";
                    Log.Debug("ie_session_EvCalculateTargetURL: no JS function registered (session ", SessionInfo_Internal.Session, ")");
                    return;
                }

                if (_lastSetWindowExternal == null)
                {
                    Log.Error("window.external not set!");
                    url = "";
                    return;
                }

                for (var idx = 0; idx < _ie_targetUrlCalculationCallbackFunctionNames.Count; idx++)
                {

                    // build JS action
                    var action = "";

                    action += "{ window.external.lsapi.tmpval = window.";
                    action += _ie_targetUrlCalculationCallbackFunctionNames[idx];
                    action += "(); }";

                    // execute JS script
                    try
                    {
                        _lastSetWindowExternal.lsapi.tmpval = null;
                        _webBrowserControl.ExecScript( action);

                        DateTime stampTimeout = DateTime.Now.AddMilliseconds(EXEC_SCRIPT_TIMEOUT_MILLIS);
                        while (_lastSetWindowExternal.lsapi.tmpval == null)
                        {
                            System.Threading.Thread.Sleep(50);
                            if (DateTime.Now >= stampTimeout)
                            {
                                break;
                            }
                        }

                        if (_lastSetWindowExternal.lsapi.tmpval != null)
                        {
                            // A non-string answer makes this cast throw; the catch logs it and the
                            // next callback is tried.
                            url = (string)_lastSetWindowExternal.lsapi.tmpval;
                            Log.Debug("ie_session_EvCalculateTargetURL: JS function ", _ie_targetUrlCalculationCallbackFunctionNames[idx], "() returned ", url, " (session ", SessionInfo_Internal.Session, ")");
                        }
                        else
                        {
                            url = "";
                        }

                        // url cannot be null here, since both branches above assigned a string.
                        if (url.Length > 0)
                        {
                            return;
                        }
                    }
                    catch (Exception e)
                    {
                        var msg = "ie_session_EvCalculateTargetURL: JS script " + action + " failed (session " + SessionInfo_Internal.Session + ")";
                        Log.LogException(e, msg);
                    }
                }
                // Reached only when no callback produced a non-empty url, whatever earlier
                // iterations assigned.
                url = "";
            }
        }

        /// <summary>
        /// Null throws; duplicates are kept and are asked twice.
        /// </summary>
        public void EvTargetUrlCalculationCallbackRegistered(string functionName)
        {
            using (new Footprint<Ambits.Browser>("functionName=", functionName))
            {
                if (functionName == null)
                {
                    throw new ArgumentNullException();
                }
                _ie_targetUrlCalculationCallbackFunctionNames.Add(functionName);
            }
        }

        /// <summary>
        /// Removes the first equal entry only.
        /// </summary>
        public void EvTargetUrlCalculationCallbackUnregistered(string functionName)
        {
            using (new Footprint<Ambits.Browser>("functionName=", functionName))
            {
                if (functionName == null)
                {
                    throw new ArgumentNullException();
                }
                _ie_targetUrlCalculationCallbackFunctionNames.Remove(functionName);
            }
        }

        /// <summary>
        /// Delivers an event to each registered receive function as window.&lt;name&gt;(nameSpace,
        /// name, parameters), with each argument passed through ToJSString before it is spliced
        /// into the script text. Initialize subscribes this method to the shared session-context
        /// events, so every initialized canvas receives each event.
        /// </summary>
        public void EvReceiveEvent(string nameSpace, string name, string parameters)
        {

            using (new Footprint<Ambits.Browser>())
            {
                if (_ie_receiveEventCallbackFunctionNames.Count == 0)
                {
                    Log.Debug("ie_session_EvReceiveEvent: no JS function registered (session ", SessionInfo_Internal.Session, ")");
                    return;
                }
                for (var idx = 0; idx < _ie_receiveEventCallbackFunctionNames.Count; idx++)
                {

                    // build JS action
                    var action = "";

                    action += "{ window.";
                    action += _ie_receiveEventCallbackFunctionNames[idx];
                    action += "(";
                    action += nameSpace.ToJSString();
                    action += ",";
                    action += name.ToJSString();
                    action += ",";
                    action += parameters.ToJSString();
                    action += "); }";

                    // execute JS script
                    try
                    {
                        _webBrowserControl.ExecScript(action);
                    }
                    catch (Exception e)
                    {
                        var msg = "ie_session_EvReceiveEvent: JS script " + action + " failed (session " + SessionInfo_Internal.Session + ")";
                        Log.LogException(e, msg);
                    }
                }
            }
        }

        /// <summary>
        /// Hands an event that reached no subscribed callback to the page's global EPCM.raiseEvent,
        /// without looking at the callback lists. The arguments are converted with ToJSString as in
        /// EvReceiveEvent, and a failing script is logged.
        /// </summary>
        public void EvUnsubscribedReceiveEvent(string nameSpace, string name, string parameters)
        {

            using (new Footprint<Ambits.Browser>())
            {

                // try to delegate the events to the correct target in epcm...
                // build JS action
                var action = "";

                action += "{ EPCM.raiseEvent(";
                action += nameSpace.ToJSString();
                action += ",";
                action += name.ToJSString();
                action += ",";
                action += parameters.ToJSString();
                action += "); }";

                // execute JS script
                try
                {
                    _webBrowserControl.ExecScript(action);
                }
                catch (Exception e)
                {
                    var msg = "ie_session_EvUnsubscribedReceiveEvent: JS script " + action + " failed (session " + SessionInfo_Internal.Session + ")";
                    Log.LogException(e, msg);
                }
            }
        }

        /// <summary>
        /// Null throws; the name is added even if it is already present.
        /// </summary>
        public void EvReceiveEventCallbackRegistered(string functionName)
        {
            using (new Footprint<Ambits.Browser>("functionName=", functionName))
            {
                if (functionName == null)
                {
                    throw new ArgumentNullException();
                }
                _ie_receiveEventCallbackFunctionNames.Add(functionName);
            }
        }

        /// <summary>
        /// Removes one occurrence of the name.
        /// </summary>
        public void EvReceiveEventCallbackUnregistered(string functionName)
        {
            using (new Footprint<Ambits.Browser>("functionName=", functionName))
            {
                if (functionName == null)
                {
                    throw new ArgumentNullException();
                }
                _ie_receiveEventCallbackFunctionNames.Remove(functionName);
            }
        }

        /// <summary>
        /// Calls each registered menu function with the menu id and the entry id, both converted
        /// with ToJSString.
        /// </summary>
        public void EvMenuEntrySelected(string menuId, string entryId)
        {
            using (new Footprint<Ambits.Browser>())
            {
                if (_ie_menuSelectionCallbackFunctionNames.Count == 0)
                {
                    Log.Debug("ie_session_EvMenuEntrySelected: no JS function registered (session ", SessionInfo_Internal.Session, ")");
                    return;
                }
                for (var idx = 0; idx < _ie_menuSelectionCallbackFunctionNames.Count; idx++)
                {

                    // build JS action
                    var action = "";

                    action += "{ window.";
                    action += _ie_menuSelectionCallbackFunctionNames[idx];
                    action += "(";
                    action += menuId.ToJSString();
                    action += ",";
                    action += entryId.ToJSString();
                    action += "); }";

                    // execute JS script
                    try
                    {
                        _webBrowserControl.ExecScript(action);
                    }
                    catch (Exception e)
                    {
                        var msg = "ie_session_EvMenuEntrySelected: JS script " + action + " failed (session " + SessionInfo_Internal.Session + ")";
                        Log.LogException(e, msg);
                    }
                }
            }
        }

        /// <summary>
        /// Null throws; duplicates are accepted.
        /// </summary>
        public void EvMenuSelectionCallbackRegistered(string functionName)
        {
            using (new Footprint<Ambits.Browser>("functionName=", functionName))
            {
                if (functionName == null)
                {
                    throw new ArgumentNullException();
                }
                _ie_menuSelectionCallbackFunctionNames.Add(functionName);
            }
        }

        public void EvMenuSelectionCallbackUnregistered(string functionName)
        {
            using (new Footprint<Ambits.Browser>("functionName=", functionName))
            {
                if (functionName == null)
                {
                    // This is the only registration method that passes the parameter name to the
                    // exception.
                    throw new ArgumentNullException("functionName");
                }
                _ie_menuSelectionCallbackFunctionNames.Remove(functionName);
            }
        }

        /// <summary>
        /// Passes a print request to each registered print function; the canvas itself prints
        /// nothing.
        /// </summary>
        public void EvPrint()
        {
            using (new Footprint<Ambits.Browser>())
            {
                if (_ie_printCallbackFunctionNames.Count == 0)
                {
                    Log.Debug("ie_session_EvPrint: no JS function registered (session ", SessionInfo_Internal.Session, ")");
                    return;
                }
                for (var idx = 0; idx < _ie_printCallbackFunctionNames.Count; idx++)
                {

                    // build JS action
                    var action = "";

                    action += "{ window.";
                    action += _ie_printCallbackFunctionNames[idx];
                    action += "(); }";

                    // execute JS script
                    try
                    {
                        _webBrowserControl.ExecScript(action);
                    }
                    catch (Exception e)
                    {
                        var msg = "ie_session_EvPrint: JS script " + action + " failed (session " + SessionInfo_Internal.Session + ")";
                        Log.LogException(e, msg);
                    }
                }
            }
        }

        /// <summary>
        /// Null throws; the name is appended to the print list.
        /// </summary>
        public void EvPrintCallbackRegistered(string functionName)
        {
            using (new Footprint<Ambits.Browser>("functionName=", functionName))
            {
                if (functionName == null)
                {
                    throw new ArgumentNullException();
                }
                _ie_printCallbackFunctionNames.Add(functionName);
            }
        }

        /// <summary>
        /// Removes the first equal name from the print list.
        /// </summary>
        public void EvPrintCallbackUnregistered(string functionName)
        {
            using (new Footprint<Ambits.Browser>("functionName=", functionName))
            {
                if (functionName == null)
                {
                    throw new ArgumentNullException();
                }
                _ie_printCallbackFunctionNames.Remove(functionName);
            }
        }

        /// <summary>
        /// Resizes the popup that belongs to this canvas's session to the size the page asked for.
        /// Both values arrive boxed and are unboxed as int, so a boxed double or string throws, and
        /// the error is only logged. The resize itself is marshalled to the UI thread.
        /// </summary>
        public void EvEPCMSetPopupSize(object width, object height)
        {
            using (new Footprint<Ambits.Browser>("width=", width, " height=", height))
            {
                if (SessionInfo_Internal == null || SessionInfo_Internal.Session == null)
                {
                    Log.Error("Could not set popup size, sessionIndo unknown.");
                    return;
                }
                // A null result means no popup window was found for the session id, and the
                // request is dropped.
                var window = SessionInfo_Internal.Session.Id.TryFindPopupWindow();
                if (window == null)
                {
                    Log.Error("Could not set popup size, corresponding popup not found for session: " + SessionInfo_Internal.Session);
                    return;
                }
                try
                {
                    int iWidth = (int)width;
                    int iHeight = (int)height;

                    // The unboxing happens before this call, on the calling thread, where the
                    // surrounding catch covers it.
                    UI.Thread.RunOrBeginRun(delegate
                        {
                            SetPopupCanvasSize(window, iWidth, iHeight);
                        });

                }
                catch (Exception e)
                {
                    Log.LogException(e, "Failed to set popup size");
                }
            }
        }

        /// <summary>
        /// Returns the window.external of the canvas shown in the tab that owns sessionId, if that
        /// canvas is a SapBrowserCanvas; otherwise external keeps the caller's value. It reads
        /// another canvas's field, not this one's.
        /// </summary>
        public void EvGetOpenerWindowExternal(SessionId sessionId, ref IWindowExternal external)
        {
            TabModel existingTab = sessionId.FetchTab();
            MainCanvasContainer existingCanvasContainer = existingTab.FetchCanvasContainer();
            if (existingCanvasContainer != null && existingCanvasContainer.Canvas is SapBrowserCanvas)
            {
                SapBrowserCanvas sapBrowserCanvas = existingCanvasContainer.Canvas as SapBrowserCanvas;
                external = sapBrowserCanvas._lastSetWindowExternal;
            }
        }
        #endregion

        /// <summary>
        /// Grows a popup to fit a requested content size and never shrinks it; once IsResize is
        /// set, the method does nothing. The difference between the requested size and the
        /// container's window size is added to the current pixel size plus 20. Example: a request
        /// of 600 wide, a container 580 wide and a pixel width of 580 give 600-580=20 and a target
        /// of 580+20+20=620; Width becomes the larger of ActualWidth and 620.
        /// </summary>
        private static void SetPopupCanvasSize(dramevel.nw.nwbc.core.implementation.ui.windows.CanvasWindow window, int iWidth, int iHeight)
        {
            if (window is PopupWindow)
            {
                var cw = (PopupWindow)window;
                if (cw.IsResize)
                {
                    return;
                }

                if (window.CanvasContainer != null && window.CanvasContainer != null)
                {
                    double nonPixelWidth = iWidth - window.CanvasContainer.ActualWidthWnd;
                    double nonPixelHeight = iHeight - window.CanvasContainer.ActualHeightWnd;


                    // Grip mode is off while the code writes Width and Height;
                    // popupWindow_SizeChanged marks IsResize only while grip mode is on.
                    cw.IsSizeGripMode = false;
                    window.Width = Math.Max(window.ActualWidth, window.ActualPixelWidth + nonPixelWidth + 20);
                    window.Height = Math.Max(window.ActualHeight, window.ActualPixelHeight + nonPixelHeight + 20);
                }

                // Grip mode is turned back on whether or not a size was written. The window is
                // then moved fully on screen 50 ms later.
                cw.IsSizeGripMode = true;
                UI.Thread.BeginRun(delegate
                {
                    window.EnsureCompletelyVisible();
                }, 50, "EnsureCompletelyVisible");
            }
        }

        /// <summary>
        /// Marks a popup as resized once its size changes while in grip mode, and
        /// SetPopupCanvasSize then ignores further size requests for it. NewWindowGeneric attaches
        /// this handler for modal popups.
        /// </summary>
        private static void popupWindow_SizeChanged(object sender, System.Windows.SizeChangedEventArgs e)
        {
            if (sender is PopupWindow)
            {
                var cw = (PopupWindow)sender;
                if (cw.IsSizeGripMode)
                {
                    if (!cw.IsResize)
                    {
                        cw.IsResize = true;
                    }
                }
            }
        }
        #region Dispose

        /// <summary>
        /// Hooks the full browser handler set and the shared session-context events, then registers
        /// the control as a browser. It does nothing while the control is not ready;
        /// OnSapBrowserReadyToUse calls it again once the control is.
        /// </summary>
        public override void Initialize()
        {
            using (new Footprint<Ambits.Browser>())
            {
                //: Only when the BrowserControl is already initialized we can set it as browser
                if (_webBrowserControl.IsReady)
                {
                    RegisterWebBrowserEventHandler();
                    RegisterSessionContextEventHandler();
                    try
                    {
                        _webBrowserControl.RegisterAsBrowser = true;
                    }
                    catch (Exception e)
                    {
                        Log.LogException(e, "Failed to register as browser");
                    }
                }
            }
        }

        /// <summary>
        /// Decides how a script-initiated close is handled, and true tells WindowClosing to cancel
        /// the browser's own close. An interceptor canvas on a javascript url disposes its
        /// interceptor. A canvas inside a ShellWindow empties its container asynchronously.
        /// Anything else returns false and lets the browser go ahead.
        /// </summary>
        internal Boolean CloseBrowserWindow()
        {
            using (new Footprint<Ambits.Browser>("SapBrowserCanvas.Initialize->WindowClosing"))
            {
                // Note: On the nwbc-interceptor, javascript window closings are transformed in 'Quit'-events within the webbrowser.
                // If the Quit event is fired from a overlayed popup (interceptor) that contains calles from the parent application via epcm
                // we are going to see a hang (might be a connection to the synchronous calling of interceptor.Dispose()?!).
                // This does not seem to happen for normal interceptors or canvases. To avoid this case, we redirect it to Dispose here and
                // return true so that subsequent webbrowser.Quit calls are not proceeded...
                if (Interceptor != null && CurrentUrl.StartsWith("javascript"))
                {
                    Interceptor.Dispose();
                    return true;
                }

                CanvasWindow parentWindow = _canvasContainer.ParentWindow;
                if (parentWindow is ShellWindow)
                {
                    _canvasContainer.AsyncEmpty();
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Runs Dispose with the state set beforehand to SynchronouslyDisposeCalled, and returns
        /// true only when the blank navigation reached Destroyed. When Dispose skips the navigation
        /// because the control is missing or ForceDirectDispose holds, nothing here changes the
        /// state, so this returns false while the delayed release is still scheduled.
        /// </summary>
        public override Boolean AsyncDispose()
        {
            DisposeState = DisposeStateType.SynchronouslyDisposeCalled;
            Dispose();
            if (DisposeState == DisposeStateType.Destroyed)
            {
                OnAsyncSessionDestroyed();
                return true;
            }
            return false;
        }

        /// <summary>
        /// Tears the canvas down in steps: unsubscribe the app-wide handlers, post the abort form
        /// when a termination key is known, navigate to about:blank and wait, then release the
        /// control five seconds later. If the blank navigation does not end in Destroyed, the
        /// handlers are put back, the container is told the destruction was cancelled, and nothing
        /// is scheduled, so the canvas stays usable and Dispose can be called again.
        /// </summary>
        public override void Dispose()
        {
            using (new Footprint<Ambits.Browser>())
            {
                // _alreadyDisposed becomes true only when DisposeControl finishes.
                if (_alreadyDisposed)
                {
                    return;
                }

                // Deregister
                App.Current.OnRecordingStateChanged -= OnAppRecordingStateChanged;
                NWBCCommands.DOMExplorerCommand.Executed -= OnDomExplorerCommandExecuted;

                // TerminateApp opens its own hidden tab to post the abort form, and it does so
                // before this control is blanked.
                if (_terminationAttrKey.IsSet())
                {
                    TerminateApp();
                }

                if (_webBrowserControl != null && _webBrowserControl.WebBrowser != null)
                {
                    // The title handler is detached before the blank navigation, so about:blank's
                    // title never reaches the tab; it is attached again if disposal is cancelled.
                    _webBrowserControl.TitleChange -= webBrowserControl_TitleChange;

                    if (!ForceDirectDispose())
                    {
                        // Blocks while pumping messages until about:blank completes, fails or hits
                        // the wait limit; the returned state decides whether disposal continues.
                        DisposeState = SynchronousBrowserNavigation.Do(_webBrowserControl, DISPOSAL_URL);
                        if (DisposeState != DisposeStateType.Destroyed)
                        {
                            OnAsyncSessionDestructionCanceled();

                            // Register again
                            App.Current.OnRecordingStateChanged += OnAppRecordingStateChanged;
                            NWBCCommands.DOMExplorerCommand.Executed += OnDomExplorerCommandExecuted;
                            _webBrowserControl.TitleChange += webBrowserControl_TitleChange;
                            return;
                        }
                    }
                }

                // Give dsm some time to deliver the abort() via the old ie-process.
                UI.Thread.BeginRun(delegate
                {
                    // The delayed callback checks the flag again, since DisposeControl may have
                    // run in the meantime. Canvases with an interceptor leave the release to it,
                    // and the others release the control directly.
                    if (_alreadyDisposed)
                    {
                        return;
                    }
                    if (Interceptor != null)
                    {
                        Interceptor.Dispose();
                    }
                    else
                    {
                        DisposeControl();
                    }
                }, 5 * 1000, "Dispose Browser UserControl and Ax after waiting for DSM for 5 sec");
            }
        }

        /// <summary>
        /// True when the browser is busy, the canvas has an interceptor, and the location is
        /// neither a javascript window-closing url nor the Terminator path. Dispose then skips the
        /// blank navigation and goes straight to the delayed release. Plain tabs without an
        /// interceptor always take the navigation route.
        /// </summary>
        private bool ForceDirectDispose()
        {
            //        Synchronous Navigation To about:blank does not work while webbrowser is busy until the webbrowser Document it is busy with has completed loading - no DocumentCompleted for the current document is fired
            //        If Busy=true - it means our webbrowser is currently navigating - so we also cannot navigate to about:blank
            //        This is fine when we close normal tabs (interceptor is Empty) as the webbrowser has already been navigated to about:blank which will stop current navigation 
            //        If we close a hidden popup tab (interceptor has content), we need to directly dispose the current webbrowser
            if (_webBrowserControl.WebBrowser.Busy
                && Interceptor != null // If no interceptor available navigation is happening within a normal tab - we can continue navigation to about:blank if busy is true since we want to navigate away from opened url
                // otherwise if navigation is in progress we can close the canvas without navigating to about:blank
                && !(URLTools.IsJavascriptWndClosingUrl(_webBrowserControl.LocationURL)) // a js window opener/canvas has already been navigated to about:blank or the browser is currently busy loading - interceptor is alive until IE is closed 
                && !_webBrowserControl.LocationURL.Contains("/irj/servlet/prt/portal/prtroot/dramevel.portal.dsm.Terminator")) // a navigation to a tabbrowserContainer is currently in progress (in this case we are called from tabbedModel.ForceSyncClose() that relies on async close of tab - we can keep popup alive 
            {
                return true;
            }
            return false;
        }
        #endregion

        #region public interface

        /// <summary>
        /// Returns null after DisposeControl; otherwise returns the control's live location.
        /// </summary>
        public override string CurrentUrl
        {
            get
            {
                if (_webBrowserControl == null)
                {
                    return null;
                }

                return _webBrowserControl.LocationURL;
            }
        }

        public override string CurrentTitle
        {
            get
            {
                return _title;
            }
        }

        // Creates a browser session. Actually the arguments are not optional as you can see these
        // are completely ignored by the canvas currently.
        public override void AsyncNavigate(string url, NavigationContext context)
        {
            // Do not access state of WebBrowser control before it is initialized...
            if (_webBrowserControl.IsReady)
            {
                // Ready path. The old state is captured only for the footprint. The termination
                // key comes from the context, and null becomes an empty string, so a navigation
                // without a key also clears a key set earlier.
                SAPWebBrowserState oldState = _webBrowserControl.State;
                _terminationAttrKey = context.TerminationAttrKey ?? "";

                using (new Footprint<Ambits.Browser>("url=", url, " ", oldState))
                {
                    // The headers are built once per call and sent together with the context's
                    // post body.
                    string postHeaders = BrowserHelper.CreateHeaders(new[] {
						"Content-Type: application/x-www-form-urlencoded",
						 "sap-user-agent: nwbc/3.0"
					});

                    //SessionInfo_Internal already available if context is second call to create session so use session access and not SessionInfo_Internal
                    if (SessionInfo_Internal.Session is SapSession)
                    {
                        // window.external is chosen by session type. Each of the three known
                        // session types carries its own, and any other type gets null with a
                        // warning.
                        this.WindowExternal = ((SapSession)SessionInfo_Internal.Session).WindowExternal;
                    }
                    else if (SessionInfo_Internal.Session is SapFioriSession)
                    {
                        this.WindowExternal = ((SapFioriSession)SessionInfo_Internal.Session).WindowExternal;
                    }
                    else if (SessionInfo_Internal.Session is SidePanelSession)
                    {
                        this.WindowExternal = ((SidePanelSession)SessionInfo_Internal.Session).WindowExternal;
                    }
                    else
                    {
                        Log.Warn("No window.external will be set!");
                        this.WindowExternal = null;
                    }

                    // An unset url loads the blank page instead.
                    if (!url.IsSet())
                    {
                        url = DISPOSAL_URL;
                    }

                    // reset favicon on navigation
                    _canvasContainer.SetTabSystemInfo(null);

                    // track last navigation url for scanning if onload document is a file download.
                    _internalLocationUrl = url;

                    _webBrowserControl.Navigate(url, null, null, context.Postbody, postHeaders);
                }
            }
            else
            {
                // Not ready: the request waits in the queue, and OnSapBrowserReadyToUse replays it
                // in arrival order.
                _asyncNavigateQueue.Add(new NavigateData(url, context));
            }
        }

        /// <summary>
        /// Builds the url that ends or suspends the server session, or returns null when none
        /// should be sent. It returns null when there is no start url, when the start url equals
        /// its esid variant, when the command is already in the url, or when the url lacks
        /// ;sap-ext-sid= and the node is neither AppmgrBrowserApplication nor AppmgrApplication.
        /// Example: suspend false and a url containing ;sap-ext-sid= give that url with
        /// sap-sessioncmd=USR_LOGOFF added by AddUrlParameter.
        /// </summary>
        private string GetLogoffUrl(Boolean suspend)
        {
            string command = "sap-sessioncmd=" + (suspend ? "USR_SUSPEND" : "USR_LOGOFF");
            // Don't send logoff URL as the session is based on a new window event with existing session id. We don't want to kill calling session !!!
            string url = (SessionInfo_Internal.StartupInfo.StartURLWithEsid.IsSet() ? SessionInfo_Internal.StartupInfo.StartURLWithEsid : SessionInfo_Internal.StartupInfo.StartURL);

            if (!url.IsSet())
            {
                return null;
            }
            if (SessionInfo_Internal.StartupInfo.StartURL.Equals(SessionInfo_Internal.StartupInfo.StartURLWithEsid))
            {
                Log.Verbose("Don't send logoff URL as the session is based on a new window event with existing session id. We don't want to kill calling session !!!");
                return null;
            }

            if (url.IndexOf(command) > 0)
            {
                // Will there eventually already be a sap-sessioncmd parameter in the start url!?
                return null;
            }

            if (url.IndexOf(";sap-ext-sid=") < 0 && SessionInfo_Internal.Session.Node.CanvAppType != CanvasAppType.AppmgrBrowserApplication && SessionInfo_Internal.Session.Node.CanvAppType != CanvasAppType.AppmgrApplication)
            {
                // No logout for web connections...		
                return null;
            }

            // AddUrlParameter works on the copied reference in newUrl, so url itself keeps its
            // value.
            string newUrl = url;
            BrowserHelper.AddUrlParameter(ref newUrl, command);
            return newUrl;
        }

        /// <summary>
        /// Serializes the session connection's cookies for url, or returns null when the canvas has
        /// no session.
        /// </summary>
        private string GetCookiesForUrl(String url)
        {
            var session = SessionInfo_Internal.Session;

            if (session != null)
            {

                return session.Connection.GetCookies(url).AsCookieString();
            }
            return null;
        }
        #endregion

        #region Event Handler

        /// <summary>
        /// Answers the control's cookie request; InternalCreate wires this handler through the
        /// early handler set.
        /// </summary>
        private string webBrowserControl_GetCookiesForUrl(string url)
        {
            return GetCookiesForUrl(url);
        }

        /// <summary>
        /// Only registers event handling of cookie request. We don't need ActiveObject events 
        /// as we deactivated these
        /// </summary>
        private void RegisterEarlyWebBrowserEventHandler()
        {
            // The early set is hooked in InternalCreate, before Initialize adds the full set.
            // UnregisterEarlyWebBrowserEventHandler mirrors this list one for one.
            _webBrowserControl.GetCookiesForUrlEvent += new SapBrowser.GetCookiesForUrlHandler(webBrowserControl_GetCookiesForUrl);
            _webBrowserControl.BeforeNavigate2 += webBrowserControl_FirstBeforeNavigate2;
            _webBrowserControl.SetSecureLockIcon += webBrowserControl_SetSecureLockIcon;
            _webBrowserControl.PrivacyImpactedStateChange += webBrowserControl_PrivacyImpactedStateChange;
            _webBrowserControl.FileDownload += webBrowserControl_FileDownload;
            _webBrowserControl.OnDocumentClick += webBrowserControl_OnDocumentClick;
            _webBrowserControl.OnDocumentMouseup += webBrowserControl_OnDocumentMouseup;
            _webBrowserControl.OnDocumentKeyup += webBrowserControl_OnDocumentKeyup;
        }

        /// <summary>
        /// Removes exactly the early set; UnregisterWebBrowserEventHandler calls it.
        /// </summary>
        private void UnregisterEarlyWebBrowserEventHandler()
        {
            _webBrowserControl.GetCookiesForUrlEvent -= new SapBrowser.GetCookiesForUrlHandler(webBrowserControl_GetCookiesForUrl);
            _webBrowserControl.BeforeNavigate2 -= webBrowserControl_FirstBeforeNavigate2;
            _webBrowserControl.SetSecureLockIcon -= webBrowserControl_SetSecureLockIcon;
            _webBrowserControl.PrivacyImpactedStateChange -= webBrowserControl_PrivacyImpactedStateChange;
            _webBrowserControl.FileDownload -= webBrowserControl_FileDownload;
            _webBrowserControl.OnDocumentClick -= webBrowserControl_OnDocumentClick;
            _webBrowserControl.OnDocumentMouseup -= webBrowserControl_OnDocumentMouseup;
            _webBrowserControl.OnDocumentKeyup -= webBrowserControl_OnDocumentKeyup;
        }

        /// <summary>
        /// The full handler set, hooked from Initialize only when the control is ready.
        /// UnregisterWebBrowserEventHandler removes the same list.
        /// </summary>
        private void RegisterWebBrowserEventHandler()
        {
            _webBrowserControl.BeforeNavigate2 += webBrowserControl_BeforeNavigate2;
            _webBrowserControl.DocumentComplete += webBrowserControl_DocumentComplete;
            _webBrowserControl.DownloadBegin += webBrowserControl_DownloadBegin;
            _webBrowserControl.DownloadComplete += webBrowserControl_DownloadComplete;
            _webBrowserControl.TitleChange += webBrowserControl_TitleChange;
            _webBrowserControl.NewWindow3 += webBrowserControl_NewWindow3;
            _webBrowserControl.WindowClosing += webBrowserControl_WindowClosing;
            _webBrowserControl.OnQuit += webBrowserControl_Quit;
            _webBrowserControl.OnStatusChanged += webBrowserControl_OnStatusChanged;
            _webBrowserControl.OnUserRefresh += webBrowserControl_OnUserRefresh;
            _webBrowserControl.OnUserNewWindow += webBrowserControl_OnUserNewWindow;
        }

        /// <summary>
        /// Subscribes to the process-wide FederatedRuntime events, so every initialized canvas
        /// receives them. The event source holds a reference to this canvas until DisposeControl
        /// unsubscribes.
        /// </summary>
        private void RegisterSessionContextEventHandler()
        {
            FederatedRuntime.INSTANCE.SessionContextEvents.NwbcSetPopupSize += EvEPCMSetPopupSize;
            FederatedRuntime.INSTANCE.SessionContextEvents.NwbcReceiveEvent += EvReceiveEvent;
            FederatedRuntime.INSTANCE.SessionContextEvents.NwbcUnsubscribedReceiveEvent += EvUnsubscribedReceiveEvent;
            FederatedRuntime.INSTANCE.SessionContextEvents.NwbcGetOpenerWindowExternal += EvGetOpenerWindowExternal;
        }

        /// <summary>
        /// Mirror of RegisterSessionContextEventHandler; DisposeControl calls it.
        /// </summary>
        private void UnregisterSessionContextEventHandler()
        {
            FederatedRuntime.INSTANCE.SessionContextEvents.NwbcSetPopupSize -= EvEPCMSetPopupSize;
            FederatedRuntime.INSTANCE.SessionContextEvents.NwbcReceiveEvent -= EvReceiveEvent;
            FederatedRuntime.INSTANCE.SessionContextEvents.NwbcUnsubscribedReceiveEvent -= EvUnsubscribedReceiveEvent;
            FederatedRuntime.INSTANCE.SessionContextEvents.NwbcGetOpenerWindowExternal -= EvGetOpenerWindowExternal;
        }

        /// <summary>
        /// Besides the full set, this also removes the early set and the script error logger, so no
        /// browser event reaches these handlers after DisposeControl.
        /// </summary>
        private void UnregisterWebBrowserEventHandler()
        {
            if (_webBrowserControl == null)
            {
                return;
            }

            _webBrowserControl.BeforeNavigate2 -= webBrowserControl_BeforeNavigate2;
            _webBrowserControl.DocumentComplete -= webBrowserControl_DocumentComplete;
            _webBrowserControl.DownloadBegin -= webBrowserControl_DownloadBegin;
            _webBrowserControl.DownloadComplete -= webBrowserControl_DownloadComplete;
            _webBrowserControl.TitleChange -= webBrowserControl_TitleChange;
            _webBrowserControl.NewWindow3 -= webBrowserControl_NewWindow3;
            _webBrowserControl.WindowClosing -= webBrowserControl_WindowClosing;
            _webBrowserControl.OnQuit -= webBrowserControl_Quit;
            _webBrowserControl.OnStatusChanged -= webBrowserControl_OnStatusChanged;
            _webBrowserControl.OnUserRefresh -= webBrowserControl_OnUserRefresh;
            _webBrowserControl.OnUserNewWindow -= webBrowserControl_OnUserNewWindow;

            UnregisterEarlyWebBrowserEventHandler();
            _webBrowserControl.OnScriptError -= webBrowserControl_OnScriptError;
        }

        /// <summary>
        /// One-shot handler: on the first BeforeNavigate2 it detaches itself and does nothing else.
        /// </summary>
        private void webBrowserControl_FirstBeforeNavigate2(SapBrowser sender, beforeNavigate2EventArgs e)
        {
            _webBrowserControl.BeforeNavigate2 -= webBrowserControl_FirstBeforeNavigate2;
        }


        #region CanvasUi

        /// <summary>
        /// True between SetBusy and the next SetIdle; it makes SetBusy act only on the first call
        /// of a busy phase.
        /// </summary>
        private bool isBusy;
        /// <summary>
        /// Set by SetIdle and cleared by SetBusy. The delayed idle callback acts only while the
        /// flag is still set, so a busy phase that starts within 500 ms cancels the pending idle.
        /// </summary>
        private bool idleSet;

        /// <summary>
        /// This handler will be executed as the current navigation process was busy and started. 
        /// </summary>
        internal void SetBusy(string msg)
        {
            // Busy signals that arrive while already busy are ignored, so the status keeps the
            // first message of the phase.
            if (!isBusy)
            {
                isBusy = true;
                idleSet = false;
                _canvasContainer.SetBusy();

                //if you call the factory canvas lock for creation you don't get a parent window - so the status is ignored here...
                if (_canvasContainer.ParentWindow != null)
                {
                    if (_uiStatus == null)
                    {
                        // The status is bound to the parent window's id. A later busy phase that
                        // starts before the delayed idle has run updates the existing entry
                        // instead of creating a second one.
                        _uiStatus = new UiStatus(_canvasContainer.ParentWindow.CanvasWindowId, msg);
                    }
                    else
                    {
                        _uiStatus.TranslatedMessage = msg;
                        _uiStatus.CanvasWindowId = _canvasContainer.ParentWindow.CanvasWindowId;
                    }
                }

                // IE might not provide onStop events in case of downloads, which might end up in a never ending "loading"
                _infiniteLoopTimer.Start();
            }
        }

        /// <summary>
        /// Forces idle when a busy phase outlasts a tick, covering cases where no end signal ever
        /// arrives.
        /// </summary>
        private void _infiniteLoopTimer_Tick(object sender, EventArgs e)
        {
            SetIdle();
        }

        /// <summary>
        /// This handler will be executed as the current navigation process has ended.
        /// This is the right place to handle old process behavior!
        /// </summary>
        internal void SetIdle()
        {
            // Both flags change at once, but the UI update waits 500 ms. Example: SetIdle at 0 ms
            // followed by SetBusy at 200 ms clears idleSet, so the callback at 500 ms does nothing
            // and the container never sees the short idle.
            idleSet = true;
            isBusy = false;
            UI.Thread.BeginRun(delegate
               {
                   if (idleSet)
                   {
                       if (_uiStatus != null)
                       {
                           _uiStatus.Finished();
                           _uiStatus = null;
                       }
                       _canvasContainer.SetIdle();
                       idleSet = false;
                       _infiniteLoopTimer.Stop();
                   }
               }, 500 /* ms */, "Delay set Idle");
        }

        #endregion

        private bool _isIdle;
        /// <summary>
        /// Makes DsmSendAbortUrl send at most once per canvas; no member resets it.
        /// </summary>
        private bool _abortUrlAlreadySent;
        private SapBrowserCanvas.WebBrowserServiceProvider _webBrowserServiceProvider;

        /// <summary>
        /// Runs before each navigation of the page or its frames. It marks the canvas as fetching,
        /// shows busy for real page changes, closes the tab for a mailto url equal to the node url,
        /// and checks other non-script urls against the whitelist. A rejected url is cancelled and
        /// replaced by an inline warning page. Cookies are then refreshed for every url that went
        /// through the check.
        /// </summary>
        private void webBrowserControl_BeforeNavigate2(SapBrowser sender, beforeNavigate2EventArgs e)
        {
            using (new Footprint<Ambits.Browser>("URL=", e.Url))
            {
                string newUrl = e.Url as string;
                CanvasState = CanvasState.Fetching;

                if (string.IsNullOrEmpty(newUrl) == false)
                {
                    // The http prefix test is case-insensitive and also covers https.
                    if (newUrl.ToLower().StartsWith("http") || newUrl.ToLower().StartsWith("res://nwbc.exe"))
                    {

                        // A change of only the fragment stays on the current page and is not shown
                        // as busy. Example: a current url ending in /page and a new one ending in
                        // /page#top split into the part before # and top; that first part equals
                        // CurrentUrl, so SetBusy is skipped.
                        String[] urlParts = newUrl.Split('#');
                        if (urlParts.Length <= 1 || !urlParts[0].Equals(CurrentUrl))
                        {
                            SetBusy("Navigating to " + newUrl);
                        }
                    }

                    /* bug 137519 always close mail tab as client will be started in an external shell !!!*/

                    if (newUrl.StartsWith("mailto:") && SessionInfo_Internal.Session.Node.Url == newUrl)
                    {
                        Log.Verbose("This navigation is identified as a mailto: url and therefore we directly close the tab, as the browser handle this by itself: "+newUrl);
                        // The tab closes only when the mailto url is exactly the node's url.
                        _canvasContainer.CloseTab();
                    }

                    // Script, about and res urls skip the whitelist; these prefix tests are
                    // case-sensitive.
                    if (!newUrl.StartsWith("javascript:") && !newUrl.StartsWith("about:") && !newUrl.StartsWith("res:"))
                    {
                        /* bugId 67951 - First check if first url of a multi url session node  - call the configured security handler asking about an unknown host ! */
                        Connection connection = this.SessionInfo_Internal.Session != null ? this.SessionInfo_Internal.Session.Connection : FederatedRuntime.INSTANCE.ActiveConnection;

                        // Without a session, the runtime's active connection is used for the
                        // whitelist check.
                        if (!SecurityUtil.IsUrlOkUsingNwbcWhitelist(newUrl, connection))
                        {
                            //Block request...
                            Log.Warn("Prevent loading of RISKY url:", newUrl);
                            try
                            {
                                // The warning page is loaded into the browser object that raised
                                // the event, which may be a frame.
                                var IE2 = e.PPDisp as dramevel.nw.nwbc.browser.api.IWebBrowser2;

                                if (IE2 != null)
                                {
                                    IE2.Stop();
                                    var navCaption = Translation.Get(NwbcTextID.SH_SECURITY_WARNING);
                                    String shortenedUrl = newUrl;
                                    if (shortenedUrl.IsSet())
                                    {
                                        // The query string is cut off before the url is shown: a
                                        // url ending in /x?a=1 is displayed up to /x, HTML-encoded
                                        // inside em tags.
                                        int urlParamsPos = shortenedUrl.IndexOf("?");
                                        if (urlParamsPos >= 0)
                                        {
                                            shortenedUrl = shortenedUrl.Substring(0, urlParamsPos);
                                        }
                                    }
                                    var navMsg = Translation.Get(NwbcTextID.SH_SECURITY_WARNING_MSG, "<em>" + System.Net.WebUtility.HtmlEncode(shortenedUrl) + "</em>");
                                    // Line breaks in the translated text become br tags, because
                                    // the message is inserted as HTML.
                                    navMsg = navMsg.Replace("\n", "<br/>");
                                    // The whole warning page follows the about: scheme as inline
                                    // markup, with the inline style drawing a red border.
                                    var errorUrl = "about:" +
                                          "<HEAD><title>" + navCaption + "</title></Head>" +
                                          "<Body style='border-color:#FF0000; border-width:5px; border-style:solid; padding:4px'>" +
                                          "<p><strong>" + navCaption + "</strong></p>" +
                                          "<p>" + navMsg + "</p>" +
                                          "</Body>";

                                    object o_frame = null;
                                    object o_headers = null;
                                    object o_postdata = null;
                                    object o_flags = null;

                                    IE2.Navigate(errorUrl, ref o_flags, ref o_frame, ref o_postdata, ref o_headers);
                                }
                            }
                            catch (Exception)
                            { }
                            finally
                            {
                                // finally runs even when building or loading the warning fails, so
                                // the original navigation is always cancelled and the busy state
                                // cleared.
                                e.Cancel = true;
                                /* bugid 102437 set the browser state correctly to idle */
                                SetIdle();
                            }
                        }
                        /* bugId 70275 end  - remark: callback could have changed session zone configuration */

                        /* bug 64442 - refresh cookies */
                        BcUtility.RefreshCookies(connection, newUrl);
                    }
                }
            }
        }

        /// <summary>
        /// Runs for each completed document, top-level or frame. Every call resets the scrollbar
        /// style, registers as browser, ends the busy phase, raises ScreenComplete and marks the
        /// canvas valid. Script injection, system info and favicon handling run only for the
        /// top-level document.
        /// </summary>
        private void webBrowserControl_DocumentComplete(SapBrowser sender, documentCompleteEventArgs e)
        {
            using (new Footprint<Ambits.Browser>("url=", e.Url))
            {
                _webBrowserControl.SetScrollbarStyle("auto");

                string newUrl = e.Url as string;

                // Dumping the full document text is switched on through configuration, and a
                // failure to read the text is only logged.
                if (ConfigManager.Instance.ReadValue<bool>(ConfigEntry.DEBUGLOG_BROWSERCANVAS_DOCUMENTCOMPLETE))
                {
                    try
                    {
                        Log.Verbose("Browser.Document=\n", _webBrowserControl.GetDocumentText());
                    }
                    catch (Exception exc)
                    {
                        Log.LogException(exc, "Failed to log browser content");
                    }
                }

                #region register canvas as browser, if possible

                // Set on every completed document, not only the first.
                _webBrowserControl.RegisterAsBrowser = true;

                #endregion

                // Check if canvas contains overlay popup. This prevents tab closing while overlay popup is active
                if (BrowserHelper.IsUrlParameter(newUrl, "sap-inbox-overlay"))
                {
                    // A document url carrying sap-inbox-overlay sets the flag that
                    // ContainsOverlayPopup reports to block tab closing.
                    _containsOverlayPopup = true;
                }

                //guard for changed document in IE, only react to events of the application object!
                if (string.IsNullOrEmpty(newUrl) == false && e.PPDisp == _webBrowserControl.Application)
                {
                    // The steps below need both a window.external and a session.
                    if (_lastSetWindowExternal != null && SessionInfo_Internal.Session != null)
                    {
                        // The startup document is not recorded, so in that case
                        // _internalLocationUrl keeps the last url loaded through AsyncNavigate.
                        if (newUrl != SessionInfo_Internal.StartupInfo.StartURL)
                        {
                            // track last navigation url for scanning if onload document is a file download.
                            _internalLocationUrl = newUrl;
                        }

                        // Top-level documents that reach this point clear the overlay flag.
                        _containsOverlayPopup = false;
                        bool isPortalUrl = BrowserHelper.IsPortalUrl(newUrl);

                        Connection connection = this.SessionInfo_Internal.Session.Connection;

                        // An ABAP connection with a portal url only produces a warning, and
                        // processing continues.
                        if (connection.Type == ConnectionType.ABAP)
                            // external browser api is only supported with $WEB connections
                        {
                            if (isPortalUrl)
                            {
                                Log.Warn("Limitation check fails !!!! - ABAP connection with portal url - not allowed !!!");
                            }
                        }

                        //OnDocumentComplete, the JavaScript content should already be available and can be changed!
                        WindowExternalAbstract windowExternal = _lastSetWindowExternal as WindowExternalAbstract;
                        // Injection needs an enabled WindowExternalAbstract and an accessible
                        // document.
                        if (windowExternal != null && windowExternal.IsEnabled())
                        {
                            IHTMLDocument2 document = this.domAccessor.Document2;

                            if (document != null)
                            {
                                //first execute this for optimized performance as it could cause a navigation to portal url, wherin we are circumventing this
                                var jsString = "";

                                // CRM Fix: 
                                //----------
                                // replace EPCM object from the external epcm object from iview if accessing url is not to an irj address
                                // Problem: in CRM the epcm object issued by the IView is shortcutting the navigation events that are triggered by dragging teh IViews to different tabs
                                //          needed for all tabs in NWBC CRM where the information is stored in a hidden field into the response of the navigation
                                //          on the server (server based navigation)
                                // IN DEV-MODE portal url and should be replaced by
                                // window.external.epcm request path
                                if (connection.Type == ConnectionType.ABAP && !isPortalUrl)
                                {
                                    //Note: do not use EPCM for the call, as the js file could be completely overwritten
                                    jsString += "LSAPI=window.external.lsapi;\n"; // this is because some js files assume that window.external is replaced by $nwbc. CRM Fix:  as we overwrite the EPCM object we also need to overwrite LSAPI in case it's invoked in portal js libraries
                                    // Replaces the page's EPCM and LSAPI globals with the objects
                                    // on window.external, and rebinds window.SSR.portalManager
                                    // when both SSR and UCF_PortalManager exist. This is done only
                                    // for ABAP connections on non-portal urls.
                                    jsString += "EPCM=window.external.epcm; if(window.SSR && typeof UCF_PortalManager != \"undefined\") window.SSR.portalManager = new UCF_PortalManager(EPCM);\n";
                                    Log.Verbose("The EPCM object is changed and overwritten by NWBC with window.external.epcm.");
                                }

                                // Redefines window.close so that a script close only calls
                                // lsapi.closeSession. Unlike the EPCM replacement, this runs for
                                // every enabled external.
                                jsString += "function nwbc_windowclose_function() {\n";
                                jsString += "  window.external.lsapi.closeSession();\n";
                                jsString += "}\n";
                                jsString += "window.close=nwbc_windowclose_function;\n";

                                _webBrowserControl.ExecScript(jsString);
                            }
                        }

                        //then execute this, monitor multiple directions (we dont know if sidepanelsap.dispatcher.js is called before nwbmSupport.js is called) - the libraries could also be missing..
                        //execute this again if already set to handle only portal scenarios..
                        if (string.IsNullOrEmpty(newUrl) == false && connection.Type == ConnectionType.ABAP && !isPortalUrl)
                        {
                            // ABAP documents on non-portal urls may get remote system info, and
                            // WEB connections get the logon system data; other combinations leave
                            // the tab's system info untouched here.
                            ProvideRemoteSystemInfo(newUrl);
                        }
                        else if (connection.Type == ConnectionType.WEB)
                        {
                            ProvideLogonSystemData();
                        }
                    }


                    // The first link with rel icon wins, and rel shortcut icon is tried only when
                    // no such link exists.
                    HtmlTagCollection icons = domAccessor.GetFilteredTags("link", new HtmlAttributeCollection {
													                                                       {"rel", "icon"}                                                                  
																				                         });
                    if (icons.Count == 0)
                    {
                        icons = domAccessor.GetFilteredTags("link", new HtmlAttributeCollection {
													                                             {"rel", "shortcut icon"}                                                                  
																				                   });
                    }
                    if (icons.Count > 0)
                    {
                        _favIconUrl = icons[0].Attributes["href"];
                        // A protocol-relative href gets http: prepended, and a dot-relative href
                        // is resolved against the document url. Example: a document at
                        // .../app/index.html with href ./img/f.ico gives .../app/img/f.ico. Any
                        // other href, root-relative ones included, is kept as written.
                        if (_favIconUrl.StartsWith("//"))
                        {
                            _favIconUrl = "http:" + _favIconUrl;
                        }
                        else if (_favIconUrl.StartsWith("."))
                        {                            
                            Uri baseUri;
                            Uri relativeUri;
                            Uri.TryCreate(newUrl, UriKind.Absolute, out baseUri);
                            Uri.TryCreate(_favIconUrl, UriKind.Relative, out relativeUri);

                            // If either url fails to parse, or combining them throws, the raw
                            // relative href is kept.
                            if (baseUri!=null && relativeUri!=null)
                            {
                                try
                                {
                                    Uri combinedUri = new Uri(baseUri, relativeUri);
                                    _favIconUrl = combinedUri.AbsoluteUri;
                                }
                                catch (Exception) { }
                            }
                        }
                    }
                }

                //as IE might not send us an onStop events in cases of downloads or special handled navigations, we need good indicators for end of navigation      
                SetIdle();
                // ScreenComplete fires for frames too, since it sits outside the top-level guard.
                FireOnScreenComplete();
                CanvasState = CanvasState.Valid;
            }
        }


        /// <summary>
        /// Shows the client, system, language and user of the app's own logon on the tab, with the
        /// last field left null.
        /// </summary>
        private void ProvideLogonSystemData()
        {
            SystemInfoData systemInfoData = new SystemInfoData(App.GetSystemInfo(SystemInfoString.Client), App.GetSystemInfo(SystemInfoString.System),
                                    App.GetSystemInfo(SystemInfoString.Language),
                                    App.GetSystemInfo(SystemInfoString.User), null);

            _canvasContainer.SetTabSystemInfo(systemInfoData);
        }


        /// <summary>
        /// Decides where the tab's system info comes from for url. Urls that are not well-formed,
        /// or whose zone ranks above TRUSTED in the enum's order, get nothing. An http or https url
        /// on a host other than the connection's host starts an asynchronous remote lookup whose
        /// result, when not null, is set on the tab. Everything else falls back to
        /// ProvideLogonSystemData.
        /// </summary>
        private void ProvideRemoteSystemInfo(String url)
        {
            using (new Footprint<Ambits.Browser>("current document url = ", url))
            {
                // compare if the host data changed
                Connection connection = this.SessionInfo_Internal.Session.Connection;
                // The host of the connection url is the reference that decides whether the
                // document comes from another host.
                var start = new Uri(connection.Url);
                Uri current = new Uri(url);
                SecurityUtil.Zone zone = SecurityUtil.InternetSecurityManager.GetIeZone(current.AbsoluteUri);
                bool isLocalConnection = zone > SecurityUtil.Zone.TRUSTED;

                // fixing BUG 50406: portal URLs are not encode and will cause the next line to fail, that's why we have another check !
                // fixing additional error case where isLocalConnection throws internaly and NWBC should continue with NON lobervice...
                if (!current.IsWellFormedOriginalString() || isLocalConnection)
                {
                    return;
                }

                if (current.Scheme.IsSet() &&
                    (current.Scheme.Equals("http") || current.Scheme.Equals("https")))
                {
                    // requirement to have different source url to have a meaning in this call
                    if (!start.Host.Equals(current.Host))
                    {
                        // The delegate always returns null; only a non-null result changes the
                        // tab.
                        RemoteSystemInfoWorker.AsyncDelegate del = delegate(SystemInfoData systemInfoData)
                        {
                            if (systemInfoData != null)
                            {
                                _canvasContainer.SetTabSystemInfo(systemInfoData);
                            }


                            return null;
                        };

                        RemoteSystemInfoWorker.AsyncProvideSystemInfo(del, url, current, connection);
                        return;
                    }
                }
                // non of the prerequisites above apply for a lobservice request - therefore we use static system settings
                ProvideLogonSystemData();
            }
        }

        /// <summary>
        /// A user refresh from the keyboard or context menu goes to the app's RefreshCommand with
        /// null arguments.
        /// </summary>
        private void webBrowserControl_OnUserRefresh(SapBrowser sender, EventArgs e)
        {
            using (new Footprint<Ambits.Browser>())
            {
                Log.Verbose("Refresh was triggerd manually by user F5 or context menu");
                NWBCCommands.RefreshCommand.ExecuteExt(null, null);
            }
        }

        /// <summary>
        /// A user new-window request goes to the app's NewWindowCommand with null arguments.
        /// </summary>
        private void webBrowserControl_OnUserNewWindow(SapBrowser sender, EventArgs e)
        {
            using (new Footprint<Ambits.Browser>())
            {
                Log.Verbose("New Window was triggerd manually by user CTRL+N or context menu");
                NWBCCommands.NewWindowCommand.ExecuteExt(null, null);
            }
        }

        /// <summary>
        /// Supplies the browser object for a window the page opens: the result of NewWindowGeneric
        /// goes into e.PPDisp and is null when no window could be created.
        /// </summary>
        private void webBrowserControl_NewWindow3(SapBrowser sender, newWindow3EventArgs e)
        {
            using (new Footprint<Ambits.Browser>())
            {
                try
                {
                    e.PPDisp = NewWindowGeneric(SessionInfo_Internal, e.Url, _canvasContainer, false);
                }
                catch (Exception exc)
                {
                    Log.LogException(exc, "Failed in processing NewWindow3 call.");
                }
            }
        }

        /// <summary>
        /// While recording, key-up events go to the recorder; otherwise element events are switched
        /// off, so a late event after recording has ended also stops the stream. Failures go to
        /// Trace rather than the log.
        /// </summary>
        private void webBrowserControl_OnDocumentKeyup(SapBrowser sender, MSHtmlEventArgs e)
        {
            try
            {
                if (App.Current.IsRecording)
                {
                    App.Current.CanvasElementEvent(_canvasContainer, e);
                }
                else
                {
                    _webBrowserControl.EnableElementEvents = App.Current.IsRecording;
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.ToString());
            }
        }

        /// <summary>
        /// Same handling as the key-up handler, for mouse-up events.
        /// </summary>
        private void webBrowserControl_OnDocumentMouseup(SapBrowser sender, MSHtmlEventArgs e)
        {
            try
            {
                if (App.Current.IsRecording)
                {
                    App.Current.CanvasElementEvent(_canvasContainer, e);
                }
                else
                {
                    _webBrowserControl.EnableElementEvents = App.Current.IsRecording;
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.ToString());
            }
        }

        /// <summary>
        /// Returns true for every click without inspecting it.
        /// </summary>
        private static bool webBrowserControl_OnDocumentClick(SapBrowser sender, MSHtmlEventArgs e)
        {
            return true;
        }

        private static void webBrowserControl_PrivacyImpactedStateChange(SapBrowser sender, privacyImpactedStateChangeEventArgs e)
        {
        }

        /// <summary>
        /// Keeps the title for CurrentTitle and shows it on the tab belonging to this canvas's
        /// node.
        /// </summary>
        private void webBrowserControl_TitleChange(SapBrowser sender, titleChangeEventArgs e)
        {
            //1.Logon => Last Tab of the Logon-Session-Context => FirstTab has the current Title
            _title = e.Text;
            _canvasContainer.SetTabTitle(e.Text, false, _canvasContainer.NodeId);
        }

        /// <summary>
        /// The Quit path ignores the result, unlike WindowClosing.
        /// </summary>
        private void webBrowserControl_Quit(SapBrowser sender, EventArgs e)
        {
            CloseBrowserWindow();
        }

        /// <summary>
        /// True from CloseBrowserWindow cancels the browser's own close, because the canvas has
        /// already handled it.
        /// </summary>
        private void webBrowserControl_WindowClosing(SapBrowser sender, windowClosingEventArgs e)
        {
            e.Cancel = CloseBrowserWindow();
        }

        private static void webBrowserControl_DownloadBegin(SapBrowser sender, EventArgs e)
        {
        }

        private static void webBrowserControl_DownloadComplete(SapBrowser sender, EventArgs e)
        {
        }

        /// <summary>
        /// finished true ends the busy phase; any other status starts or continues one, with msg as
        /// its text.
        /// </summary>
        private void webBrowserControl_OnStatusChanged(string msg, bool finished)
        {
            if (finished)
            {
                SetIdle();
                return;
            }
            Log.Verbose("- - - - - - -> webBrowser went busy: " + msg);
            SetBusy(msg);
        }

        #region SetBusy, SetIdle - Implementation
        /// <summary>
        /// Set when a document url carries sap-inbox-overlay, and cleared for top-level documents
        /// that reach the external handling in DocumentComplete. ContainsOverlayPopup reads it.
        /// </summary>
        private bool _containsOverlayPopup;

        /// <summary>
        /// Answers service queries for IWebBrowser2 with a new WebBrowser2Service bound to the
        /// canvas, and keeps each one so that Dispose can release them all.
        /// </summary>
        internal class WebBrowserServiceProvider : BrowserUtil.IServiceProvider, IDisposable
        {
            private List<IDisposable> _createdServices = new List<IDisposable>();
            private SapBrowserCanvas _canvas;

            /// <summary>
            /// BrowserUtil.IServiceProvider implementation.
            /// We use this API only mirror current behaviour, but in future we might act as a delegate
            /// to other implementations delivering additional services. With the current API we would
            /// have to create a service associating the external object that is currently accessible via window.external
            /// on all possible 'inner' browsers (iframes), etc... 
            /// We currently implement e.g. 
            /// - InterceptorWindow.NavigateAction() => navigate via window.opener.external.NavigateAction(...)
            /// - RespondToSetPosition() => options.external.sapKey1
            /// </summary>
            public WebBrowserServiceProvider(SapBrowserCanvas canvas)
            {
                _canvas = canvas;
            }

            public void RemoteQueryService(ref Guid guidService, ref Guid riid, out object ppvObject)
            {
                ppvObject = null;
                // A match of either the service id or the interface id with the IWebBrowser2
                // type's GUID is enough; other queries get null. Each matching query creates a
                // fresh service.
                if (guidService.Equals(typeof(dramevel.nw.nwbc.browser.api.IWebBrowser2).GUID) || riid.Equals(typeof(dramevel.nw.nwbc.browser.api.IWebBrowser2).GUID))
                {
                    WebBrowser2Service webBrowser2Service = new WebBrowser2Service(_canvas);
                    _createdServices.Add(webBrowser2Service);
                    ppvObject = webBrowser2Service;
                }
            }

            /// <summary>
            /// Drops the canvas reference first, then disposes and forgets every service it
            /// created.
            /// </summary>
            public void Dispose()
            {
                _canvas = null;
                foreach (IDisposable createdService in _createdServices)
                {
                    createdService.Dispose();
                }
                _createdServices.Clear();
            }
        }

        /// <summary>
        /// Actually not required
        /// </summary>
        internal class WebBrowser2Service : SHDocVw.IWebBrowser2, IDisposable
        {
            /// <summary>
            /// Back-reference used only by Quit; Dispose clears it.
            /// </summary>
            private SapBrowserCanvas _canvas;

            /// <summary>
            /// Every IWebBrowser2 member of this service throws NotImplementedException except
            /// Quit, which closes through the canvas.
            /// </summary>
            public WebBrowser2Service(SapBrowserCanvas canvas)
            {
                _canvas = canvas;
            }

            #region IWebBrowser2 Implementation



            /// <summary>
            /// Each member from here to Width throws NotImplementedException, so a caller that
            /// reaches them through this service gets that exception.
            /// </summary>
            public bool AddressBar
            {
                get { throw new NotImplementedException(); }
                set { throw new NotImplementedException(); }
            }

            public object Application
            {
                get { throw new NotImplementedException(); }
            }

            public bool Busy
            {
                get { throw new NotImplementedException(); }
            }

            public void ClientToWindow(ref int pcx, ref int pcy)
            {
                throw new NotImplementedException();
            }

            public object Container
            {
                get { throw new NotImplementedException(); }
            }

            public object Document
            {
                get { throw new NotImplementedException(); }
            }

            public void ExecWB(SHDocVw.OLECMDID cmdId, SHDocVw.OLECMDEXECOPT cmdexecopt, ref object pvaIn, ref object pvaOut)
            {
                throw new NotImplementedException();
            }

            public string FullName
            {
                get { throw new NotImplementedException(); }
            }

            public bool FullScreen
            {
                get
                {
                    throw new NotImplementedException();
                }
                set
                {
                    throw new NotImplementedException();
                }
            }

            public object GetProperty(string property)
            {
                throw new NotImplementedException();
            }

            public void GoBack()
            {
                throw new NotImplementedException();
            }

            public void GoForward()
            {
                throw new NotImplementedException();
            }

            public void GoHome()
            {
                throw new NotImplementedException();
            }

            public void GoSearch()
            {
                throw new NotImplementedException();
            }

            public int HWND
            {
                get { throw new NotImplementedException(); }
            }

            public int Height
            {
                get
                {
                    throw new NotImplementedException();
                }
                set
                {
                    throw new NotImplementedException();
                }
            }

            public int Left
            {
                get
                {
                    throw new NotImplementedException();
                }
                set
                {
                    throw new NotImplementedException();
                }

            }

            public string LocationName
            {
                get { throw new NotImplementedException(); }
            }

            public string LocationURL
            {
                get { throw new NotImplementedException(); }
            }

            public bool MenuBar
            {
                get
                {
                    throw new NotImplementedException();
                }
                set
                {
                    throw new NotImplementedException();
                }
            }

            public string Name
            {
                get { throw new NotImplementedException(); }
            }

            public void Navigate(string url, ref object flags, ref object targetFrameName, ref object postData, ref object headers)
            {
                throw new NotImplementedException();
            }

            public void Navigate2(ref object url, ref object flags, ref object targetFrameName, ref object postData, ref object headers)
            {
                throw new NotImplementedException();
            }

            public bool Offline
            {
                get
                {
                    throw new NotImplementedException();
                }
                set
                {
                    throw new NotImplementedException();
                }
            }

            public object Parent
            {
                get { throw new NotImplementedException(); }
            }

            public string Path
            {
                get { throw new NotImplementedException(); }
            }

            public void PutProperty(string property, object vtValue)
            {
                throw new NotImplementedException();
            }

            public SHDocVw.OLECMDF QueryStatusWB(SHDocVw.OLECMDID cmdId)
            {
                throw new NotImplementedException();
            }

            /// <summary>
            /// The only working browser operation: it routes Quit to CloseBrowserWindow, with the
            /// same outcomes as a script close.
            /// </summary>
            public void Quit()
            {
                _canvas.CloseBrowserWindow();
            }

            public SHDocVw.tagREADYSTATE ReadyState
            {
                get { throw new NotImplementedException(); }
            }

            public void Refresh()
            {
                throw new NotImplementedException();
            }

            public void Refresh2(ref object level)
            {
                throw new NotImplementedException();
            }

            public bool RegisterAsBrowser
            {
                get
                {
                    throw new NotImplementedException();
                }
                set
                {
                    throw new NotImplementedException();
                }
            }

            public bool RegisterAsDropTarget
            {
                get
                {
                    throw new NotImplementedException();
                }
                set
                {
                    throw new NotImplementedException();
                }
            }

            public bool Resizable
            {
                get
                {
                    throw new NotImplementedException();
                }
                set
                {
                    throw new NotImplementedException();
                }
            }

            public void ShowBrowserBar(ref object pvaClsid, ref object pvarShow, ref object pvarSize)
            {
                throw new NotImplementedException();
            }

            public bool Silent
            {
                get
                {
                    throw new NotImplementedException();
                }
                set
                {
                    throw new NotImplementedException();
                }
            }

            public bool StatusBar
            {
                get
                {
                    throw new NotImplementedException();
                }
                set
                {
                    throw new NotImplementedException();
                }
            }

            public string StatusText
            {
                get
                {
                    throw new NotImplementedException();
                }
                set
                {
                    throw new NotImplementedException();
                }
            }

            public void Stop()
            {
                throw new NotImplementedException();
            }

            public bool TheaterMode
            {
                get
                {
                    throw new NotImplementedException();
                }
                set
                {
                    throw new NotImplementedException();
                }
            }

            public int ToolBar
            {
                get
                {
                    throw new NotImplementedException();
                }
                set
                {
                    throw new NotImplementedException();
                }
            }

            public int Top
            {
                get
                {
                    throw new NotImplementedException();
                }
                set
                {
                    throw new NotImplementedException();
                }
            }

            public bool TopLevelContainer
            {
                get { throw new NotImplementedException(); }
            }

            public string Type
            {
                get { throw new NotImplementedException(); }
            }

            public bool Visible
            {
                get
                {
                    throw new NotImplementedException();
                }
                set
                {
                    throw new NotImplementedException();
                }
            }

            public int Width
            {
                get
                {
                    throw new NotImplementedException();
                }
                set
                {
                    throw new NotImplementedException();
                }
            }

            #endregion
            #region IDisposable Members

            /// <summary>
            /// After Dispose the service no longer reaches the canvas, and Quit has nothing to
            /// call.
            /// </summary>
            public void Dispose()
            {
                _canvas = null;
            }

            #endregion
        }
        #endregion

        /// <param name="sessionInfo"></param>
        /// <param name="url"></param>
        /// <param name="parentCanvasContainer"></param>
        /// <param name="hiddenFileDownload"></param>
        /// <returns>The returned WeBrowser2 object needs to be typed = object because Browser is NOT COM safe (refer to TypeLibConverter confugiration)</returns>
        /// 
        // used by WindowEvents.appjs and startup iviews! 
        public static object NewWindowGeneric(dramevel.nw.nwbc.model.api.windowexternal.ISessionInfo sessionInfo, string url, ICanvasContainer parentCanvasContainer, bool hiddenFileDownload)
        {
            // Creates the browser that a window opened by the page will load into, and returns its
            // Application object or null. A url containing NWBC_USE_MODAL_POPUPS=X gets a modal
            // PopupWindow owned by the caller's window. Any other url gets a new interceptor tab
            // in the caller's ShellWindow, and callers in other kinds of window get null.
            // FileDownload also uses this method for hidden downloads. Exceptions are logged and
            // turn into null.
            using (new Footprint<Ambits.Browser>("Url = ", url))
            {
                try
                {
                    // sessionId is used only when the caller has a session.
                    SessionId sessionId = sessionInfo.Session != null ? sessionInfo.Session.Id : null;
                    //NOTE: Use ?& instead of & or ? to concat with url as we don't know if the start url already contains a query string with parameters

                    bool useModal = url.IsSet() && url.Contains("NWBC_USE_MODAL_POPUPS=X");
                    // New:  a full blown popup popup
                    if (useModal)
                    {
                        var popupWindow = new PopupWindow
                        {
                            SizeToContent = System.Windows.SizeToContent.Manual
                        };


                        // Without a canvas container the popup cannot host a browser, and the
                        // method returns null.
                        if (popupWindow.CanvasContainer != null)
                        {
                            // Makes the popup's container hold an interceptor-type browser canvas
                            // and returns that canvas's control.
                            SapBrowser control = (SapBrowser)popupWindow.CanvasContainer.EnsureTypeAndReturnCanvasControl(CanvasAppType.CanvasBrowserInterceptorApplication);

                            IWebBrowserCtrl browser = control.WebBrowser;

                            // Declared first and assigned below, so the Closed handler can detach
                            // the same delegate instance.
                            EventHandler<documentCompleteEventArgs> documentComplete = null;
                            // This flag is shared by all calls, so the block below runs only on
                            // the first DocumentComplete. The popup is shown and wired up once.
                            bool alreadyVariantManagementCall = false;
                            documentComplete = (sender, e) =>
                            {

                                //as the complete event may be called several times, we only consider the first call to anything relevant in order to keep the popup focus
                                if (!alreadyVariantManagementCall)
                                {
                                    alreadyVariantManagementCall = true;

                                    CanvasWindow parentWindow = parentCanvasContainer.ParentWindow;
                                    //handler OWNER SHIP SETUP
                                    Native.EnableWindow(parentWindow._hwndSource.Handle, false);
                                    // Together with the EnableWindow call above and the one in
                                    // Closed, this keeps the parent window unusable while the
                                    // popup is open.
                                    popupWindow.Owner = parentWindow;
                                    // On closing, the parent is activated, and the popup's window
                                    // settings are stored and persisted when it has a persistence
                                    // id.
                                    popupWindow.Closing += delegate
                                    {
                                        parentWindow.Activate();
                                        if (popupWindow.PersistenceIdentifier != null)
                                        {
                                            App.SETTINGS.StoreWindowSettings(popupWindow, popupWindow.PersistenceIdentifier);
                                            App.SETTINGS.Persist();
                                        }
                                    };
                                    // Re-enabling on Closed rather than on Closing keeps the
                                    // parent disabled until the popup is gone.
                                    popupWindow.Closed += delegate
                                    {
                                        Native.EnableWindow(parentWindow._hwndSource.Handle, true);
                                    };

                                    //POPUP SIZE SETUP
                                    popupWindow.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;

                                    int scrollWidth, scrollHeight;
                                    control.GetScrollSize(out scrollWidth, out scrollHeight);
                                    popupWindow.MinWidth = 1;
                                    popupWindow.MinHeight = 1;

                                    popupWindow.RestoreWindowState(url);

                                    // From now on, size changes in grip mode mark the popup as
                                    // resized, which stops later EvEPCMSetPopupSize adjustments.
                                    popupWindow.SizeChanged += new System.Windows.SizeChangedEventHandler(popupWindow_SizeChanged);
                                    popupWindow.Show();
                                    popupWindow.RegisterAsOpenWindow();
                                }
                            };

                            // Lock icon changes in the popup update the popup's own container
                            // through the shared static handler.
                            EventHandler<setSecureLockIconEventArgs> secureLock_handler
                                = (sender, e) => HandleSetSecureLockIcon(popupWindow.CanvasContainer, sender, e);

                            SapBrowserCanvas canvas = (SapBrowserCanvas)popupWindow.CanvasContainer.Canvas;
                            // A caller with a session gives the popup a session context on the
                            // same connection, created with the caller's session id.
                            if (sessionInfo.Session != null)
                            {
                                Node node = new MutableNode(sessionInfo.Session.Connection);
                                popupWindow.CanvasContainer.CreateSessionContext(node, sessionId, url);
                                Session session = popupWindow.CanvasContainer.SessionInfo.Session;

                                if (session != null)
                                {
                                    // Registers the popup under its session id in the static map.
                                    // The Closed handler removes it again and detaches both
                                    // browser handlers, so a closed popup keeps no subscriptions.
                                    __openPopups[session.Id] = popupWindow;
                                    popupWindow.Closed += delegate
                                    {
                                        __openPopups.Remove(session.Id);
                                        browser.DocumentComplete -= documentComplete;
                                        browser.SetSecureLockIcon -= secureLock_handler;
                                    };
                                    if (session is SapSession)
                                    {
                                        canvas.WindowExternal = (((SapSession)session).WindowExternal);
                                    }
                                    if (session is SapFioriSession)
                                    {
                                        canvas.WindowExternal = (((SapFioriSession)session).WindowExternal);
                                    }
                                }
                                // PrepareCanvasContainer runs after the popup's own setup. It
                                // records the last navigation point and sets up the session
                                // context and window.external for the container again.
                                PrepareCanvasContainer(node, popupWindow.CanvasContainer, url, sessionInfo, sessionId);
                            }
                            else
                            {
                                // With no caller session, the popup's container drops any session
                                // context.
                                popupWindow.CanvasContainer.DisposeSessionContext(false);
                            }


                            // register interception
                            var interceptor = new OpenWindowInterceptor(popupWindow, control, canvas);
                            // The interceptor is stored on the popup's canvas, so the canvas's
                            // close and dispose paths go through it.
                            canvas.Interceptor = interceptor;
                            interceptor.Subscribe();

                            // The control is registered as a browser before its Application object
                            // is handed back.
                            browser.RegisterAsBrowser = true;

                            // document complete determines readyness...
                            browser.DocumentComplete += documentComplete;
                            browser.SetSecureLockIcon += secureLock_handler;

                            // The Application object becomes the opener's new window; the popup
                            // itself appears only at the first DocumentComplete.
                            return browser.Application;
                        }
                        return null;
                    }

                    // Legacy:  fire and forget hidden browser
                    var connection = (sessionInfo.Session == null)
                        ? SyntheticRuntime.WEB_CONNECTION
                        : sessionInfo.Session.Connection;

                    // Hidden path: only a ShellWindow caller can host the new tab.
                    CanvasWindow parentCanvasWindow = parentCanvasContainer.ParentWindow;
                    var shellWindow = (parentCanvasWindow as ShellWindow);
                    if (shellWindow != null)
                    {
                        var newNode = new MutableNode(connection, null, null, url, CanvasAppType.CanvasBrowserInterceptorApplication);
                        // The tab starts in NavigationTriggered state with a node for the target
                        // url and is added relative to the current tab.
                        var tabModel = new TabModel { TabType = TabType.NORMAL, TabState = TabState.NavigationTriggered, NavigationContext = new NavigationContext(newNode) };
                        shellWindow._tabbedContainer.ViewModel.AddTab(tabModel, shellWindow._tabbedContainer.ViewModel.CurrentTab);
                        var container = shellWindow._tabbedContainer.GetCanvasContainer();



                        var control = container.EnsureTypeAndReturnCanvasControl(
                                    CanvasAppType.CanvasBrowserInterceptorApplication) as SapBrowser;

                        var canvas = (SapBrowserCanvas)container.Canvas;

                        // OpenTabInterceptor receives the caller's canvas, which is null when the
                        // caller is not a SapBrowserCanvas, and the hiddenFileDownload flag that
                        // FileDownload passes.
                        var interceptor = new OpenTabInterceptor(url, container, control, canvas, parentCanvasContainer.Canvas as SapBrowserCanvas, hiddenFileDownload, sessionInfo);
                        canvas.Interceptor = interceptor;
                        interceptor.Subscribe();

                        // IsInterceptorWnd is set on the control before its Application object is
                        // returned.
                        if (control != null)
                        {
                            control.IsInterceptorWnd = true;
                            return control.Application;
                        }
                    }
                    //not supporting for PopupWindows
                    return null;
                }
                catch (Exception exc)
                {
                    Log.LogException(exc, "Failed to open hidden NewWindow2 or new Tab.");
                    return null;
                }
            }
        }

        // Preparation for ShortCutExtension was this code, extracted from NewWindowGeneric.
        private static void PrepareCanvasContainer(Node node, ICanvasContainer canvasContainer, string url, dramevel.nw.nwbc.model.api.windowexternal.ISessionInfo sessionInfo, SessionId callingSessionId)
        {

            // Records the node and the calling session as the last navigation point. It then gives
            // the container a session context on the caller's connection, or drops the context
            // when the caller has no session, and attaches window.external for Sap and Fiori
            // sessions. NewWindowGeneric and TerminateApp use it.
            canvasContainer.LastNavigatedPoint = new CanvasContainerBase.LastNavigationParameters(node, callingSessionId, null, false);

            if (sessionInfo.Session != null)
            {
                Node newNode = new MutableNode(sessionInfo.Session.Connection);
                canvasContainer.CreateSessionContext(newNode, callingSessionId, url);
            }
            else
            {
                canvasContainer.DisposeSessionContext(false);
            }

            SapBrowserCanvas canvas = (SapBrowserCanvas)canvasContainer.Canvas;
            Session session = canvasContainer.SessionInfo.Session;
            // SidePanelSession is not handled here, unlike in AsyncNavigate; other session types
            // leave window.external as it was.
            if (session is SapSession)
            {
                canvas.WindowExternal = (((SapSession)session).WindowExternal);
            }
            if (session is SapFioriSession)
            {
                canvas.WindowExternal = (((SapFioriSession)session).WindowExternal);
            }
        }

        private void TerminateApp()
        {
            // Posts the abort form for this session from a hidden interceptor tab. It runs only
            // when both the terminator url and the body are set and the canvas sits in a
            // ShellWindow. The hidden tab is disposed five seconds later, whether or not the post
            // has finished.
            using (new Footprint<Ambits.Browser>())
            {
                try
                {
                    string url = GetTerminatorUrl();
                    Postbody body = GetTerminatorPostBody();
                    if (url.IsSet() && body.IsSet())
                    {
                        var connection = (SessionInfo_Internal.Session == null) ? SyntheticRuntime.WEB_CONNECTION : SessionInfo_Internal.Session.Connection;
                        var shellWindow = (_canvasContainer.ParentWindow as ShellWindow);
                        if (shellWindow != null)
                        {
                            {
                                var newNode = new MutableNode(connection, null, null, null, CanvasAppType.CanvasBrowserInterceptorApplication);
                                shellWindow._tabbedContainer.ViewModel.AddTab(newNode);

                                var container = shellWindow._tabbedContainer.GetCanvasContainer();
                                var control = container.EnsureTypeAndReturnCanvasControl(
                                            CanvasAppType.CanvasBrowserInterceptorApplication) as SapBrowser;

                                // The new container is prepared with this canvas's session info
                                // and session id.
                                PrepareCanvasContainer(newNode, container, url, SessionInfo_Internal, SessionInfo_Internal.Session.Id);

                                var canvas = (SapBrowserCanvas)container.Canvas;
                                // This canvas becomes the interceptor's parent, and no download
                                // flag is set.
                                var interceptor = new OpenTabInterceptor(url, container, control, canvas, this, false, null);
                                canvas.Interceptor = interceptor;
                                interceptor.Subscribe();

                                if (control != null)
                                {
                                    control.IsInterceptorWnd = true;
                                    // Scheduled before the navigation starts; the 5000 ms delay
                                    // gives the post time to go out before the tab is disposed.
                                    UI.Thread.BeginRun(delegate
                                    {
                                        try
                                        {
                                            interceptor.Dispose();
                                        }
                                        catch (Exception e)
                                        {
                                            Log.LogException(e, "Closing DSM terminator");
                                        }
                                    }, 5 * 1000, "Closing DSM terminator");

                                    // The headers add a Referer of the session start url to the
                                    // usual form content type and user agent.
                                    string headers = BrowserHelper.CreateHeaders(new[] {
                                        "Content-Type: application/x-www-form-urlencoded",
                                        "sap-user-agent: nwbc/3.0",
                                        "Referer: "+SessionInfo_Internal.StartupInfo.StartURL});

                                    // Posts the body to the terminator url, targeting the frame
                                    // named dmstargetwindowdsmsender.
                                    control.Navigate(url, null, "dmstargetwindowdsmsender", body, headers);
                                }
                            }
                        }
                    }
                }
                catch (Exception exc)
                {
                    Log.LogException(exc, "Failed in setting up an invisible terminator form.");
                }
            }
        }

        /// <summary>
        /// Joins the scheme, host and port of the start url with the dsm's relative terminator
        /// path; GetLeftPart(Authority) drops the start url's path and query. Any exception, such
        /// as a missing external or a relative start url, gives null, and TerminateApp then stops.
        /// </summary>
        private string GetTerminatorUrl()
        {
            try
            {
                string startUrl = SessionInfo_Internal.StartupInfo.StartURL;
                string relativeHandlerPath = _lastSetWindowExternal.epcm.dsm.TerminatorURL;
                return new Uri(startUrl).GetLeftPart(UriPartial.Authority) + relativeHandlerPath;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Builds the ABORT form body with the termination key inserted as is. Example: key K1
        /// gives
        /// Command=ABORT&amp;SerPropString=&amp;SerKeyString=&amp;SerAttrKeyString=K1&amp;Autoclose=1000.
        /// </summary>
        private Postbody GetTerminatorPostBody()
        {
            //NOTE: we dont know how often and if the DSM.AttributeKey is called for the current IE - therefore check, that the "sageEntry" is persisted in our member variable _terminationAttrKey.
            if (!_terminationAttrKey.IsSet())
            {
                // The key is read lazily and cached in the field, so later calls reuse it once it
                // is set.
                _terminationAttrKey = _lastSetWindowExternal.epcm.dsm.AttributeKey;
            }
            var body = String.Format("Command=ABORT&SerPropString=&SerKeyString=&SerAttrKeyString={0}&Autoclose=1000", _terminationAttrKey);
            return new Postbody(body);
        }

        public override void OnCreateSessionContext()
        {
        }

        /// <summary>
        /// Sends the logoff url, which is null when GetLogoffUrl decided against one, together with
        /// the start url, then forgets every JavaScript callback.
        /// </summary>
        public override void OnDisposeSessionContext(Boolean suspend)
        {
            using (new Footprint<Ambits.Browser>())
            {
                String logoffUrl = GetLogoffUrl(suspend);
                _webBrowserControl.SendLogOffUrl(logoffUrl, SessionInfo_Internal.StartupInfo.StartURL);

                // Clear NWBC Browser internal resources
                ClearCallbackFunctionNames();
            }
        }

        /// <summary>
        /// Sends the abort url through the same control call as the logoff, at most once per
        /// canvas.
        /// </summary>
        public void DsmSendAbortUrl(string abortUrl)
        {
            if (!_abortUrlAlreadySent)
            {
                _webBrowserControl.SendLogOffUrl(abortUrl, SessionInfo_Internal.StartupInfo.StartURL);
                _abortUrlAlreadySent = true;
            }
        }

        /// <summary>
        /// Raises an EPCM event in the first child frame whose EPCM is not null. The top window is
        /// not tried, and errors in single frames are swallowed inside the script; only a failure
        /// of the whole script is logged.
        /// </summary>
        private void DoEPCMraiseEvent(String logTitle, String jsParams)
        {
            using (new Footprint<Ambits.Browser>())
            {
                var jsManually = "";

                jsManually += "for (var idx = 0; idx < window.frames.length; idx++) {";
                jsManually += "  try {";
                jsManually += "    if(window.frames[idx].EPCM!=null) {";
                jsManually += "      window.frames[idx].EPCM.raiseEvent(" + jsParams + ");";
                jsManually += "      break;";
                jsManually += "    }";
                jsManually += "  } catch (ex) {}";
                jsManually += "}";

                // execute JS script
                try
                {
                    _webBrowserControl.ExecScript(jsManually);
                }
                catch (Exception e)
                {
                    String msg = logTitle + ": JS script " + jsManually + " failed (session " + SessionInfo_Internal.Session + ")";
                    Log.LogException(e, msg);
                }
            }
        }

        /// <summary>
        /// Fixed parameters for the help panel event.
        /// </summary>
        public override void OnHelp()
        {
            DoEPCMraiseEvent("Help", "'dramevel.portal.secondaryhelp.HelpPanelContainer','OpenHelpPanel', null, null, false");
        }

        public override void OnPersonalizeWorkArea()
        {
            // Fixed parameters for the personalization event, raised the same way.
            DoEPCMraiseEvent("OnPersonalizeWorkArea", "'urn:com.ralvalor:navigation','PersonalizeWorkArea', null, null, false");
        }

        public override void Refresh()
        {
            _webBrowserControl.Refresh2();
        }

        /// <summary>
        /// Not supported by this canvas; any access throws.
        /// </summary>
        public override object ActiveX
        {
            get
            {
                throw new System.NotImplementedException();
            }
        }

        public override event System.EventHandler ScreenComplete;

        /// <summary>
        /// Raised with null event arguments after each DocumentComplete.
        /// </summary>
        private void FireOnScreenComplete()
        {
            if (ScreenComplete != null)
            {
                ScreenComplete(this, null);
            }
        }
        #endregion
        #region dramevel.nw.nwbc.core.implementation.canvas.ISessionBasicCanvasContentHandler Members

        /// <summary>
        /// Content handling.
        /// </summary>
        /// <returns></returns>
        public override IntPtr GetCanvasHandle()
        {
            // Returns IntPtr.Zero after DisposeControl.
            if (_webBrowserControl != null)
            {
                return _webBrowserControl.Handle;
            }

            return IntPtr.Zero;
        }

        /// <summary>
        /// Content handling.
        /// </summary>
        /// <returns></returns>
        public override bool ContainsOverlayPopup
        {
            // Each read writes a log line saying whether tab closing is blocked.
            get
            {
                Log.Verbose(_containsOverlayPopup ? "BrowserCanvas contains a overlayed popup. This method returns true and closing the tab is not allowed." : "BrowserCanvas does NOT contain a overlayed popup => Closing the tab is allowed");
                return _containsOverlayPopup;
            }
        }

        /// <summary>
        /// Returns the document markup. If reading fails, it returns the exception message in angle
        /// brackets, so callers get a string instead of an exception.
        /// </summary>
        public override string GetContent()
        {
            try
            {
                return _webBrowserControl.GetDocumentText();
            }
            catch (Exception e)
            {
                Log.LogException(e, "Failed to get content from SapBrowserCanvas");
                return "<" + e.Message + ">";
            }
        }

        public override string GetFileExtension()
        {
            return ".html";
        }
        #endregion
        #region dramevel.nw.nwbc.core.implementation.canvas.ISessionBasicCanvasJavascriptHandler Members

        public override void ExecScript(string script)
        {
            // Both overloads pass straight through to the control, and any exception from the
            // control reaches the caller.
            _webBrowserControl.ExecScript(script);
        }

        public override object ExecScript(object callbackObj, string callbackMethod, object[] args)
        {
            return _webBrowserControl.ExecScript(callbackObj, callbackMethod, args);
        }

        public override object GetScriptObject()
        {
            // this method is needed for ShellWindow messageBox - the AX needs to implement certain interfaces that we will just have
            // if we get an AX object via casting to ComObject - a SapBrowserCanvas won't succeed...
            return _webBrowserControl.GetScriptObject();
        }

        #endregion

        /// <summary>
        /// The accessor lives on the control, so it is unavailable after DisposeControl.
        /// </summary>
        public DomAccessor domAccessor
        {
            get
            {
                return _webBrowserControl.domAccessor;
            }
        }

        /// <summary>
        /// Final release: unhooks the browser and session-context handlers, disposes the control
        /// and the service provider, clears Interceptor and sets _alreadyDisposed. A second call
        /// finds both references null and only clears Interceptor and sets the flag again.
        /// </summary>
        public void DisposeControl()
        {
            using (new Footprint<Ambits.Browser>())
            {
                if (_webBrowserControl != null)
                {
                    UnregisterWebBrowserEventHandler();
                    UnregisterSessionContextEventHandler();
                    _webBrowserControl.Dispose();
                    _webBrowserControl = null;
                }

                if (_webBrowserServiceProvider != null)
                {
                    _webBrowserServiceProvider.Dispose();
                    _webBrowserServiceProvider = null;
                }
                Interceptor = null;
                _alreadyDisposed = true;
            }
        }

        #region _documentCompleteEvent Implementation

        /// <summary>
        /// Event support. Use exclusively via +=, because we always register with WebBrowser
        /// safely to support standalone operation.
        /// </summary>
        private event DocumentCompleteEventHandler _documentCompleteEvent;

        /// <summary>
        /// Handler signature for the DocumentComplete wrapper; the sender is the canvas.
        /// </summary>
        public delegate void DocumentCompleteEventHandler(SapBrowserCanvas sender, documentCompleteEventArgs e);

        /// <summary>
        /// Same registrar pattern as FileDownloadRegistrar, subscribing through the private
        /// DocumentComplete wrapper.
        /// </summary>
        internal class DocumentCompleteRegistrar : RegisterCommand<SapBrowserCanvas, DocumentCompleteEventHandler>
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            internal DocumentCompleteRegistrar(SapBrowserCanvas browser, DocumentCompleteEventHandler handler)
                : base(browser, handler)
            {
            }

            protected override void Register(SapBrowserCanvas eventSource, DocumentCompleteEventHandler eventHandler)
            {
                eventSource.DocumentComplete += eventHandler;
            }

            protected override void Unregister(SapBrowserCanvas eventSource, DocumentCompleteEventHandler eventHandler)
            {
                eventSource.DocumentComplete -= eventHandler;
            }
        }

        // Naming _documentCompleteEvent instead of ... to make clear that's not a regular event.
        // This extra layer exists,because browser never de-registers the delegate that is supposed to
        // detect the startUrl has been loaded. We have to make sure we're interested when event is delivered.
        private event DocumentCompleteEventHandler DocumentComplete
        {
            // Each add attaches one forwarding handler to the control and each remove detaches
            // one, so attaches and detaches stay paired with subscriptions.
            add
            {
                _documentCompleteEvent += value;
                // currently we're not using "local scope event registration", but always register,
                // because otherwise I don't know where to initiaze the event into useful state.
                _webBrowserControl.DocumentComplete += _webBrowserControl_DocumentComplete;
            }
            remove
            {
                // currently we're not using "local scope event registration", but always register,
                // because otherwise I don't know where to initiaze the event into useful state.
                _webBrowserControl.DocumentComplete -= _webBrowserControl_DocumentComplete;
                _documentCompleteEvent -= value;
            }
        }

        /// <summary>
        /// Re-raises the control's event with this canvas as the sender.
        /// </summary>
        private void _webBrowserControl_DocumentComplete(SapBrowser sender, documentCompleteEventArgs e)
        {
            if (_documentCompleteEvent != null)
            {
                _documentCompleteEvent(this, e);
            }
        }

        #endregion

        #region _beforeNavigate2Event Implementation

        /// <summary>
        /// Event support. Use exclusively via +=, because we always register with WebBrowser
        /// safely to support standalone operation.
        /// </summary>
        private event BeforeNavigate2EventHandler _beforeNavigate2Event;

        /// <summary>
        /// Handler signature for the BeforeNavigate2 wrapper.
        /// </summary>
        public delegate void BeforeNavigate2EventHandler(SapBrowserCanvas sender, beforeNavigate2EventArgs e);

        /// <summary>
        /// Registrar for the private BeforeNavigate2 wrapper, same pattern as the others.
        /// </summary>
        internal class BeforeNavigate2Registrar : RegisterCommand<SapBrowserCanvas, BeforeNavigate2EventHandler>
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            internal BeforeNavigate2Registrar(SapBrowserCanvas browser, BeforeNavigate2EventHandler handler)
                : base(browser, handler)
            {
            }

            protected override void Register(SapBrowserCanvas eventSource, BeforeNavigate2EventHandler eventHandler)
            {
                eventSource.BeforeNavigate2 += eventHandler;
            }

            protected override void Unregister(SapBrowserCanvas eventSource, BeforeNavigate2EventHandler eventHandler)
            {
                eventSource.BeforeNavigate2 -= eventHandler;
            }
        }

        // Naming _beforeNavigate2Event instead of ... to make clear that's not a regular event.
        // This extra layer exists,because browser never de-registers the delegate that is supposed to
        // detect script errors.
        // In future we will probably find a way to wrap the raw .Net-Inteface of the control with
        // error detection.
        private event BeforeNavigate2EventHandler BeforeNavigate2
        {
            // Like the DocumentComplete wrapper, each add and remove pairs one forwarding handler
            // on the control.
            add
            {
                _beforeNavigate2Event += value;
                // currently we're not using "local scope event registration", but always register,
                // because otherwise I don't know where to initiaze the event into useful state.
                _webBrowserControl.BeforeNavigate2 += _webBrowserControl_BeforeNavigate2;
            }
            remove
            {
                // currently we're not using "local scope event registration", but always register,
                // because otherwise I don't know where to initiaze the event into useful state.
                _webBrowserControl.BeforeNavigate2 -= _webBrowserControl_BeforeNavigate2;
                _beforeNavigate2Event -= value;
            }
        }

        /// <summary>
        /// Re-raises the control's BeforeNavigate2 with this canvas as the sender.
        /// </summary>
        private void _webBrowserControl_BeforeNavigate2(SapBrowser sender, beforeNavigate2EventArgs e)
        {
            if (_beforeNavigate2Event != null)
            {
                _beforeNavigate2Event(this, e);
            }
        }

        #endregion

        #region _navigateErrorEvent Implementation

        /// <summary>
        /// Event support. Use exclusively via +=, because we always register with WebBrowser
        /// safely to support standalone operation.
        /// </summary>
        private event NavigateErrorEventHandler _navigateErrorEvent;

        /// <summary>
        /// Handler signature for the NavigateError wrapper.
        /// </summary>
        public delegate void NavigateErrorEventHandler(SapBrowserCanvas sender, navigateErrorEventArgs e);

        /// <summary>
        /// Registrar for the private NavigateError wrapper, same pattern as the others.
        /// </summary>
        internal class NavigateErrorRegistrar : RegisterCommand<SapBrowserCanvas, NavigateErrorEventHandler>
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            internal NavigateErrorRegistrar(SapBrowserCanvas browser, NavigateErrorEventHandler handler)
                : base(browser, handler)
            {
            }

            protected override void Register(SapBrowserCanvas eventSource, NavigateErrorEventHandler eventHandler)
            {
                eventSource.NavigateError += eventHandler;
            }

            protected override void Unregister(SapBrowserCanvas eventSource, NavigateErrorEventHandler eventHandler)
            {
                eventSource.NavigateError -= eventHandler;
            }
        }

        // Naming _navigateErrorEvent instead of ... to make clear that's not a regular event.
        // This extra layer exists,because browser never de-registers the delegate that is supposed to
        // detect navigateErrors.
        // In future we will probably find a way to wrap the raw .Net-Inteface of the control with
        // error detection.
        private event NavigateErrorEventHandler NavigateError
        {
            // Each add and remove pairs one forwarding handler on the control, as in the other
            // wrappers.
            add
            {
                _navigateErrorEvent += value;
                // currently we're not using "local scope event registration", but always register,
                // because otherwise I don't know where to initiaze the event into useful state.
                _webBrowserControl.NavigateError += _webBrowserControl_NavigateError;
            }
            remove
            {
                // currently we're not using "local scope event registration", but always register,
                // because otherwise I don't know where to initiaze the event into useful state.
                _webBrowserControl.NavigateError -= _webBrowserControl_NavigateError;
                _navigateErrorEvent -= value;
            }
        }

        /// <summary>
        /// Re-raises the control's NavigateError with this canvas as the sender.
        /// </summary>
        private void _webBrowserControl_NavigateError(SapBrowser sender, navigateErrorEventArgs e)
        {
            if (_navigateErrorEvent != null)
            {
                _navigateErrorEvent(this, e);
            }
        }

        #endregion

        /// <summary>
        /// Clears window.external through the setter, which also detaches the dsm listener.
        /// </summary>
        public void ReleaseWindowExternal()
        {
            using (new Footprint<Ambits.Browser>())
            {
                WindowExternal = null;
            }
        }

        /// <summary>
        /// Shared across all canvases: maps a session id to the modal popup that NewWindowGeneric
        /// created for it, and the popup's Closed handler removes the entry.
        /// </summary>
        internal static readonly Dictionary<dramevel.nw.nwbc.model.api.runtime.SessionId, PopupWindow> __openPopups = new Dictionary<SessionId, PopupWindow>();

        /// <summary>
        /// The only route to the private constructor. NeedsAsyncDispose always answers false for
        /// this canvas.
        /// </summary>
        public class SapBrowserCanvasFactory : CanvasFactory
        {
            public override Canvas Create(CanvasContainerBase canvasContainer, CanvasType type, ICanvasCallback canvasCallback)
            {
                using (new Footprint<Ambits.Browser>())
                {
                    return new SapBrowserCanvas(canvasContainer, canvasCallback);
                }
            }

            public override bool NeedsAsyncDispose(Canvas currentCanvas, CanvasAppType currentType, CanvasType newType)
            {
                return false;
            }
        }

        /// <summary>
        /// Navigates the browser to an url and waits (while pumping messages) until the navigation has finished,
        /// failed, or the waiting time is exceeded.
        /// </summary>
        private class SynchronousBrowserNavigation
        {
            /// <summary>
            /// Limit on polling rounds. The log reports _timer * 50 ms, so reaching 300 shows as
            /// 15000 ms.
            /// </summary>
            private const int MAXTIMETOWAIT = 300;
            private readonly string _url;
            private volatile bool _started;
            private volatile bool _completed;
            /// <summary>
            /// Static, so the outcome is shared by all instances, and Do returns the value left by
            /// the instance it just ran.
            /// </summary>
            private static volatile DisposeStateType _disposeType;
            private volatile bool _busy;
            private volatile int _timer;
            /// <summary>
            /// Counts instances only to tag footprints with a running number.
            /// </summary>
            private static int __instanceCount;
            private int _instance;

            /// <summary>
            /// Runs one synchronous navigation and returns its outcome: Destroyed when the url
            /// completed or failed, DestructionOnHold when the round limit was reached. A failure
            /// of the navigate task is rethrown wrapped in NwbcException.
            /// </summary>
            public static DisposeStateType Do(SapBrowser browser, string url)
            {
                using (new Footprint<Ambits.Browser>("url=", url))
                {
                    new SynchronousBrowserNavigation(browser, url);
                    return _disposeType;
                }
            }

            /// <summary>
            /// Hooks completion and error before anything else, then schedules the navigation on
            /// the UI thread and waits, pumping messages through IdleWaitUntilFinished, until the
            /// predicate returns true.
            /// </summary>
            private SynchronousBrowserNavigation(SapBrowser browser, string url)
            {
                _instance = ++__instanceCount;
                _url = url;
                using (new Footprint<Ambits.Browser>("~", _instance))
                {
                    browser.DocumentComplete += browser_DocumentComplete;
                    browser.NavigateError += browser_NavigateError;

                    TaskState state = UI.Thread.BeginRun(delegate
                    {
                        using (new Footprint<Ambits.Browser>("Trigger navigate", "~", _instance))
                        {
                            _started = true;
                            _completed = false;
                            // Reset on each run, so a result from an earlier instance does not
                            // carry over into this one.
                            _disposeType = DisposeStateType.SynchronouslyDisposeCalled;
                            _timer = 0;
                            // Busy is sampled before navigating only for logging; the navigation
                            // is issued either way.
                            bool busy = browser.WebBrowser.Busy;
                            Log.Verbose("Webbrowser Busy State = " + busy);
                            browser.Navigate(_url);
                            if (busy)
                            {
                                Log.Verbose("While Busy State is true navigation to about:blank does not occur");
                            }
                        }
                    });

                    Exception exception = null;
                    // The predicate is polled repeatedly, and each call is one round of _timer.
                    state.IdleWaitUntilFinished(() =>
                    {
                        if (state.IsFinished)
                        {
                            try
                            {
                                // Reading Result rethrows a failure of the scheduled navigate; it
                                // is wrapped and ends the wait.
                                var result = state.Result;
                            }
                            catch (Exception e)
                            {
                                exception = new NwbcException("Failed to synchronously navigate to: " + _url, e);
                                return true;
                            }
                        }

                        // At the limit the run counts as completed so the wait ends, with
                        // DestructionOnHold as the outcome.
                        if (_timer >= MAXTIMETOWAIT)
                        {
                            _completed = true;
                            _disposeType = DisposeStateType.DestructionOnHold;
                            Log.Verbose("Skip synchronousnavigation, while waiting for " + (_timer * 50) + " ms.");
                        }
                        else
                        {
                            bool busy = browser.WebBrowser.Busy;
                            Log.Verbose("IdleWaitUntilFinished - Current States: Completed = " + _completed + "; WebBrowser Busy = " + busy + "; waiting for: " + (_timer * 50) + " ms");
                            // A change from busy to not busy without a completion sets
                            // DestructionCancelled and jumps _timer to 250, leaving 50 rounds
                            // before the limit at 300. Without a later completion, the limit then
                            // replaces it with DestructionOnHold.
                            if (_busy && !busy && !_completed)
                            {
                                _disposeType = DisposeStateType.DestructionCancelled;
                                _timer = 250;
                            }
                            _busy = busy;
                            _timer++;
                        }
                        // The wait ends only after the navigate task has started and a completion,
                        // an error or the limit has been seen.
                        return _started && _completed;
                    });

                    if (exception != null)
                    {
                        throw exception;
                    }
                }
            }

            private void browser_NavigateError(SapBrowser sender, navigateErrorEventArgs e)
            {
                using (new Footprint<Ambits.Browser>("~", _instance, " url=", e.Url))
                {
                    NavigationFinished((string)e.Url, sender);
                }
            }

            private void browser_DocumentComplete(SapBrowser sender, documentCompleteEventArgs e)
            {
                using (new Footprint<Ambits.Browser>("~", _instance, " url=", e.Url))
                {
                    NavigationFinished((string)e.Url, sender);
                }
            }

            /// <summary>
            /// Only this run's url counts, and completions of other documents or frames are
            /// ignored. On a match, both handlers are detached and the outcome becomes Destroyed.
            /// </summary>
            private void NavigationFinished(string url, SapBrowser sender)
            {
                if (_started && url == _url)
                {
                    sender.DocumentComplete -= browser_DocumentComplete;
                    sender.NavigateError -= browser_NavigateError;
                    _completed = true;
                    _disposeType = DisposeStateType.Destroyed;
                }
            }
        }

        /// <summary>
        /// A form created as a tool window that does not take activation and has no parent window.
        /// </summary>
        private class NoActivatingForm : System.Windows.Forms.Form
        {
            private const int WS_EX_TOOLWINDOW = 0x00000080;
            private const int WS_EX_NOACTIVATE = 0x08000000;

            protected override System.Windows.Forms.CreateParams CreateParams
            {
                get
                {
                    System.Windows.Forms.CreateParams createParams = base.CreateParams;
                    // WS_EX_TOOLWINDOW keeps the form off the taskbar, and WS_EX_NOACTIVATE keeps
                    // it from becoming the active window when shown or clicked.
                    createParams.ExStyle |= WS_EX_TOOLWINDOW | WS_EX_NOACTIVATE;
                    createParams.Parent = IntPtr.Zero;
                    return createParams;
                }
            }
        }
    }
}
