/*
 * Hosts a CefSharp ChromiumWebBrowser inside a WinForms control and adapts it to the host's
 * browser abstraction. CefSharp handler callbacks become the base class's navigation, download,
 * authentication, certificate, popup, search and keyboard events, most of them marshalled onto the
 * UI thread. Calls made before the Chromium browser is initialized are queued, and the latest one
 * is replayed once initialization completes. A main-frame navigation whose URL needs different
 * security settings tears down the inner browser and builds a fresh one with the same handlers and
 * external object. After initialization a background search attaches a message interceptor to the
 * Chromium widget window for wheel zoom, click tracking and screen-reader detection.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Linq;
using System.Runtime.Remoting.Messaging;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using dramevel.nw.nwbc.browser.chromium.Handler;
using dramevel.nw.nwbc.browser.chromium.util;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.httpruntime.windowexternal.chrome;
using dramevel.nw.nwbc.model.api.runtime;
using WindowExternalAbstract = dramevel.nw.nwbc.runtime.implementation.WindowExternalAbstract;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;
using dramevel.nw.nwbc.util.win32;
using CefSharp;
using CefSharp.ModelBinding;
using CefSharp.WinForms;
using CefSharp.WinForms.Internals;

namespace dramevel.nw.nwbc.browser.chromium
{
    using SearchFeature = SearchFeatures;

    /// <summary>
    /// Also serves as the download item handler and remote gesture transmitter:
    /// BeforeDownloadStarted, DownloadItemUpdated, RemoteInputGesture and MenuShortcut are raised
    /// from the CefSharp handlers wired in RegisterEventHandler.
    /// </summary>
    public class ChromiumBrowserCtrl : SapBrowser, IRemoteInputGestureTransmitter, IDownloadItemHandler
    {
        /// <summary>
        /// CreateNewBrowserControl reassigns this field to a brand-new ChromiumWebBrowser, so every
        /// member reads it afresh rather than caching it; the Control property hands out whichever
        /// instance is current at the moment of the call.
        /// </summary>
        private ChromiumWebBrowser _browserCef;
        /// <summary>
        /// Holds calls made before the browser is initialized. ProcessNavigationStack pops only the
        /// most recently pushed item and discards the rest, so three queued navigations before
        /// initialization end in just the last one being loaded.
        /// </summary>
        private readonly Stack<ExecutionItem> _navigationStack;
        /// <summary>
        /// Lets the post-data workaround in Navigate(INavigateData) run at most once per
        /// ChromiumBrowserCtrl; it is set false after the first use and nothing here sets it back.
        /// </summary>
        private bool _isInitialLoad = true;
        /// <summary>
        /// Static, so a single proxy object is shared by every instance in the process; each
        /// instance adds its own window external to it and removes that entry by session id on
        /// replacement or disposal.
        /// </summary>
        private static ExternalJsProxy _external;
        private MenuHandler _menuHandler;
        private LifeSpanHandler _lifeSpanHandler;
        private DisplayHandler _displayHandler;
        private RequestHandler _requestHandler;
        private ResourceRequestHandler _resourceRequestHandler;
        private KeyboardHandler _keyboardHandler;
        private DownloadHandler _downloadHandler;
        private LoadHandler _loadHandler;
        private FindHandler _findHandler;
        private FocusHandler _focusHandler;
        private JsDialogHandler _jsDialogHandler;
        /// <summary>
        /// Incremented through Interlocked in the constructor, so instance numbers are unique even
        /// when controls are created on several threads; the first control gets 1.
        /// </summary>
        private static int _instanceCounter;
        /// <summary>
        /// Identifies this control in traces and is the key under which PopupHandler records
        /// opener-popup relationships.
        /// </summary>
        protected readonly int InstanceNumber;
        private ZoomHandler _zoomHandler;
        /// <summary>
        /// Captured in OnBrowserHandleCreated; CreateMessageHook searches beneath this window for
        /// the Chromium widget window, so the search only succeeds after the handle exists.
        /// </summary>
        private IntPtr _browserHandle;
        private ChromeWidgetMessageInterceptor _messageHook;
        private readonly ChromiumCurrentSessionInfo _currentSessionInfo = new ChromiumCurrentSessionInfo();
        /// <summary>
        /// Static hand-off flag: BeforePopup sets it while NewWindowRequested runs synchronously,
        /// so a ChromiumBrowserCtrl constructed by that handler calls SetAsPopup in
        /// InitBrowserControl; both places reset it afterwards so later controls are ordinary
        /// windows.
        /// </summary>
        private static bool _setAsPopup;
        private string _currentMainFrameLocation;
        /// <summary>
        /// One-second WinForms timer started by key events and mouse clicks; its tick raises
        /// UserInteraction once and stops the timer, so a click produces one delayed event rather
        /// than one per tick.
        /// </summary>
        private Timer _timerUserInteraction;
        /// <summary>
        /// Tracks whether renderer accessibility has already been switched on, so the WM_GETOBJECT
        /// path in the message hook enables it only once.
        /// </summary>
        private CefState _accessibilityState = CefState.Default;
        /// <summary>
        /// Object id a screen reader passes in the LParam of WM_GETOBJECT when it asks for the
        /// client area; the message hook compares against it.
        /// </summary>
        private const int OBJID_CLIENT = -4;
        /// <summary>
        /// Pairs the current window external with the session id string that RemoveWindowExternal
        /// needs later to remove the same entry from the shared proxy.
        /// </summary>
        private class ChromiumCurrentSessionInfo
        {
            public string SessionId;
            public WindowExternalAbstract WindowExternal;

            /// <summary>
            /// Updates the session id only when the new external has a session, so an external
            /// without one leaves the previous id in place; a null argument clears WindowExternal
            /// but keeps the id.
            /// </summary>
            public void SetWindowExternal(WindowExternalAbstract windowExternal)
            {
                WindowExternal = windowExternal;
                if (windowExternal?.Session != null)
                {
                    SessionId = windowExternal.Session.Id.ToString();
                }
            }
        }

        #region Construction

        /// <summary>
        /// Order matters: the static CefSharp logging switches are set before any browser exists,
        /// CEF is initialized once per process, the inner browser is created, and only then are the
        /// JavaScript proxy and the handlers attached to that browser.
        /// </summary>
        public ChromiumBrowserCtrl()
        {
            ChromiumWebBrowser.ActivateConsole = false;
            ChromiumWebBrowser.WriteToLogFile = NwbcConfiguration.Instance.GetChromiumSettingsValue<bool>(CfgEnums.WriteChromiumLogFile);

            // Interlocked returns the incremented value, so the first control gets 1 and no two
            // controls share a number.
            InstanceNumber = System.Threading.Interlocked.Increment(ref _instanceCounter);

            // Settings.Init and the cookie import from the central store run only for the first
            // control in the process; later controls find CEF already initialized and skip both.
            if (!Cef.IsInitialized)
            {
                Settings.Init();
                CookieSynchronizer.Instance.SyncAllCookiesFromCentralStore();
            }

            _navigationStack = new Stack<ExecutionItem>();

            InitControls();

            _currentMainFrameLocation = "";

            RegisterExternalJsObject();

            RegisterEventHandler();
        }

        /// <summary>
        /// Creates the inner browser first so the zoom handler and timer exist before
        /// RegisterEventHandler subscribes to them.
        /// </summary>
        private void InitControls()
        {
            InitBrowserControl();

            _zoomHandler = new ZoomHandler();

            // The interval sets the delay between a key or click and the UserInteraction event;
            // OnInteractionTimer stops the timer after one tick.
            _timerUserInteraction = new Timer { Interval = 1000 }; // time is specified in ms
        }

        /// <summary>
        /// Also called by CreateNewBrowserControl to replace the inner browser, so it must not
        /// touch handlers or the external object; those are wired separately afterwards.
        /// </summary>
        private void InitBrowserControl()
        {
            _browserCef = new ChromiumWebBrowser("")
            {
                Dock = DockStyle.Fill,
                Location = new Point(0, 0),
                Margin = new Padding(0),
                Size = new Size(1, 1),
                TabIndex = 0,
                Name = "ChromeBrowserControl"
            };
            
            Settings.WriteAdvancedVerboseTrace("New browser instance created with instance number " + InstanceNumber, InstanceNumber);

            // Set the font size at early ctrl creation phase for prevention of starngely huge fonts. OSS note 2068636
            _browserCef.BrowserSettings.DefaultFontSize = Settings.CurrentFontSizeInPx;

            // Consumes the static popup flag set by BeforePopup, so only the control constructed
            // inside that callback is marked as a popup.
            if (_setAsPopup)
            {
                _browserCef.SetAsPopup();
                _setAsPopup = false;
            }

            // Cleared so OnFrameLoadEnd can fill LocationUrl from the first main-frame load, which
            // it does only while the value is unset.
            LocationUrl = "";

            // Applies the configured security settings to the new browser; BeforeBrowse later
            // compares these settings against each main-frame URL.
            SecuritySettings.Instance.InitBrowserSettings(_browserCef.BrowserSettings);
            // The configured value is cast straight to CefState, so the configuration values and
            // CefState values must line up; BrowserCefOnIsBrowserInitializedChanged may later
            // override it with Enabled.
            _accessibilityState = (CefState)Settings.ForceRendererAccessibility;

        }

        /// <summary>
        /// Creates the shared proxy on first use only, but registers it on each new inner browser,
        /// which is why CreateNewBrowserControl calls this again after replacing the browser.
        /// </summary>
        private void RegisterExternalJsObject()
        {
            if (_external == null)
            {
                _external = new ExternalJsProxy();
            }
            _browserCef.JavascriptObjectRepository.RegisterChromeExternalProxy(_external);
        }

        /// <summary>
        /// Ignores any argument that is not a WindowExternalAbstract. Before adding the new
        /// external it removes the previous one from the shared proxy and unsubscribes its
        /// ScriptObjectAvailable, so passing the current external again, as CreateNewBrowserControl
        /// does, leaves exactly one proxy entry and one subscription.
        /// </summary>
        public override void SetExternal(object windowExternal)
        {
            if (_external != null && windowExternal is WindowExternalAbstract)
            {
                // remove old window execute the first time
                if (_currentSessionInfo.WindowExternal != null)
                {
                    // ReSharper disable once DelegateSubtraction
                    _external.RemoveWindowExternal(_currentSessionInfo.WindowExternal, _currentSessionInfo.SessionId);
                    _currentSessionInfo.WindowExternal.ScriptObjectAvailable -= OnScriptObjectAvailable;
                }

                _currentSessionInfo.SetWindowExternal((WindowExternalAbstract)windowExternal);

                _external.AddWindowExternal(_currentSessionInfo.WindowExternal);

                _currentSessionInfo.WindowExternal.ScriptObjectAvailable += OnScriptObjectAvailable;

                if (_currentSessionInfo.WindowExternal.Session != null)
                {
                    Settings.WriteAdvancedVerboseTrace("SetExternal with session ID " + _currentSessionInfo.WindowExternal.Session.Id, InstanceNumber);
                }
            }
        }

        #endregion // Construction

        #region Event Handler Registration

        /// <summary>
        /// Builds a fresh handler object for each CefSharp callback type, subscribes this control's
        /// methods and assigns the handler to the inner browser. It runs again after
        /// CreateNewBrowserControl, so each run starts from new handler instances rather than
        /// reusing the old ones.
        /// </summary>
        private void RegisterEventHandler()
        {
            _timerUserInteraction.Tick += OnInteractionTimer;
            _menuHandler = new MenuHandler();
            _menuHandler.OpenLink += OnOpenLink;
            _browserCef.MenuHandler = _menuHandler;
            _lifeSpanHandler = new LifeSpanHandler();
            _lifeSpanHandler.BeforePopup += BeforePopup;
            _lifeSpanHandler.BeforeClose += BeforeClose;
            _lifeSpanHandler.CanClose += CanClose;
            _browserCef.LifeSpanHandler = _lifeSpanHandler;
            _displayHandler = new DisplayHandler();
            _displayHandler.FaviconUrlChange += FaviconUrlChange;
            _displayHandler.TitleChanged += TitleChanged;
            _displayHandler.AddressChanged += OnAddressChanged;
            _browserCef.DisplayHandler = _displayHandler;
            _resourceRequestHandler = new ResourceRequestHandler();
            _resourceRequestHandler.BeforeInjectExternal += BeforeInjectExternal;
            _resourceRequestHandler.BeforeResourceLoaded += BeforeResourceLoaded;
            // The resource request handler is reached only through the request handler's
            // ResRequestHandler, so both must be created together for BeforeResourceLoaded and
            // BeforeInjectExternal to fire.
            _requestHandler = new RequestHandler { ResRequestHandler = _resourceRequestHandler };
            _requestHandler.BeforeBrowse += BeforeBrowse;
            _requestHandler.AuthCredentialNeeded += AuthCredentialNeeded;
            _requestHandler.OpenLink += OnOpenLink;
            _requestHandler.CertificateError += CertificateError;
            _requestHandler.RendererTerminated += OnRendererTerminated;
            _browserCef.RequestHandler = _requestHandler;
            // The keyboard handler's signatures use WPF input types, so it is created only when
            // PresentationCore is loadable; without it there is no dev-tools shortcut, keyboard
            // zoom, refresh, new-window or key-gesture forwarding.
            if (WpfInputAvailable)
            {
                RegisterKeyboardHandler();
            }
            _downloadHandler = new DownloadHandler();
            _downloadHandler.BeforeDownload += BeforeDownload;
            _downloadHandler.DownloadUpdated += DownloadUpdated;
            _browserCef.DownloadHandler = _downloadHandler;
            _loadHandler = new LoadHandler();
            _loadHandler.OnFrameLoadingStateChangedCefSharp += OnLoadingStateChanged;
            _loadHandler.OnFrameLoadStartCefSharp += OnFrameLoadStart;
            _loadHandler.OnFrameLoadEndCefSharp += OnFrameLoadEnd;
            _loadHandler.OnFrameLoadErrorCefSharp += OnLoadError;
            _browserCef.LoadHandler = _loadHandler;
            _findHandler = new FindHandler();
            _findHandler.FindResultFinished += OnFindResultFinished;
            _browserCef.FindHandler = _findHandler;
            _focusHandler = new FocusHandler();
            _focusHandler.TabOut += OnTabOut;
            _browserCef.FocusHandler = _focusHandler;
            _jsDialogHandler = new JsDialogHandler();
            _jsDialogHandler.JsBeforeUnload += OnJsBeforeUnload;
            _browserCef.JsDialogHandler = _jsDialogHandler;
            _browserCef.IsBrowserInitializedChanged += BrowserCefOnIsBrowserInitializedChanged;

            // HandleCreated supplies the window handle that CreateMessageHook needs to find the
            // Chromium widget window.
            _browserCef.HandleCreated += OnBrowserHandleCreated;
        }

        /// <summary>
        /// Mirrors RegisterEventHandler so the old handlers no longer call into this control;
        /// CreateNewBrowserControl depends on this before building the replacement browser.
        /// </summary>
        private void UnregisterEventHandler()
        {
            _timerUserInteraction.Tick -= OnInteractionTimer;
            _menuHandler.OpenLink -= OnOpenLink;
            _browserCef.MenuHandler = null;
            _lifeSpanHandler.BeforePopup -= BeforePopup;
            _lifeSpanHandler.BeforeClose -= BeforeClose;
            _lifeSpanHandler.CanClose -= CanClose;
            _browserCef.LifeSpanHandler = null;
            _displayHandler.FaviconUrlChange -= FaviconUrlChange;
            _displayHandler.TitleChanged -= TitleChanged;
            _displayHandler.AddressChanged -= OnAddressChanged;
            _browserCef.DisplayHandler = null;

            // This handler is nulled here, unlike the others, and RegisterEventHandler creates a
            // new one, so the null check covers a second call before re-registration.
            if (_resourceRequestHandler != null)
            {
                _resourceRequestHandler.BeforeInjectExternal -= BeforeInjectExternal;
                _resourceRequestHandler.BeforeResourceLoaded -= BeforeResourceLoaded;
                _resourceRequestHandler = null;
            }

            _requestHandler.ResRequestHandler = null;
            _requestHandler.BeforeBrowse -= BeforeBrowse;
            _requestHandler.AuthCredentialNeeded -= AuthCredentialNeeded;
            _requestHandler.OpenLink -= OnOpenLink;
            _requestHandler.CertificateError -= CertificateError;
            _requestHandler.RendererTerminated -= OnRendererTerminated;
            _browserCef.RequestHandler = null;
            if (WpfInputAvailable)
            {
                UnregisterKeyboardHandler();
            }
            _downloadHandler.BeforeDownload -= BeforeDownload;
            _downloadHandler.DownloadUpdated -= DownloadUpdated;
            _browserCef.DownloadHandler = null;
            _loadHandler.OnFrameLoadingStateChangedCefSharp -= OnLoadingStateChanged;
            _loadHandler.OnFrameLoadStartCefSharp -= OnFrameLoadStart;
            _loadHandler.OnFrameLoadEndCefSharp -= OnFrameLoadEnd;
            _loadHandler.OnFrameLoadErrorCefSharp -= OnLoadError;
            _browserCef.LoadHandler = null;
            _findHandler.FindResultFinished -= OnFindResultFinished;
            _browserCef.FindHandler = null;
            _focusHandler.TabOut -= OnTabOut;
            _browserCef.FocusHandler = null;
            _jsDialogHandler.JsBeforeUnload -= OnJsBeforeUnload;
            _browserCef.JsDialogHandler = null;
            _browserCef.IsBrowserInitializedChanged -= BrowserCefOnIsBrowserInitializedChanged;

            _browserCef.HandleCreated -= OnBrowserHandleCreated;
        }

        /// <summary>
        /// The keyboard handler works with WPF's input types (PresentationCore); where they are missing (Mono) the
        /// browser runs without it, so the methods naming them are never compiled there.
        /// </summary>
        private static readonly bool WpfInputAvailable = Type.GetType("System.Windows.Input.KeyGesture, PresentationCore, Version=4.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35") != null;

        /// <summary>
        /// Wires zoom, refresh, new-window, system-key, gesture and dev-tools shortcuts; KeyEvent
        /// only starts the user-interaction timer.
        /// </summary>
        private void RegisterKeyboardHandler()
        {
            _keyboardHandler = new KeyboardHandler();
            _keyboardHandler.InternalShowDevTools += InternalShowDevTools;
            _keyboardHandler.UserZoomLevelChange += OnUserZoomLevelChange;
            _keyboardHandler.UserRefresh += OnUserRefresh;
            _keyboardHandler.UserNewWindow += OnUserNewWindow;
            _keyboardHandler.OnKeyGesture += OnKeyGesture;
            _keyboardHandler.UserSysKeyUp += OnUserSysKeyUp;
            _keyboardHandler.KeyEvent += OnKeyEvent;
            _browserCef.KeyboardHandler = _keyboardHandler;
        }

        private void UnregisterKeyboardHandler()
        {
            _keyboardHandler.InternalShowDevTools -= InternalShowDevTools;
            _keyboardHandler.UserZoomLevelChange -= OnUserZoomLevelChange;
            _keyboardHandler.UserRefresh -= OnUserRefresh;
            _keyboardHandler.UserNewWindow -= OnUserNewWindow;
            _keyboardHandler.OnKeyGesture -= OnKeyGesture;
            _keyboardHandler.UserSysKeyUp -= OnUserSysKeyUp;
            _keyboardHandler.KeyEvent -= OnKeyEvent;
            _browserCef.KeyboardHandler = null;
        }

        #endregion // Event Handler Registration

        #region Dispose

        /// <summary>
        /// While popups opened by this control are alive, disposal is recorded with PopupHandler
        /// and the method returns early without calling base.Dispose. Otherwise _disposing is set
        /// first, so InvokeSynchronousOnUiThreadIfRequired and CanClose see the control as closing
        /// during teardown; a second call skips straight to base.Dispose.
        /// </summary>
        public override void Dispose()
        {
            if (!_disposed)
            {
                _disposing = true;

                ChromiumWebBrowser.WriteToLog("try disposing the browser instance", InstanceNumber);

                // PopupHandler keeps the opener registration made in BeforePopup; according to the
                // log text the deferred disposal is retried when the last child is removed.
                if (PopupHandler.Instance.IsPopupOwner(InstanceNumber))
                {
                    Log<Ambits.Chrome>.Verbose("This is an opener control and we skip disposing and try later, when last child gets removed");
                    PopupHandler.Instance.MarkOwnerForDisposing(InstanceNumber);
                    return;
                }

                // Call dispose as first action, to make sure that all callbacks are cancelled
                _browserCef.Dispose();

                UnregisterEventHandler();
                // CookieSynchronizer is a shared singleton, so disposing any one control disposes
                // the synchronizer used by all of them.
                CookieSynchronizer.Instance.Dispose();

                // Detaches this control's window external from the shared proxy using the stored
                // session id, so other instances' entries stay registered.
                if (_external != null && _currentSessionInfo.WindowExternal != null)
                {
                    _currentSessionInfo.WindowExternal.ScriptObjectAvailable -= OnScriptObjectAvailable;

                    // ReSharper disable once DelegateSubtraction
                    _external.RemoveWindowExternal(_currentSessionInfo.WindowExternal, _currentSessionInfo.SessionId);
                }

                _timerUserInteraction.Stop();
                _timerUserInteraction.Dispose();

                // Set before the message hook and popup cleanup so that callbacks arriving during
                // these last steps already see the control as disposed.
                _disposed = true;

                if (_messageHook != null)
                {
                    _messageHook.ReleaseHandle();
                    _messageHook = null;
                }

                PopupHandler.Instance.CleanUp(InstanceNumber);
            }

            // Runs on every call, including repeated ones, but not when disposal is deferred for
            // popups.
            base.Dispose();
        }

        #endregion

        #region cef eventhandler implementation

        /// <summary>
        /// Skips disposed browsers and the dev-tools window, so the busy state and events reflect
        /// only real page loads.
        /// </summary>
        private void OnFrameLoadStart(object sender, FrameLoadStartEventArgs e)
        {
            if (e.Browser.IsDisposed)
            {
                Log<Ambits.Chrome>.Warn("OnFrameLoadStart: Browser is disposed !!!");
                return;
            }
            if (e.Url.Contains(Settings.DevTools))
            {
                return;
            }

            // IsLoading is read from the browser rather than assumed true, because a frame start
            // can come while the main document has already finished.
            UpdateBusyAndReadystate(e.Browser.IsLoading);

            // Only about:blank raises NavigationStarting here; main-frame and sub-frame requests
            // for other URLs raise it from BeforeResourceLoaded.
            if (e.Url == "about:blank")
            {
                var navData = new NavigateData { Url = e.Url };
                var args = new NavigationStartingEventArgs(navData, e.Frame.IsMain);
                _browserCef.InvokeOnUiThreadIfRequired(() =>
                NavigationStarting?.Invoke(this, args));
            }
        }

        /// <summary>
        /// Raises NavigationCompleted and then DomContentLoaded with the same args object on the UI
        /// thread, then updates the location, security level and cookies.
        /// </summary>
        private void OnFrameLoadEnd(object sender, FrameLoadEndEventArgs e)
        {
            if (e.Browser.IsDisposed)
            {
                Log<Ambits.Chrome>.Warn("OnFrameLoadEnd: Browser is disposed !!!");
                return;
            }
            if (e.Url.Contains(Settings.DevTools))
            {
                return;
            }

            UpdateBusyAndReadystate(e.Browser.IsLoading);

            var args = new DomContentLoadedEventArgs(e.Url, e.Frame.IsMain, 0, 0, null);
            _browserCef.InvokeOnUiThreadIfRequired(() => NavigationCompleted?.Invoke(this, args));
            _browserCef.InvokeOnUiThreadIfRequired(() => DomContentLoaded?.Invoke(this, args));

            // LocationUrl is taken from a load end only while it is still empty; later main-frame
            // changes come through OnAddressChanged.
            if (e.Frame.IsMain && !LocationUrl.IsSet())
            {
                LocationUrl = e.Url;
            }
            // Computed from each loaded frame URL, so an http sub-frame finishing after an https
            // main frame sets the level back to None.
            SecurityLevel = GetSecurityLevel(e.Url);

            // Pushes the cookies for this URL to the central store after each frame load, the
            // counterpart of the import done when CEF was first initialized.
            CookieSynchronizer.Instance.SyncCookiesToCentralStore(e.Url);
        }

        /// <summary>
        /// Traces the failure and forwards URL, main-frame flag and CEF error code to
        /// NavigationFailed on the UI thread.
        /// </summary>
        private void OnLoadError(object sender, LoadErrorEventArgs loadErrorEventArgs)
        {
            Settings.WriteAdvancedVerboseTrace("OnLoadError: FailedUrl =  " + loadErrorEventArgs.FailedUrl + "; ErrorCode = " + loadErrorEventArgs.ErrorCode + " ErrorText = " + loadErrorEventArgs.ErrorText, InstanceNumber);

            var args = new NavigationFailedEventArgs(loadErrorEventArgs.FailedUrl, loadErrorEventArgs.Frame.IsMain, loadErrorEventArgs.ErrorCode);
            _browserCef.InvokeOnUiThreadIfRequired(() => NavigationFailed?.Invoke(this, args));
        }

        /// <summary>
        /// Records each main-frame target. For main-frame URLs other than dev tools, a mismatch
        /// with the current browser's security settings schedules a rebuild of the inner browser
        /// with the request's URL, headers and post data and returns true; every other case returns
        /// false.
        /// </summary>
        private bool BeforeBrowse(IWebBrowser webBrowser, IBrowser browser, IFrame frame, IRequest request, bool isRedirect)
        {
            Log.Verbose("BeforeBrowse: request.Method = " + request.Method + "; request.Url = " + request.Url);

            if (frame.IsMain)
            {
                _currentMainFrameLocation = request.Url;
            }

            if (frame.IsMain && !request.Url.Contains(Settings.DevTools))
            {
                if (!SecuritySettings.Instance.CheckCurrentBrowserSettingsIfOk(_browserCef.BrowserSettings, request.Url))
                {
                    Log<Ambits.Chrome>.Verbose("Chrome.BeforeBrowse: One of the maintained security settings does not fit to the current browser instance => Need to create a new renderer process with the correct settings");

                    var navData = GetNavDataFromRequest(request);

                    // The rebuild is posted to the UI thread because it removes and re-creates
                    // WinForms controls, and this callback comes from CEF.
                    _browserCef.InvokeOnUiThreadIfRequired(() => CreateNewBrowserControl(navData));

                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Builds one shared args object and hands it to each BasicAuthenticationRequested
        /// subscriber through BeginInvoke, so the CEF thread is not blocked while the user types
        /// credentials; the CEF callback travels along as async state.
        /// </summary>
        private void AuthCredentialNeeded(string originUrl, bool isProxy, string host, int port, string realm, string scheme, IAuthCallback callback)
        {
            Log<Ambits.Chrome>.Verbose($"Authentication Credentials needed\nURL = {originUrl}\nisProxy = {isProxy}\nhost = {host}\nport = {port}\nrealm = {realm}\nscheme = {scheme}");

            BasicAuthenticationRequestedEventArgs basicAuthenticationRequestedEventArgs = new BasicAuthenticationRequestedEventArgs(originUrl, scheme, host, realm);
            AuthenticationObject authObject = new AuthenticationObject(callback, basicAuthenticationRequestedEventArgs);

            if (BasicAuthenticationRequested != null)
            {
                foreach (var receiver in BasicAuthenticationRequested.GetInvocationList())
                {
                    EventHandler<IBasicAuthenticationRequestedEventArgs> basicAuthRequestedEventHandler = (EventHandler<IBasicAuthenticationRequestedEventArgs>)receiver;
                    // Delegate BeginInvoke runs each subscriber on a thread-pool thread and calls
                    // OnBasicAuthenticationCallback when it returns; with several subscribers the
                    // callback runs once per subscriber against the same IAuthCallback.
                    basicAuthRequestedEventHandler.BeginInvoke(this, basicAuthenticationRequestedEventArgs, OnBasicAuthenticationCallback, authObject);
                }
            }
        }

        /// <summary>
        /// Recovers the invoked delegate and the AuthenticationObject from the remoting
        /// AsyncResult, ends the call, and then either continues or cancels the CEF auth request.
        /// </summary>
        private void OnBasicAuthenticationCallback(IAsyncResult ar) /* Called after user inserted the credentials and pressed OK */
        {
            Log<Ambits.Chrome>.Verbose("OnBasicAuthenticationCallback is called after user closed the proxy credentials popup");
            AsyncResult asyncResult = (AsyncResult)ar;
            EventHandler<IBasicAuthenticationRequestedEventArgs> d =
                            (EventHandler<IBasicAuthenticationRequestedEventArgs>)asyncResult.AsyncDelegate;
            AuthenticationObject authObj = (AuthenticationObject)asyncResult.AsyncState;
            // EndInvoke completes the asynchronous call and rethrows any exception the subscriber
            // raised, which then escapes this callback before the CEF callback is answered.
            d.EndInvoke(asyncResult);

            if (authObj != null)
            {
                // Continues only when the user did not cancel and both user name and password are
                // set; for example, a filled user name with an empty password cancels the request.
                if (!authObj.BasicAuthenticationRequestedEventArgs.Cancel && authObj.BasicAuthenticationRequestedEventArgs.User.IsSet() && authObj.BasicAuthenticationRequestedEventArgs.Password.IsSet())
                {
                    Log<Ambits.Chrome>.Verbose("Credentials are provided and we can continue with the original request");
                    authObj.Callback.Continue(authObj.BasicAuthenticationRequestedEventArgs.User, authObj.BasicAuthenticationRequestedEventArgs.Password.AsString());
                }
                else
                {
                    Log<Ambits.Chrome>.Verbose("User cancelled or did not provide need credentials => Request will be cancelled");
                    authObj.Callback.Cancel();
                    authObj.Callback.Dispose();
                }
            }
        }

        /// <summary>
        /// Supplies the current window external to the resource request handler, which injects it
        /// into pages; it is null until SetExternal has been called.
        /// </summary>
        private WindowExternalAbstract BeforeInjectExternal()
        {
            return _currentSessionInfo.WindowExternal;
        }

        /// <summary>
        /// Frame requests ask the host through NavigationStarting and may be cancelled or
        /// redirected; any other resource goes through ResourceDownloadStarting. The result carries
        /// the cancel flag, the abort message and how the load was blocked.
        /// </summary>
        private BeforeResourceLoadResult BeforeResourceLoaded(IRequest request, bool isMain)
        {
            ResourceBlockedType resourceNotBlocked = ResourceBlockedType.NotBlocked;

            if (request.ResourceType == ResourceType.MainFrame || request.ResourceType == ResourceType.SubFrame)
            {
                var navData = GetNavDataFromRequest(request);
                var navStartArgs = new NavigationStartingEventArgs(navData, isMain);
                // Runs synchronously because the cancel decision must be known before the request
                // proceeds; while the control is being disposed the handlers are skipped and
                // navStartArgs keeps its initial values.
                InvokeSynchronousOnUiThreadIfRequired(() => NavigationStarting?.Invoke(this, navStartArgs));

                // A cancel combined with a changed URL is treated as a redirect: the request URL
                // is rewritten in place, and the returned result still carries Cancel as the host
                // set it.
                if (navStartArgs.Cancel && navStartArgs.NavigationData.Url != request.Url)
                {
                    request.Url = navStartArgs.NavigationData.Url;
                    Log<Ambits.Chrome>.Verbose("SapBrowserCanvas2 wants to cancel the request because the URL is changed. In Chromium we just change the request URL without cancelling the request");
                }

                // Only a cancel that also sets an abort message is reported as MainFrameBlocked; a
                // cancel without a message keeps the NotBlocked value.
                if (navStartArgs.Cancel && navStartArgs.AbortMessage.IsSet())
                {
                    resourceNotBlocked = ResourceBlockedType.MainFrameBlocked;
                }

                return new BeforeResourceLoadResult(navStartArgs.Cancel, navStartArgs.AbortMessage, resourceNotBlocked);
            }

            // Raised on the calling CEF thread without UI marshalling, so subscribers must not
            // touch WinForms controls directly.
            ResourceDownloadEventArgs resourceDownloadEventArgs = new ResourceDownloadEventArgs(request.Url, "");
            ResourceDownloadStarting?.Invoke(this, resourceDownloadEventArgs);

            if (resourceDownloadEventArgs.Cancel)
            {
                resourceNotBlocked = ResourceBlockedType.ResourceBlocked;
            }

            return new BeforeResourceLoadResult(resourceDownloadEventArgs.Cancel, "", resourceNotBlocked);
        }

        /// <summary>
        /// Shared by the context menu and the request handler; both forward a URL and its target
        /// disposition to the host on the UI thread.
        /// </summary>
        private void OnOpenLink(string url, BrowserNavigationMode navMode)
        {
            var args = new OpenUrlWithTargetDispositionEventArgs(url, navMode);
            _browserCef.InvokeOnUiThreadIfRequired(() => OpenUrlWithTargetDisposition?.Invoke(this, args));
        }

        /// <summary>
        /// Returns whether to cancel the request. In CancelNavigation mode the host is not asked and
        /// true is returned at once. Otherwise the host decides synchronously through CertificateIssue,
        /// and its Cancel is returned.
        /// </summary>
        private bool CertificateError(string requestUrl, CefErrorCode errorCode, ISslInfo sslInfo)
        {
            var certificateErrorMode = NwbcConfiguration.Instance.GetChromiumSettingsValue<CertificateErrorMode>(CfgEnums.CertificateErrorMode);

            Log<Ambits.Chrome>.Verbose($"A certificate error occurs when navigating to url {requestUrl} with cert error code {sslInfo.CertStatus}");
            if (certificateErrorMode == CertificateErrorMode.CancelNavigation)
            {
                return true;
            }

            // Every mode other than UseHandler asks the host to block the navigation, while still
            // letting it see the error through CertificateIssue.
            var mustBlockNavigation = certificateErrorMode != CertificateErrorMode.UseHandler;
            var args = new CertificateIssueEventArgs(requestUrl, (uint)sslInfo.CertStatus, mustBlockNavigation);

            InvokeSynchronousOnUiThreadIfRequired(() => CertificateIssue?.Invoke(this, args));

            return args.Cancel;
        }

        private void OnRendererTerminated()
        {
            _browserCef.InvokeOnUiThreadIfRequired(() => InstanceCrashed?.Invoke(this, new System.EventArgs()));
        }

        /// <summary>
        /// The popup decision is delegated to the host synchronously; it may cancel or supply a new
        /// browser control, which is registered as a child of this opener.
        /// </summary>
        private BeforePopupResult BeforePopup(string targetUrl, string targetFrameName, IWindowInfo windowInfo, bool enforceWindow)
        {
            // Raised before NewWindowRequested so a control constructed by a subscriber picks the
            // flag up in InitBrowserControl; it is cleared again below in case no control was
            // built.
            _setAsPopup = true;
            if (!targetUrl.IsSet())
            {
                targetUrl = "about:blank";
            }

            var windowInfoParams = windowInfo != null ? $"; width = {windowInfo.Width}; height = {windowInfo.Height}" : "; windowInfo = null";
            Log.Verbose("BeforePopup: targetUrl = " + targetUrl + "; targetFrameName = " + targetFrameName + windowInfoParams + "; enforceWindow = " + enforceWindow);

            // Missing window info yields a height and width of 0, which the host receives as-is.
            var args = new NewWindowRequestedEventArgs(targetUrl, enforceWindow, null, false, windowInfo?.Height ?? 0, windowInfo?.Width ?? 0, false, false);
            InvokeSynchronousOnUiThreadIfRequired(() => NewWindowRequested?.Invoke(this, args));

            if (!args.Cancel)
            {
                // Only ChromiumBrowserCtrl children are registered; this link makes Dispose defer
                // this opener while the child lives.
                if (args.NewWebBrowserCtrl is ChromiumBrowserCtrl newWebBrowserCtrl)
                {
                    PopupHandler.Instance.AddPopup(InstanceNumber, this, newWebBrowserCtrl.InstanceNumber);
                }
            }
            
            _setAsPopup = false;

            return new BeforePopupResult(args.NewWebBrowserCtrl, args.Cancel);
        }

        /// <summary>
        /// A closing dev-tools window only clears the dev-tools flag; any other close, including
        /// one reported for an already disposed browser, disposes this control if that has not
        /// happened yet.
        /// </summary>
        private void BeforeClose(IBrowser browser)
        {
            if (!browser.IsDisposed && browser.MainFrame.Url.Contains(Settings.DevTools))
            {
                Log<Ambits.Chrome>.Verbose("Developer tools were closed by the user");
                _showDevTools = false;
            }
            else
            {
                if (!_disposed)
                {
                    Dispose();
                }
            }
        }

        /// <summary>
        /// Cases in order: already disposing or disposed gives true; a pending TryLeavePage
        /// completes its callback with true and gives true; the dev-tools window gives false; no
        /// Closing subscribers gives false; otherwise the host decides synchronously and its Cancel
        /// is returned.
        /// </summary>
        private bool CanClose(IBrowser browser)
        {
            if (_disposing || _disposed)
            {
                return true;
            }
            // Reached after CloseBrowser(false) in TryLeavePage once the page allowed leaving;
            // setting _disposing makes later close callbacks return true at the first check.
            if (_leaving && !_disposed)
            {
                _leaving = false;
                _disposing = true;
                InvokeCloseCallback(true);
                return true;
            }
            if (browser.MainFrame.Url.Contains(Settings.DevTools))
            {
                return false;
            }

            if (Closing == null)
            {
                return false;
            }

            var args = new CancellableEventArgs();
            InvokeSynchronousOnUiThreadIfRequired(() => Closing(this, args));

            return args.Cancel;
        }

        /// <summary>
        /// Posts the stored completion callback to the UI thread; it may still be null if no leave
        /// was requested.
        /// </summary>
        private void InvokeCloseCallback(bool completed)
        {
            _browserCef.InvokeOnUiThreadIfRequired(() => _finallyClosedCallback?.Invoke(completed));
        }

        /// <summary>
        /// Runs once the inner browser reports that it is initialized. Forced accessibility is
        /// applied here because the browser host exists only from now on, queued navigation is
        /// replayed on the UI thread, and the widget-window search for the message hook starts.
        /// </summary>
        private void BrowserCefOnIsBrowserInitializedChanged(object sender, IsBrowserInitializedChangedEventArgs isBrowserInitializedChangedEventArgs)
        {
            if (isBrowserInitializedChangedEventArgs.IsBrowserInitialized)
            {
                if (Settings.ForceRendererAccessibility == FeatureState.Enabled)
                {
                    _browserCef.GetBrowserHost().SetAccessibilityState(CefState.Enabled);
                    _accessibilityState = CefState.Enabled;
                }

                // Replays the latest call queued by Navigate or other members while the browser
                // was not ready.
                _browserCef.InvokeOnUiThreadIfRequired(ProcessNavigationStack);

                CreateMessageHook();
            }
        }

        private void TitleChanged(IWebBrowser webBrowser, TitleChangedEventArgs titleChangedEventArgs)
        {
            _browserCef.InvokeOnUiThreadIfRequired(() => DocumentTitle = titleChangedEventArgs.Title);
        }

        /// <summary>
        /// Only the first favicon URL is forwarded, and an empty list raises nothing.
        /// </summary>
        private void FaviconUrlChange(IWebBrowser webBrowser, IList<string> list)
        {
            if (FaviconUrlChanged != null && list.Count > 0)
            {
                _browserCef.InvokeOnUiThreadIfRequired(() => FaviconUrlChanged?.Invoke(this, new WebResourceEventArgs(list[0], true)));
            }
        }

        /// <summary>
        /// The address changes for main-frame navigations, so LocationUrl here tracks redirects and
        /// in-page moves that OnFrameLoadEnd ignores once the URL is set.
        /// </summary>
        private void OnAddressChanged(object sender, AddressChangedEventArgs e)
        {
            LocationUrl = e.Address;
            _currentMainFrameLocation = e.Address;
        }

        /// <summary>
        /// Converts the CEF item to the host's form, lets the host see it only when the admin has
        /// not enabled execution for it, and writes the possibly changed values back into the CEF
        /// item.
        /// </summary>
        private void DownloadUpdated(IBrowser browser, DownloadItem downloadItem)
        {
            var convItem = DownloadManager.ConvertFromCefItem(downloadItem);

            if (!DownloadManager.IsExecutionEnabled(convItem))
            {
                DownloadItemUpdated?.Invoke(this, new DownloadItemEventArgs(convItem));
            }

            // Copying back is what passes host decisions, such as a changed path or a cancel, to
            // CEF, so it runs whether or not the event was raised.
            DownloadManager.CopyToCefItem(convItem, downloadItem);

            // A popup with no main-frame URL exists only for this download, so it is force-closed
            // once the download completes.
            if (!browser.MainFrame.Url.IsSet() && downloadItem.IsComplete && browser.IsPopup)
            {
                browser.CloseBrowser(true);
            }
        }

        /// <summary>
        /// Same conversion and write-back as DownloadUpdated; when execution is enabled the host
        /// event is skipped, and according to the log text the download bar is then not shown.
        /// </summary>
        private void BeforeDownload(DownloadItem downloadItem)
        {
            var convItem = DownloadManager.ConvertFromCefItem(downloadItem);

            if (!DownloadManager.IsExecutionEnabled(convItem))
            {
                BeforeDownloadStarted?.Invoke(this, new DownloadItemEventArgs(convItem));
            }
            else
            {
                Log<Ambits.Chrome>.Verbose("Download bar is not shown, because admin allows to execute files with this extension");
            }

            DownloadManager.CopyToCefItem(convItem, downloadItem);
        }

        private void InternalShowDevTools()
        {
            DisplayDeveloperTools = true;
        }

        /// <summary>
        /// The zoom handler picks the next step in the given direction and reports false when there
        /// is none, in which case the zoom stays unchanged.
        /// </summary>
        private void OnUserZoomLevelChange(ZoomDirection direction)
        {
            if (_zoomHandler.GetZoomLevel(direction, out int zoomLevel))
            {
                OpticalZoom = zoomLevel;
            }
        }

        private void OnUserRefresh()
        {
            _browserCef.InvokeOnUiThreadIfRequired(() => UserRefresh?.Invoke(this, new RefreshEventArgs()));
        }

        private void OnUserNewWindow()
        {
            _browserCef.InvokeOnUiThreadIfRequired(() => UserNewWindow?.Invoke(this, new System.EventArgs()));
        }

        /// <summary>
        /// Raised synchronously on the calling thread so the Handled flag set by a subscriber can
        /// be returned to the keyboard handler.
        /// </summary>
        private bool OnKeyGesture(System.Windows.Input.KeyGesture keyGesture)
        {
            var args = new InputGestureEventArgs
            {
                InputGesture = keyGesture
            };
            RemoteInputGesture?.Invoke(this, args);
            return args.Handled;
        }

        private void OnUserSysKeyUp()
        {
            _browserCef.InvokeOnUiThreadIfRequired(() => MenuShortcut?.Invoke(this, System.EventArgs.Empty));
        }

        /// <summary>
        /// Starts the interaction timer; OnInteractionTimer raises UserInteraction one second
        /// later.
        /// </summary>
        private void OnKeyEvent()
        {
            _timerUserInteraction.Start();
        }

        /// <summary>
        /// Reports the total match count and the active match with its rectangle, converted from
        /// CefSharp's Rect to a WPF Rect, as two separate UI-thread events.
        /// </summary>
        private void OnFindResultFinished(IWebBrowser webBrowser, int matchCount, int currentPos, CefSharp.Structs.Rect rect)
        {
            _browserCef.InvokeOnUiThreadIfRequired(() => MatchCountChanged?.Invoke(this, new SearchMatchCountEventArgs(matchCount)));
            _browserCef.InvokeOnUiThreadIfRequired(() => SelectionChanged?.Invoke(this, new SearchSelectionChangedEventArgs(currentPos, new System.Windows.Rect(rect.X, rect.Y, rect.Width, rect.Height))));
        }

        private void OnTabOut(bool next)
        {
            _browserCef.InvokeOnUiThreadIfRequired(() => UserTabOut?.Invoke(this, new TabOutEventArgs(next)));
        }

        private void OnJsBeforeUnload()
        {
            _browserCef.InvokeOnUiThreadIfRequired(() => JsBeforeUnload?.Invoke(this, System.EventArgs.Empty));
        }

        #endregion // cef eventhandler implemantation

        #region SapBrowser overrides

        /// <summary>
        /// Maps CEF loading state onto the base Busy and ReadyState. Before the browser is
        /// initialized the state is Uninitialized whatever isLoading says; afterwards it is Loading
        /// or Complete. Each value is written only when it differs, Busy synchronously and
        /// ReadyState asynchronously on the UI thread.
        /// </summary>
        [SuppressMessage("ReSharper", "AccessToModifiedClosure")]
        private void UpdateBusyAndReadystate(bool isLoading)
        {
            if (base.Busy != isLoading)
            {
                InvokeSynchronousOnUiThreadIfRequired(() => base.Busy = isLoading);
            }

            WebBrowserReadyState state = WebBrowserReadyState.Uninitialized;

            if (_browserCef.IsBrowserInitialized)
            {
                state = isLoading ? WebBrowserReadyState.Loading : WebBrowserReadyState.Complete;
                // A new load clears a pending leave, so if the page stayed after TryLeavePage, a
                // later close is not taken as the end of that leave.
                if (isLoading)
                {
                    _leaving = false;
                }
            }

            if (base.ReadyState != state)
            {
                _browserCef.InvokeOnUiThreadIfRequired(() => base.ReadyState = state);
            }
        }

        private void OnLoadingStateChanged(object sender, LoadingStateChangedEventArgs e)
        {
            UpdateBusyAndReadystate(e.IsLoading);
        }

        private void OnBrowserHandleCreated(object sender, System.EventArgs e)
        {
            _browserHandle = _browserCef.Handle;
        }

        /// <summary>
        /// The percentage is converted to CEF's zoom level, whose steps are powers of 1.2: 144
        /// gives log(1.44)/log(1.2) = 2, and 100 gives 0. base.OpticalZoom is read so the requested
        /// value is used, not the override's live query.
        /// </summary>
        protected override void OnPropertyChanged(object sender, PropertyChangedEventArgs args)
        {
            switch (args.PropertyName)
            {
                case "OpticalZoom":
                    try
                    {
                        var zoomLevel = Math.Log((double)base.OpticalZoom / 100) / Math.Log(1.2);
                        _browserCef.SetZoomLevel(zoomLevel);
                        // Keeps the keyboard and wheel zoom steps in line with the value read back
                        // through the OpticalZoom getter.
                        _zoomHandler.UpdateCurrentStep(OpticalZoom);
                    }
                    catch (Exception e)
                    {
                        Log<Ambits.Chrome>.Warn("Cef exception in ChromiumWebBrowserCtrl.OpticalZoom: " + e.Message);
                    }

                    break;
            }

            base.OnPropertyChanged(sender, args);
        }

        /// <summary>
        /// Forwards the window external's event with this control as sender.
        /// </summary>
        private void OnScriptObjectAvailable(object sender, IScriptObjectAvailableEventArgs e)
        {
            ScriptObjectAvailable?.Invoke(this, e);
        }

        #region properties

        /// <summary>
        /// The overriding event fields below are raised from the CefSharp callbacks above;
        /// FileDownload and ResourceDownloaded are not raised anywhere in this class.
        /// </summary>
        [SuppressMessage("ReSharper", "DelegateSubtraction")]
        public override event EventHandler<INavigationStartingEventArgs> NavigationStarting;
        [SuppressMessage("ReSharper", "DelegateSubtraction")]
        public override event EventHandler<IWebResourceEventArgs> NavigationCompleted;
        [SuppressMessage("ReSharper", "DelegateSubtraction")]
        public override event EventHandler<IDomContentLoadedEventArgs> DomContentLoaded;
        [SuppressMessage("ReSharper", "DelegateSubtraction")]
        public override event EventHandler<ICancellableEventArgs> Closing;
        [SuppressMessage("ReSharper", "DelegateSubtraction")]
        public override event EventHandler<System.EventArgs> InstanceCrashed;
        [SuppressMessage("ReSharper", "DelegateSubtraction")]
        public override event EventHandler<INavigationFailedEventArgs> NavigationFailed;
        [SuppressMessage("ReSharper", "DelegateSubtraction")]
        public override event EventHandler<INewWindowRequestedEventArgs> NewWindowRequested;
        [SuppressMessage("ReSharper", "DelegateSubtraction")]
        public override event EventHandler<IRefreshEventArgs> UserRefresh;
        [SuppressMessage("ReSharper", "DelegateSubtraction")]
        public override event EventHandler<System.EventArgs> UserNewWindow;
        [SuppressMessage("ReSharper", "DelegateSubtraction")]
        public override event EventHandler<IFileDownloadEventArgs> FileDownload;
        [SuppressMessage("ReSharper", "DelegateSubtraction")]
        public override event EventHandler<IWebResourceEventArgs> FaviconUrlChanged;
        [SuppressMessage("ReSharper", "DelegateSubtraction")]
        public override event EventHandler<IWebResourceEventArgs> ScriptObjectAvailable;
        [SuppressMessage("ReSharper", "DelegateSubtraction")]
        public override event EventHandler<IBasicAuthenticationRequestedEventArgs> BasicAuthenticationRequested;
        [SuppressMessage("ReSharper", "DelegateSubtraction")]
        public override event EventHandler<IResourceDownloadEventArgs> ResourceDownloadStarting;
        [SuppressMessage("ReSharper", "DelegateSubtraction")]
        public override event EventHandler<IResourceDownloadEventArgs> ResourceDownloaded;
        [SuppressMessage("ReSharper", "DelegateSubtraction")]
        public override event EventHandler<ITabOutEventArgs> UserTabOut;
        [SuppressMessage("ReSharper", "DelegateSubtraction")]
        public override event EventHandler<IOpenUrlWithTargetDispositionEventArgs> OpenUrlWithTargetDisposition;
        [SuppressMessage("ReSharper", "DelegateSubtraction")]
        public override event EventHandler<ICertificateIssueEventArgs> CertificateIssue;
        [SuppressMessage("ReSharper", "DelegateSubtraction")]
        public override event EventHandler<System.EventArgs> JsBeforeUnload;

        /// <summary>
        /// The getter inverts the conversion in OnPropertyChanged: CEF level 1 gives 1.2 × 100 =
        /// 120, and level -1 gives 83.33, rounded to 83. If CEF does not answer within 250 ms, the
        /// last value stored in the base class is returned.
        /// </summary>
        public override int OpticalZoom
        {
            get
            {
                Task<double> asyncResult = _browserCef.GetZoomLevelAsync(); // we wait for 250ms and then return the last opticalzoom value
                TimeSpan maxWaitTime = TimeSpan.FromMilliseconds(250);
                if ((!asyncResult.Wait(maxWaitTime)))
                {
                    return base.OpticalZoom;
                }
                double currentZoom = asyncResult.Result;
                double zoomPercentage = Math.Pow(1.2, currentZoom) * 100;
                return Convert.ToInt32(zoomPercentage);
            }
            set { base.OpticalZoom = value; }
        }

        public override IWebDebugTools DebugTools => null;

        #endregion // properties

        #region functions

        /// <summary>
        /// Only the first 50 characters, followed by five dots and with double quotes turned into
        /// single quotes, reach the log; the full script is executed without waiting for a result.
        /// </summary>
        public override void ExecuteScript(string script)
        {
            var tmpScript = script.Substring(0, Math.Min(script.Length, 50)) + ".....";
            tmpScript = tmpScript.Replace("\"", "'");

            Log<Ambits.Chrome>.Verbose("ExecuteScriptAsync: " + tmpScript);

            _browserCef.ExecuteScriptAsync(script);
        }

        /// <summary>
        /// With the name "invoke", parameters[0] is the complete script; any other name is wrapped
        /// by GetInvokeScript as a method on window. The caller blocks up to 250 ms and gets a
        /// failed response with a null result on timeout.
        /// </summary>
        public override IJavascriptResponse EvaluateScript(string name, object[] parameters)
        {
            string script;

            if (name.IsEqualOnlyIfSet("invoke"))
            {
                script = (string)parameters[0];
            }
            else
            {
                script = GetInvokeScript("", name, parameters);
            }

            var asyncResult = _browserCef.EvaluateScriptAsync(script);

            TimeSpan maxWaitTime = TimeSpan.FromMilliseconds(250);
            if ((!asyncResult.Wait(maxWaitTime)))
            {
                return new JavascriptResponse(false, null);
            }

            return new JavascriptResponse(asyncResult.Result.Success, asyncResult.Result.Result);
        }

        /// <summary>
        /// The name is not used: parameters[0] must hold the complete script, as in the "invoke"
        /// case of EvaluateScript. Task.Run unwraps the inner task, so callers await the
        /// JavascriptResponse directly.
        /// </summary>
        public override Task<IJavascriptResponse> EvaluateScriptAsync(string name, object[] parameters)
        {
            var script = (string)parameters[0];
            return Task.Run(() => EvaluateScriptInternal(script));
        }

        /// <summary>
        /// Any exception from CEF becomes a failed response whose result is the exception message,
        /// so callers never see a faulted task from here.
        /// </summary>
        private async Task<IJavascriptResponse> EvaluateScriptInternal(string script)
        {
            try
            {
                var result = await _browserCef.EvaluateScriptAsync(script);

                return new JavascriptResponse(result.Success, result.Result);
            }
            catch (Exception e)
            {
                return new JavascriptResponse(false, e.Message);
            }
        }

        /// <summary>
        /// Only a non-null string object name with a set method name is accepted; the generated
        /// script then runs through EvaluateScript with its 250 ms limit.
        /// </summary>
        public override IJavascriptResponse InvokeJsObjectMethod(object jsObject, string methodName, object[] methodParams)
        {
            if (jsObject == null || !(jsObject is string) || !methodName.IsSet())
            {
                return new JavascriptResponse(false, null);
            }

            var script = GetInvokeScript(jsObject, methodName, methodParams);

            return EvaluateScript("invoke", new object[] { script });
        }

        public override Task<string> GetDocumentTextAsync()
        {
            return _browserCef.GetMainFrame().GetTextAsync();
        }

        #endregion // functions

        #region navigation

        /// <summary>
        /// Before initialization the URL is queued, and only the last queued call survives until
        /// ProcessNavigationStack replays it.
        /// </summary>
        public override void Navigate(string url)
        {
            using (new Footprint<Ambits.Chrome>(null, "url=", url, " isInitialized=", _browserCef.IsBrowserInitialized))
            {
                if (_browserCef.IsBrowserInitialized)
                {
                    Log<Ambits.Chrome>.Verbose("Call Load with url");
                    _browserCef.Load(url);
                }
                else
                {
                    Log<Ambits.Chrome>.Verbose("Navigate is queued.");
                    _navigationStack.Push(new ExecutionItem("Navigate", new object[] { url }));
                }
            }
        }

        /// <summary>
        /// Without post data this is a plain GET through Navigate(string). With post data a POST
        /// request carrying the given headers plus a marker header is built and loaded into the
        /// main frame. Before initialization the whole navData is queued.
        /// </summary>
        public override void Navigate(INavigateData navData)
        {
            using (new Footprint<Ambits.Chrome>(null, "=> navData", " url=", navData.Url, " targetFrame=", navData.TargetFrameName, " isInitialized=", _browserCef.IsBrowserInitialized))
            {
                if (_browserCef.IsBrowserInitialized)
                {
                    // On the first navigation of an empty browser with post data, the URL is first
                    // loaded with the interception parameter set to true; according to the log
                    // text this creates the renderer process before the POST is sent, and the POST
                    // below follows in the same call.
                    if (_browserCef.Address == "" && _isInitialLoad && navData.PostData != null)
                    {
                        var tmpUrl = navData.Url;
                        URLTools.AppendToUrl(RequestHandler.InterceptionPostParamKey, "true", ref tmpUrl);
                        Log<Ambits.Chrome>.Verbose("!!!!!!ATTENTION!!!!!! Post data of navigation is not null...need to navigate to the URL with additional interception param to create renderer process and then send the post request");
                        Navigate(tmpUrl);
                        _isInitialLoad = false;
                    }

                    if (navData.PostData == null)
                    {
                        Navigate(navData.Url);
                        return;
                    }

                    var frame = _browserCef.GetMainFrame();
                    var headers = new NameValueCollection();
                    GetRequestHeaders(navData, ref headers);
                    // The marker header tags requests built here as intentional POSTs, so the
                    // request handlers can tell them apart from page-initiated ones.
                    headers.Add(ResourceRequestHandler.PostRequestHeader, "1");

                    var request = frame.CreateRequest();
                    request.Url = navData.Url;
                    request.Headers = headers;

                    if (navData.PostData != null)
                    {
                        request.Method = "POST";
                        if (navData.PostData.Length != 0)
                        {
                            // The body is decoded as UTF-8 and re-added as a string; an empty byte
                            // array still gives a POST, just without a body element.
                            request.PostData.AddData(Encoding.UTF8.GetString(navData.PostData), Encoding.UTF8);
                        }
                    }

                    Log<Ambits.Chrome>.Verbose("Call LoadRequest with post data => request marked with " + ResourceRequestHandler.PostRequestHeader);
                    // BeginInvoke queues the load on the control's UI thread and returns without
                    // waiting for it.
                    _browserCef.BeginInvoke((Action)(() => frame.LoadRequest(request)));
                }
                else
                {
                    Log<Ambits.Chrome>.Verbose("Navigate is queued.");
                    _navigationStack.Push(new ExecutionItem("Navigate", new object[] { navData }));
                }
            }
        }

        /// <summary>
        /// Refresh, Back and Stop do nothing until the browser is initialized and are not queued.
        /// </summary>
        public override void Refresh(bool completely)
        {
            if (_browserCef.IsBrowserInitialized)
            {
                _browserCef.Reload();
            }
        }

        public override void Back()
        {
            if (_browserCef.IsBrowserInitialized)
            {
                _browserCef.Back();
            }
        }

        public override void Stop()
        {
            if (_browserCef.IsBrowserInitialized)
            {
                _browserCef.Stop();
            }
        }

        #endregion // navigation

        /// <summary>
        /// _leaving marks a pending TryLeavePage, _disposing and _disposed drive the close and
        /// dispose checks, and the callback is what CanClose completes once the page may be left.
        /// </summary>
        private bool _leaving;
        private bool _disposing;
        private bool _disposed;
        private Action<bool> _finallyClosedCallback;

        /// <summary>
        /// Asks CEF for a non-forced close so the page can run its unload handling; CanClose then
        /// completes the callback with true. If the call throws, the callback gets true at once. If
        /// no browser exists, nothing completes the callback here.
        /// </summary>
        public override void TryLeavePage(Action<bool> completedCallback)
        {
            try
            {
                _leaving = true;
                _finallyClosedCallback = completedCallback;
                var browser = _browserCef.GetBrowser();
                if (browser != null)
                {
                    browser.CloseBrowser(false);
                }
            }
            catch (Exception)
            {
                _browserCef.InvokeOnUiThreadIfRequired(() => _finallyClosedCallback?.Invoke(true));
            }
        }

        public override object ActiveX => null;

        public override string BrowserEngine => "Chromium";

        public override string BrowserVersion => "CEF: " + Cef.CefVersion + "; Chromium: " + Cef.ChromiumVersion;

        public override bool CanGoBack => _browserCef.CanGoBack;

        public override object Control => _browserCef;

        private bool _showDevTools = false;
        /// <summary>
        /// The setter acts only on changes of state, so repeated true or false calls do nothing;
        /// BeforeClose clears the flag when the user closes the dev-tools window directly.
        /// </summary>
        public override bool DisplayDeveloperTools
        {
            get
            {
                return _showDevTools;
            }
            set
            {
                if (value && !_showDevTools)
                {
                    Log<Ambits.Chrome>.Verbose("Show developer tools via shortcut command");
                    _browserCef.ShowDevTools();
                    _showDevTools = true;
                }
                if (!value && _showDevTools)
                {
                    Log<Ambits.Chrome>.Verbose("Close developer tools via shortcut command");
                    _browserCef.CloseDevTools();
                    _showDevTools = false;
                }
            }
        }

        /// <summary>
        /// A new proxy object is created on every read.
        /// </summary>
        public override object JavascriptObject => new ScriptProxyObject();

        /// <summary>
        /// Write-only and stored in the process-wide Settings, not in this instance;
        /// InitBrowserControl reads the font size from Settings when a browser is built.
        /// </summary>
        public override FontSize FontSize
        {
            set
            {
                Settings.BrowserFontSize = value;
            }
        }

        public override double DpiScaleFactor { get; set; }

        #region DOM right click IE dev tools

        public event EventHandler<System.EventArgs> UserInteraction;

        /// <summary>
        /// Stopping the timer inside the tick means one UserInteraction per started timer.
        /// </summary>
        private void OnInteractionTimer(object sender, System.EventArgs e)
        {
            UserInteraction?.Invoke(this, System.EventArgs.Empty);
            _timerUserInteraction.Stop();
        }

        #endregion // DOM right click IE dev tools

        #region remote keyboard input

        public void DisposeRemoteInstance()
        {
        }

        public event EventHandler<InputGestureEventArgs> RemoteInputGesture;
        public event EventHandler<System.EventArgs> MenuShortcut;
        public event EventHandler<System.EventArgs> UiBlocked;
        public event EventHandler<System.EventArgs> UiUnblocked;

        #endregion // remote keyboard input

        #region search 

        public override bool DisplaySearchBar => true;
        /// <summary>
        /// A new list of six supported features is built on every read.
        /// </summary>
        public override List<SearchFeatures> SearchFeatures => new List<SearchFeatures> { SearchFeature.Find, SearchFeature.FindNext, SearchFeature.CancelSearch, SearchFeature.ResultCount, SearchFeature.CaseSensitivity, SearchFeature.CurrentMatchOfTotal };

        /// <summary>
        /// Identifier 0 is passed for every search, and of the match options only CaseSensitive is
        /// read; results come back through OnFindResultFinished.
        /// </summary>
        public override void Find(string searchText, List<MatchOptions> matchOptions, bool forward, bool findNext)
        {
            try
            {
                _browserCef.Find(0, searchText, forward, matchOptions.Contains(MatchOptions.CaseSensitive), findNext);
            }
            catch (Exception e)
            {
                Log<Ambits.Chrome>.Warn($"Cef Exception in ChromiumWebBrowserCtrl.Find: {e.Message}");
            }
        }

        public override void StopFinding()
        {
            try
            {
                // Passing true also clears the current selection in the page.
                _browserCef.StopFinding(true);
            }
            catch (Exception e)
            {
                Log<Ambits.Chrome>.Warn($"Cef Exception in ChromiumWebBrowserCtrl.StopFinding: {e.Message}");
            }
        }

        public override event EventHandler<ISearchMatchCountEventArgs> MatchCountChanged;
        public override event EventHandler<ISearchSelectionChangedEventArgs> SelectionChanged;

        #endregion // search

        #region file download
        public event EventHandler<IDownloadItemEventArgs> BeforeDownloadStarted;
        public event EventHandler<IDownloadItemEventArgs> DownloadItemUpdated;

        #endregion

        /// <summary>
        /// Returns false without running the action while either the inner browser or this control
        /// is disposing or disposed. Off the UI thread, InvokeSafety runs the action synchronously
        /// and reports false when, according to the log text, it would deadlock; on the UI thread
        /// the action runs directly and true is returned.
        /// </summary>
        private bool InvokeSynchronousOnUiThreadIfRequired(Action action)
        {
            if (_browserCef.IsDisposed || _browserCef.Disposing || _disposed || _disposing)
            {
                return false;
            }
            if (_browserCef.InvokeRequired)
            {
                try
                {
                    var invokeSafety = _browserCef.InvokeSafety(action);
                    if (!invokeSafety)
                    {
                        Log<Ambits.Chrome>.Verbose("Invoke of the following method fails because of a potential deadlock situation: " + action.Method.Name);
                    }
                    return invokeSafety;
                }
                catch (Exception ex)
                {
                    Log<Ambits.Chrome>.LogException(ex, "InvokeSynchronousOnUiThreadIfRequired");
                }
            }
            else
            {
                action();
            }

            return true;
        }

        /// <summary>
        /// Only the top of the stack, the most recently queued call, is run, and everything under
        /// it is dropped.
        /// </summary>
        private void ProcessNavigationStack()
        {
            if (_navigationStack.Count > 0)
            {
                var item = _navigationStack.Pop();
                if (_navigationStack.Count > 0)
                {
                    _navigationStack.Clear();
                }
                // The item's method name and arguments are invoked by reflection on this instance,
                // so the argument type picks the overload: a string goes to Navigate(string),
                // navigation data to Navigate(INavigateData).
                if (item != null)
                {
                    // ReSharper disable once UnusedVariable
                    var temp = GetType().InvokeMember(item.MethodName, System.Reflection.BindingFlags.InvokeMethod, null, this, item.Args);
                }
            }
        }

        /// <summary>
        /// Copies URL and headers. For a POST, PostData is never null: it is empty when the request
        /// has no body, the single element's bytes for one element, and for several elements the
        /// Bytes-type elements concatenated in order; for example, elements of 3 bytes, a file and
        /// 2 bytes give 5 bytes.
        /// </summary>
        private NavigateData GetNavDataFromRequest(IRequest request)
        {
            NavigateData navData = new NavigateData { Url = request.Url };
            foreach (var key in request.Headers.Keys)
            {
                navData.Headers.Add((string)key, request.Headers[(string)key]);
            }
            // POST Data
            if (request.Method.ToLowerInvariant() == "post")
            {
                // The empty array makes Navigate(INavigateData) still treat the replayed request
                // as a POST, since it checks PostData against null.
                navData.PostData = new byte[0];
                if (request.PostData != null)
                {
                    if (Settings.AdvancedTraceActivated)
                    {
                        if (request.PostData.Elements.Count > 0)
                        {
                            var postDataString = Encoding.UTF8.GetString(request.PostData.Elements[0].Bytes, 0, request.PostData.Elements[0].Bytes.Length);
                            Settings.WriteAdvancedVerboseTrace("BeforeBrowse: PostData = " + postDataString, InstanceNumber);
                        }
                    }

                    if (request.PostData.Elements.Count == 1)
                    {
                        // currently we expect only one post data element!
                        navData.PostData = request.PostData.Elements[0].Bytes;
                    }
                    else if (request.PostData.Elements.Count > 1)
                    {
                        // if someone wants to send more than 1 element, all bytes are collected...not test yet
                        navData.PostData = new byte[0];
                        foreach (var element in request.PostData.Elements)
                        {
                            if (element.Type == PostDataElementType.Bytes)
                            {
                                navData.PostData = navData.PostData.Concat(element.Bytes).ToArray();
                            }
                        }
                    }

                }
            }

            return navData;
        }

        /// <summary>
        /// Releases any previous hook, then polls every 10 ms on a thread-pool task until the
        /// Chromium widget window under the browser handle is found, and attaches an interceptor
        /// there. Any exception ends the search silently.
        /// </summary>
        private void CreateMessageHook()
        {
            if (_messageHook != null)
            {
                _messageHook.ReleaseHandle();
                _messageHook = null;
            }

            Task.Run(async () =>
            {
                try
                {
                    while (true)
                    {
                        IntPtr windowHandle;

                        // The widget window appears some time after initialization, which is why
                        // the search repeats instead of looking once.
                        if (ChromeWidgetHandleFinder.TryFindHandle(_browserHandle, out windowHandle))
                        {

                            _messageHook = new ChromeWidgetMessageInterceptor(_browserCef, windowHandle,
                                (message) =>
                                {
                                    // When the widget window is destroyed, the whole search starts
                                    // again so the hook follows the replacement window.
                                    if (message.Msg == (int)Native.WM.DESTROY)
                                    {
                                        CreateMessageHook();
                                    }
                                    else
                                    {
                                        if (message.Msg == (int)Native.WM.MOUSEACTIVATE)
                                        {
                                            // In WM_MOUSEACTIVATE the WParam carries the handle of
                                            // the top-level window being activated, and a
                                            // non-client left-button-down is posted to it.
                                            var browserWindowHandle = message.WParam;
                                            Native.PostMessage(browserWindowHandle, Native.WM.NCLBUTTONDOWN, IntPtr.Zero,
                                                IntPtr.Zero);
                                        }
                                        else
                                        {
                                            if (message.Msg == (int)Native.WM.MOUSEWHEEL)
                                            {
                                                // wheel with CTRL
                                                var fwKeys = Native.Loword(message.WParam.ToInt64());

                                                if (fwKeys == 8)
                                                {
                                                    // The high word of WParam is the wheel delta: a
                                                    // positive value zooms one step up, anything else
                                                    // one step down, through the same zoom handler as
                                                    // the keyboard.
                                                    var zDelta = Native.Hiword(message.WParam.ToInt64());
                                                    var direction = zDelta > 0 ? ZoomDirection.Up : ZoomDirection.Down;
                                                    if (_zoomHandler.GetZoomLevel(direction, out var zoomLevel))
                                                    {
                                                        OpticalZoom = zoomLevel;
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                // Left and right button presses in the page start
                                                // the same one-second user-interaction timer as key
                                                // events.
                                                if (message.Msg == (int)(Native.WM.LBUTTONDOWN) ||
                                                    message.Msg == (int)(Native.WM.RBUTTONDOWN))
                                                {
                                                    _timerUserInteraction.Start();
                                                }
                                                else
                                                {
                                                    if (message.Msg == (int)Native.WM.GETOBJECT)
                                                    {
                                                        // LParam is narrowed through long to int, so the
                                                        // negative OBJID_CLIENT value compares correctly on
                                                        // 64-bit processes.
                                                        var objId = (int)(long)message.LParam;
                                                        // A client-area accessibility query is treated as a
                                                        // screen reader attaching; accessibility is switched
                                                        // on once unless it is already enabled or the
                                                        // configuration disables it.
                                                        if (objId == OBJID_CLIENT && _accessibilityState != CefState.Enabled && Settings.ForceRendererAccessibility != FeatureState.Disabled)
                                                        {
                                                            if (_browserCef != null &&
                                                                _browserCef.IsBrowserInitialized)
                                                            {
                                                                Log<Ambits.Chrome>.Verbose(
                                                                    "WM_GETOBJECT: OBJID_CLIENT == objId => screen reader attached, set accessibility state to enabled");
                                                                _browserCef.GetBrowserHost().SetAccessibilityState(CefState.Enabled);
                                                                _accessibilityState = CefState.Enabled;
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                });
                            // The loop ends once a hook is attached; a later WM_DESTROY starts a
                            // new search.
                            break;
                        }

                        // wait a bit with the next search
                        await Task.Delay(10);
                    }
                }
                catch
                {
                    // ignored
                }
            });
        }

        private void GetRequestHeaders(INavigateData navData, ref NameValueCollection headers)
        {
            foreach (var key in navData.Headers.Keys)
            {
                headers.Add((string)key, navData.Headers[(string)key]);
            }
        }

        /// <summary>
        /// Non-absolute or malformed URLs and every scheme except https give None; for example,
        /// https addresses give Encrypted128Bit without inspecting the real cipher.
        /// </summary>
        private SecurityEncryptionLevel GetSecurityLevel(string url)
        {
            if (!Uri.IsWellFormedUriString(url, UriKind.Absolute))
            {
                return SecurityEncryptionLevel.None;
            }

            var uri = new Uri(url);
            if (uri.Scheme == Uri.UriSchemeHttps)
            {
                return SecurityEncryptionLevel.Encrypted128Bit; // no idea what is exactly the current encryption level
            }

            return SecurityEncryptionLevel.None;
        }

        /// <summary>
        /// Builds a self-invoking script that calls object.method first on the top window, then in
        /// each frame that exposes it, returning the first result. Object and method names are
        /// spliced into the script text; an empty object or "Window" becomes window. Exceptions
        /// inside the page are only logged to the console.
        /// </summary>
        private string GetInvokeScript(object jsObject, string methodName, object[] methodParams)
        {
            string tmpFrameObject = (string)jsObject;
            if (!tmpFrameObject.IsSet() || tmpFrameObject == "Window")
            {
                tmpFrameObject = "window";
            }

            var paramsList = "";

            // Each parameter is converted to JSON and joined with commas, and the trailing comma
            // is trimmed, so two parameters converting to 1 and "a" give the argument list 1,"a";
            // null parameters give an empty list.
            if (methodParams != null)
            {
                foreach (var param in methodParams)
                {
                    paramsList += JsonConverter.ConvertObjectToJson(param);
                    paramsList += ",";
                }

                paramsList = paramsList.TrimEnd(',');
            }


            string script = "function invokeMethod()";
            script += "{\n";
            script += "try\n";
            script += "{\n";
            script += "   //first check if object and method really exists in the context of the main frame\n";
            // The typeof checks mean a missing object or method does not throw; the script falls
            // through to the frame search and finally returns undefined.
            script += "   if(typeof " + tmpFrameObject + " == 'object' && typeof " + tmpFrameObject + "." + methodName + " == 'function')\n";
            script += "   {\n";
            script += "      window.console.log('call method in top frame: " + tmpFrameObject + "." + methodName + "');\n";
            script += "      var retVal = " + tmpFrameObject + "." + methodName + "(" + paramsList + ");\n";
            script += "       window.console.log('return value = ' + retVal);\n";
            script += "       return retVal;\n";
            script += "   }\n";
            script += "   else\n";
            script += "   {\n";
            script += "     //if not we loop through all frames and check if we can find the object and method in one of the subframes\n";
            script += "     for (i = 0; i < frames.length; i++)\n ";
            script += "     {\n";
            script += "       if(typeof frames[i]." + tmpFrameObject + " == 'object' && typeof frames[i]." + tmpFrameObject + "." + methodName + " == 'function')\n";
            script += "       {\n";
            script += "         window.console.log('call method in sub frame: " + tmpFrameObject + "." + methodName + "');\n";
            script += "         var retVal = frames[i]." + tmpFrameObject + "." + methodName + "(" + paramsList + ");\n";
            script += "          window.console.log('return value = ' + retVal);\n";
            script += "          return retVal;\n";
            script += "       }\n";
            script += "     }\n";
            script += "   }\n";
            script += "  window.console.log('" + tmpFrameObject + "." + methodName + " not found in main frame and sub frames');\n";
            script += "   return;\n";
            script += "}\n";
            script += "catch (e) \n";
            script += "{\n";
            script += "   window.console.log(e.toString()); \n";
            script += "}\n";
            script += "}\n";
            script += "\n";
            script += "invokeMethod();\n";

            return script;
        }

        /// <summary>
        /// Replaces the inner browser for new security settings: the old one is detached from its
        /// parent, stopped, unhooked and force-closed, then a new one is built with settings for
        /// the target URL, given the JavaScript proxy, window external and handlers, put back under
        /// the same parent and navigated.
        /// </summary>
        private void CreateNewBrowserControl(INavigateData navData)
        {
            Control tmpParentControl = null;
            // The parent is remembered only if it currently holds the browser, so the new browser
            // is re-added exactly where the old one was.
            if (_browserCef != null && _browserCef.Parent.Controls.Contains(_browserCef))
            {
                tmpParentControl = _browserCef.Parent;
                tmpParentControl.Controls.Remove(_browserCef);
            }

            _browserCef.CloseDevTools();
            _showDevTools = false;

            _browserCef.Stop();
            UnregisterEventHandler();
            // Handlers are removed before the forced close, so the close callbacks of the old
            // browser no longer reach BeforeClose and dispose this control.
            _browserCef.GetBrowser().CloseBrowser(true);
            InitBrowserControl();

            SecuritySettings.Instance.ChangeBrowserSettings(_browserCef.BrowserSettings, navData.Url);
            RegisterExternalJsObject();
            // Re-passing the current external removes and re-adds it on the shared proxy and
            // re-subscribes its event once.
            SetExternal(_currentSessionInfo.WindowExternal);
            RegisterEventHandler();

            _browserCef.CreateControl();
            if (tmpParentControl != null && _browserCef != null)
            {
                tmpParentControl.Controls.Add(_browserCef);
            }

            // The new browser is normally not initialized yet, so this navigation is queued and
            // replayed by BrowserCefOnIsBrowserInitializedChanged.
            Navigate(navData);
        }

        #endregion // SapBrowser overrides
    }
}
