/*
 * Wraps an embedded Internet Explorer WebBrowser ActiveX control (AxNativeBrowser) and turns its
 * native events into the overridden browser events, while static handlers on the shared
 * HttpInterceptor add cookies, default emulation modes, certificate checks and HTTPS
 * pre-connections to requests of whichever instance last became active. A new control hooks only
 * its first BeforeNavigate2. A control with an Opener may postpone its first real navigation until
 * about:blank has loaded, and only then registers the full handler set. A shared 300 ms timer
 * drives UpdateReadystate, which maintains Busy, the leave-page handshake, scheduled navigations,
 * a fallback top-level DocumentComplete and file-download progress. URLs over 2048 characters are
 * sent as POST requests, and the user agent is rewritten per requested document mode through
 * urlmon.
 */
using dramevel.nw.nwbc.browser.ie.util;
using dramevel.nw.nwbc.browser_com.implementation.cookies;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.cookiestore;
using dramevel.nw.nwbc.util.info;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;
using dramevel.nw.nwbc.util.win32;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Net;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Windows.Interop;
using mshtml;

namespace dramevel.nw.nwbc.browser.ie.controls
{
    public partial class IeBrowserCtrl : SapBrowser, IRemotableWebBrowserCtrl, IEmulationModeHandler, IPopupResizeHandler, IWindowStub
    {
        /// <summary>
        /// Manages the eventjob to trigger the mshtml dispatcher for handling databinding events in WPF context running in IE.
        /// </summary>
        private class DatabindingTimer
        {
            /// <summary>
            /// Single shared instance created on first access to Instance; every IeBrowserCtrl
            /// subscribes to this one timer, so each tick runs UpdateReadystate for all registered
            /// controls in turn.
            /// </summary>
            private static DatabindingTimer _instance;

            // Count registered listeners. As long as the listener count is greater 0, the timer is active.
            private int _listenerCounter;

            /// <summary>
            /// With a 300 ms interval, the timeouts checked in UpdateReadystate (500 ms, 1500 ms, 5
            /// s) are only honoured to within one tick, e.g. a 500 ms limit may fire at around 600
            /// ms.
            /// </summary>
            private readonly Timer _timer = new Timer { Tag = "DatabindingTimer", Interval = 300 };

            /// <summary>
            /// Lazily creates the shared timer wrapper on first use; later calls return the same
            /// object.
            /// </summary>
            internal static DatabindingTimer Instance
            {
                get
                {
                    if (_instance == null)
                        _instance = new DatabindingTimer();
                    return _instance;
                }
            }

            /// <summary>
            /// Counts add and remove calls, not distinct handlers: adding the same handler twice
            /// counts two and needs two removals before the timer stops; the first add starts the
            /// timer and a remove that brings the count to zero stops it.
            /// </summary>
            internal event EventHandler Tick
            {
                add
                {
                    _timer.Tick += value;
                    _listenerCounter++;
                    if (!_timer.Enabled)
                    {
                        _timer.Start();
                    }
                }
                remove
                {
                    _timer.Tick -= value;
                    _listenerCounter--;
                    if (_timer.Enabled && _listenerCounter == 0)
                    {
                        _timer.Stop();
                    }
                }
            }
        }

        #region members

        /// <summary>
        /// The wrapped native control, created in the constructor and disposed in Dispose;
        /// IsTopLevel compares event dispatch objects against its Application to tell top-level
        /// events from frame events.
        /// </summary>
        private readonly AxBrowserUtil.AxNativeBrowser _axBrowserCtrl;
        /// <summary>
        /// Created on first read of DebugTools, and only outside remote context; stays null in
        /// remote context.
        /// </summary>
        private IeWebDebugTools _debugTools;
        /// <summary>
        /// Process-wide COM security manager created once by IInternetSecurityManagerInstance and
        /// shared by all controls for URL-to-zone mapping.
        /// </summary>
        private static IInternetSecurityManager __internetSecurityManager;

        #endregion

        #region Cookie handling

        /// <summary>
        /// Guards the static event subscription so the four interceptor handlers are attached once
        /// per process however many controls are constructed.
        /// </summary>
        private static bool _httpInterceptionStarted = false;
        /// <summary>
        /// All static interceptor handlers act on this one instance; the constructor, Refresh,
        /// OnFirstBeforeNavigate2 and OnBeforeNavigate2 reassign it, so a request is attributed to
        /// the control that was created or navigated most recently.
        /// </summary>
        private static IeBrowserCtrl _activeBrowserControl = null;
        /// <summary>
        /// Registry wrappers for the current-user and local-machine hives, read by
        /// IsDomainConfiguredForCompatibilityModeinIE for the compatibility-mode settings.
        /// </summary>
        private static Registry __hkcu = new Registry(Microsoft.Win32.Registry.CurrentUser, false);
        private static Registry __hklm = new Registry(Microsoft.Win32.Registry.LocalMachine, false);
        /// <summary>
        /// Keys of the form "host:port" for HTTPS hosts that HttpInterceptorRequest has already
        /// pre-connected; nothing in this code removes entries, so each host and port pair is
        /// handled once.
        /// </summary>
        private static HashSet<string> _connectedHosts = new HashSet<string>();

        /// <summary>
        /// Starts the interception of http requests and responses for cookie, emulation mode and certificate handling.
        /// </summary>
        public static void StartHttpInterception()
        {
            // Later calls skip this block, which keeps the static handlers from being attached
            // once per control and so firing several times per request.
            if (!_httpInterceptionStarted)
            {
                _httpInterceptionStarted = true;
                CookieHandler.Instance.StartHttpInterception();

                HttpInterceptor.Instance.HttpInterceptorRequest += HttpInterceptorRequest;
                HttpInterceptor.Instance.HttpInterceptorResponse += HttpInterceptorResponse;
                HttpInterceptor.Instance.HttpInterceptorEmulationModeMissing += HttpInterceptorEmulationModeMissing;
                HttpInterceptor.Instance.HttpInterceptorSecurityIssue += HttpInterceptorSecurityIssue;
            }

            // The native interceptor is started once; a start that failed (native library missing) is tried again with
            // the next control.
            try
            {
                if (!HttpInterceptor.Instance.IsStarted)
                {
                    HttpInterceptor.Instance.Start();
                }
            }
            catch (Exception e)
            {
                // The failure is only logged, so construction of the control continues; the next
                // control's constructor calls StartHttpInterception again and retries the start.
                Log.LogException(e, "Failed to start the HttpInterceptor");
            }
        }

        /// <summary>
        /// Handles cross domain redirects with invalid certificates.
        /// </summary>
        /// <param name="sender">Not used</param>
        /// <param name="e">Event args containing the current Url</param>
        /// <remarks>Triggers the <see cref="E:CertificateIssue"/> event. Requested navigation can be cancelled by handler.</remarks>
        private static void HttpInterceptorSecurityIssue(object sender, HttpInterceptor.HttpInterceptorSecurityIssueArgs e)
        {
            // With no active control or no CertificateIssue subscriber the request proceeds
            // unchanged.
            if (_activeBrowserControl?.CertificateIssue != null)
            {
                using (new Footprint<Ambits.Browser>(null, ", CurrentTopLevelUrl=", _activeBrowserControl?._currentTopLevelUrl, ", Url=", e.Url))
                {
                    // The event is raised synchronously; only args.Cancel, read after the handlers
                    // return, decides what happens to the request.
                    var args = new CertificateIssueEventArgs(e.Url, 524288, true);
                    _activeBrowserControl.CertificateIssue(sender, args);
                    if (args.Cancel)
                    {
                        if (_activeBrowserControl._axBrowserCtrl.LocationURL == "about:blank"
                            || _activeBrowserControl._axBrowserCtrl.LocationURL == e.Url
                            || _activeBrowserControl._axBrowserCtrl.LocationURL.StartsWith("res:"))
                        {
                            _activeBrowserControl.Stop();
                            _activeBrowserControl.Navigate("about:blank");
                        }
                        else
                        {
                            e.Cancel = true;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Lazily activates the COM class by CLSID and casts the object to
        /// IInternetSecurityManager; the instance is stored statically and reused by every later
        /// call.
        /// </summary>
        private static IInternetSecurityManager IInternetSecurityManagerInstance
        {
            get
            {
                if (__internetSecurityManager is null)
                {
                    var type = Type.GetTypeFromCLSID(Guids.CLSID_InternetSecurityManager);
                    object obj = Activator.CreateInstance(type);
                    __internetSecurityManager = (IInternetSecurityManager)obj;
                }
                return __internetSecurityManager;
            }
        }

        /// <summary>
        /// Tests whether a Url is in the intranet zone and has please IE in IE compatibility mode.
        /// </summary>
        private static bool IsDomainConfiguredForCompatibilityModeinIE(string url)
        {
            using (new Footprint<Ambits.Browser>(null, ", Url=", url))
            {
                uint zoneId;
                // MapUrlToZone fills zoneId with the URL security zone; zone 1 is the local
                // intranet zone, the only zone for which the IntranetCompatibilityMode values are
                // consulted.
                IInternetSecurityManagerInstance.MapUrlToZone(url, out zoneId, 0);
                object val;
                if (zoneId == 1)
                {
                    Log.Verbose("Uri is in intranet zone. Checking IntranetCompatibilityMode setting.");
                    // The current-user value takes precedence: when it exists, the machine value
                    // is not read even if the user value is not 1, because the else-if branch only
                    // runs when HKCU has no value.
                    if (__hkcu.TryGetValue(@"SOFTWARE\Microsoft\Internet Explorer\BrowserEmulation", "IntranetCompatibilityMode", out val))
                    {
                        if ((int)val == 1)
                        {
                            Log.Verbose("IntranetCompatibilityMode is enabled in HKCU. --> Apply compatibility mode.");
                            return true;
                        }
                    }
                    else if (__hklm.TryGetValue(@"SOFTWARE\Microsoft\Internet Explorer\BrowserEmulation", "IntranetCompatibilityMode", out val)
                             && (int)val == 1)
                    {
                        Log.Verbose("IntranetCompatibilityMode is enabled in HKLM. --> Apply compatibility mode.");
                        return true;
                    }
                }

                Log.Verbose("Checking user-defined compatibility mode domains.");
                // Reached for every URL not already matched above, so a URL outside the intranet
                // zone can only match through this user-defined list.
                if (__hkcu.TryGetValue(@"SOFTWARE\Microsoft\Internet Explorer\BrowserEmulation\ClearableListData", "UserFilter", out val))
                {
                    var userFilter = (byte[])val;
                    var domains = new List<string>();
                    // Entries are read from offset 24 on; each has a little-endian 16-bit
                    // character count at pos+16 and pos+17 and then that many UTF-16 characters
                    // from pos+18. Example: bytes 11 and 0 at offsets 40 and 41 give len 11, the
                    // name is read from bytes 42 to 63, and pos moves from 24 to 24+18+22 = 64.
                    // The loop stops once pos+18 reaches the array length.
                    var pos = 24;
                    while (pos + 18 < userFilter.Length)
                    {
                        var len = userFilter[pos + 16] + (userFilter[pos + 17] * 256);
                        var domain = Encoding.Unicode.GetString(userFilter, pos + 18, len * 2);
                        Log.Verbose($"Found user-defined compatibility mode domain '{domain}'.");
                        domains.Add(domain);
                        pos += 18 + len * 2;
                    }
                    if (domains.Count > 0)
                    {
                        // A URL that TryParseUri cannot parse matches no listed domain, so the
                        // method falls through to false.
                        var uri = TryParseUri(url);
                        if (uri != null)
                        {
                            var host = uri.Host;
                            foreach (var domain in domains)
                            {
                                // The first listed domain that matches the URL's host returns
                                // true; remaining domains are not checked.
                                if (CookieStore.IsEqualOrSubDomain(domain, host))
                                {
                                    Log.Verbose($"Host '{host}' is contained in domain '{domain}. --> Apply compatibility mode.");
                                    return true;
                                }
                            }
                        }
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Remove anchor part from URL, because this part is irrelevant for document complete behaviour.
        /// </summary>
        /// <param name="url">URL to be cleaned up</param>
        /// <returns>URL without appended anchor</returns>
        private static string RemoveAnchor(string url)
        {
            string result = url;

            if (result != null)
            {
                int pos = result.IndexOf('#');
                if (pos > 0)
                {
                    result = result.Substring(0, pos);
                }
            }
            return result;
        }

        /// <summary>
        /// Handles event for missing emulation mode (i.e. html meta tag X-UA-Compatible) in document received fro server.
        /// </summary>
        /// <param name="sender">Not used</param>
        /// <param name="e">Event args containing the Url</param>
        /// <remarks>If current document is the top level document then the default emulation mode is applied.</remarks>
        private static void HttpInterceptorEmulationModeMissing(object sender, HttpInterceptor.HttpInterceptorEmulationModeMissingArgs e)
        {
            // With no active control the handler returns without touching e.EmulationMode.
            if (_activeBrowserControl != null)
            {
                using (new Footprint<Ambits.Browser>(null, ", CurrentTopLevelUrl=", _activeBrowserControl._currentTopLevelUrl, ", Url=", e.Url, ", IsNavigatingInFrame=", _activeBrowserControl._isNavigatingInFrame))
                {
                    if (HttpInterceptor.Instance.EmulationModeInjectionEnabled
                        && !_activeBrowserControl._isNavigatingInFrame
                        && RemoveAnchor(_activeBrowserControl._currentUrl) == e.Url
                        && _activeBrowserControl._defaultEmulationMode != null)
                    {
                        e.EmulationMode = _activeBrowserControl._defaultEmulationMode;
                    }
                    else
                    {
                        e.EmulationMode = "none";
                    }
                }
            }
        }

        /// <summary>
        /// Returns null for an unset or unparsable string; otherwise the parsed Uri, possibly
        /// without its query (see below).
        /// </summary>
        private static Uri TryParseUri(string url)
        {
            if (url.IsSet())
            {
                try
                {
                    return new Uri(url);
                }
                catch (UriFormatException)
                {
                    // Sometimes the URL contains '!COMMAND.MyCommand(a=b ;c=d)' which IE percent encodes in his
                    // Uri/string
                    // conversions to '!COMMAND.MyCommand(a=b%20%3bc=d)'. This output is not a valid Uri. Therefore we
                    // try first to
                    // handle this independently and remove parts we do not need.
                    // See 'Idicating Parameters in ICFService'
                    var qm = url.IndexOf('?');
                    if (qm > 0)
                    {
                        Log.Verbose($"Url string '{url}' is not wellformed. Evaluating url without query.");
                        url = url.Substring(0, qm);
                        try
                        {
                            return new Uri(url);
                        }
                        catch (UriFormatException)
                        {
                        }
                    }
                }
                // Reached when both parse attempts fail; the logged string is the shortened form
                // if a query was removed.
                Log.Warn($"Url string '{url}' is not wellformed. Cannot construct URI!");
            }
            return null;
        }

        /// <summary>
        /// Handles event for outgoing document request in cookie context
        /// </summary>
        /// <param name="sender">Not used</param>
        /// <param name="e">Event args containing the Url</param>
        /// <remarks>The event checks the availability of cookies from browser context for this Url. If some cookies are listed in supported cookie stores, they are added to the request as well. </remarks>
        private static void HttpInterceptorRequest(object sender, HttpInterceptor.HttpInterceptorRequestArgs e)
        {
            using (new Footprint<Ambits.Browser>(null, ", Url=", e.Url, ", Headers=", e.Headers))
            {
                if (_activeBrowserControl != null)
                {
                    var url = e.Url;
                    var uri = TryParseUri(url);
                    // A null uri only logs here: pre-connection and cookie sync below both check
                    // uri, while ResourceDownloadStarting is still raised with the raw URL.
                    if (uri == null)
                    {
                        Log.Warn($"Skipping cookie sync for url '{url}'!");
                    }
                    // Pre-connection runs only when the interceptor option is on, the active
                    // control is in remote context and the request is HTTPS.
                    if (HttpInterceptor.Instance.PreconnectCrossSites && _activeBrowserControl.IsRunningInRemoteContext)
                    {
                        if (uri?.Scheme == Uri.UriSchemeHttps)
                        {
                            var host = $"{uri.Host}:{uri.Port}";
                            Log.Verbose($"Checking connection to host '{host}'.");
                            if (!_connectedHosts.Contains(host))
                            {
                                Log.Verbose($"Host '{host}' is not connected yet.");
                                // The host is recorded before any request is sent, so it counts as
                                // connected even if the HEAD request below fails or is skipped for
                                // the main document.
                                _connectedHosts.Add(host);
                                // The exact string comparison with _currentUrl means only the main
                                // document URL itself skips the HEAD request; the main document
                                // opens its own connection.
                                if (url != _activeBrowserControl._currentUrl)
                                {
                                    Log.Verbose($"Sending HEAD request to Url '{url}' to establish connection.");
                                    WinInetHttpRequest.ActiveWindowHandle = _activeBrowserControl._axBrowserCtrl.Handle;
                                    var keepAliveReq = new WinInetHttpRequest(uri, "HEAD");
                                    // INTERNET_FLAG_NO_COOKIES keeps WinInet from sending or
                                    // storing cookies for this HEAD request, so it does not
                                    // disturb the cookie state being synchronised below.
                                    keepAliveReq.Flags.Add(Native.InetRequestFlags.INTERNET_FLAG_NO_COOKIES);
                                    keepAliveReq.Send(10000, false, true, false, false, null, true);
                                }
                                else
                                {
                                    Log.Verbose($"Url '{url}' is main document --> Let protocol handler establish the connection.");
                                }
                            }
                        }
                    }
                    // A subscriber can cancel the request through args.Cancel, which is copied to
                    // e.Cancel; the cookie sync below still runs for a cancelled request.
                    if (_activeBrowserControl.ResourceDownloadStarting != null)
                    {
                        var args = new ResourceDownloadEventArgs(e.Url, e.Headers);
                        _activeBrowserControl.ResourceDownloadStarting(sender, args);
                        e.Cancel = args.Cancel;
                    }
                    if (_activeBrowserControl.SyncLocalCookies != null && uri != null)
                    {
                        // An empty scheme or any scheme starting with "http" (this includes https)
                        // is synchronised; the cookies returned for the URL are written into
                        // WinInet before the request continues, so they go out with it.
                        if (!uri.Scheme.IsSet() || uri.Scheme.StartsWith("http", StringComparison.InvariantCultureIgnoreCase))
                        {
                            var cookies = _activeBrowserControl.SyncLocalCookies(url);
                            if (cookies != null)
                            {
                                foreach (var cookie in cookies)
                                {
                                    Log.Verbose($"Setting WinInet cookie for Url={url}, Name={cookie.Name}, Path={cookie.Path}, Expired={cookie.Expired}");
                                    WinInetHelper.SetCookie(uri, cookie);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Handles event for incoming document response in cookie context.
        /// </summary>
        /// <param name="sender">Not used</param>
        /// <param name="e">Event args containing the Url</param>
        /// <remarks>Triggers <see cref="E:ResourceDownloaded"/> event to notify for downloads completion. Download can be aborted by handler.</remarks>
        private static void HttpInterceptorResponse(object sender, HttpInterceptor.HttpInterceptorResponseArgs e)
        {
            using (new Footprint<Ambits.Browser>(null, ", Url=", e.Url))
            {
                // Without an active control or a ResourceDownloaded subscriber the response passes
                // unchanged; otherwise the subscriber's Cancel is copied back.
                if (_activeBrowserControl?.ResourceDownloaded != null)
                {
                    var args = new ResourceDownloadEventArgs(e.Url, e.Response);
                    _activeBrowserControl.ResourceDownloaded(sender, args);
                    e.Cancel = args.Cancel;
                }
            }
        }

        #endregion Cookie handling

        /// <summary>
        /// Only OnFirstBeforeNavigate2 is hooked here; the full handler set is registered on the
        /// first navigation. The new control immediately becomes the active one, replacing any
        /// earlier control as the target of the static interceptor handlers.
        /// </summary>
        public IeBrowserCtrl()
        {
            _axBrowserCtrl = new AxBrowserUtil.AxNativeBrowser();
            // default configuration for browser ctrl
            _axBrowserCtrl.BeforeNavigate2 += OnFirstBeforeNavigate2;
            StartHttpInterception();
            _activeBrowserControl = this;
        }


        #region Events

        public override event EventHandler<ICancellableEventArgs> Closing;

        public override event EventHandler<IDomContentLoadedEventArgs> DomContentLoaded;

        public override event EventHandler<IWebResourceEventArgs> FaviconUrlChanged;

        public override event EventHandler<IFileDownloadEventArgs> FileDownload;

        public override event EventHandler<EventArgs> InstanceCrashed;

        public override event EventHandler<IWebResourceEventArgs> NavigationCompleted;

        public override event EventHandler<INavigationFailedEventArgs> NavigationFailed;

        public override event EventHandler<INavigationStartingEventArgs> NavigationStarting;

        public override event EventHandler<INewWindowRequestedEventArgs> NewWindowRequested;

        public override event EventHandler<IWebResourceEventArgs> ScriptObjectAvailable;

        public override event EventHandler<IBasicAuthenticationRequestedEventArgs> BasicAuthenticationRequested;

        public override event EventHandler<EventArgs> UserNewWindow;

        public override event EventHandler<IRefreshEventArgs> UserRefresh;

        public override event EventHandler<IResourceDownloadEventArgs> ResourceDownloadStarting;

        public override event EventHandler<IResourceDownloadEventArgs> ResourceDownloaded;

        public override event EventHandler<ITabOutEventArgs> UserTabOut;

        public override event EventHandler<IOpenUrlWithTargetDispositionEventArgs> OpenUrlWithTargetDisposition;

        public override event EventHandler<ICertificateIssueEventArgs> CertificateIssue;

        public override event EventHandler<EventArgs> JsBeforeUnload;

        /// <summary>
        /// Resolves cookies for supplied url from js/browser cookie store. Added cookies will be sent with associated http-request by http-callback.
        /// </summary>
        /// <see cref="HttpInterceptor"/>
        /// <see cref="HttpInterceptor.Instance"/>
        /// <remarks>see http://msdn.microsoft.com/en-us/library/ie/ms537636(v=vs.85).aspx</remarks>
        public event Func<string, List<Cookie>> SyncLocalCookies;

        /// <summary>
        /// Optional handler for trying to find and navigate an existing frame when targetframe of a navigation is not _TOP, SELF, _BLANK or the name of of an existing window.
        /// </summary>
        public event Func<INavigateData, bool> TryNavigateInExistingFrame;

        /// <summary>
        /// Event for scriptErrors
        /// </summary>
        public event Action<string> JavascriptError;

        #endregion Events

        #region Methods

        public override string BrowserEngine => "Internet Explorer";

        public override string BrowserVersion => BasicSystemInformation.InstalledInternetExplorer;

        public override bool CanGoBack => _canGoBack;

        /// <summary>
        /// Builds the trace array in label/value pairs after a leading null: [null, " ,label=",
        /// name, " ,Param1=", p1, ...], length 2n+3. Example: label "Script", name "f", parameters
        /// [1, "x"] give [null, " ,Script=", "f", " ,Param1=", 1, " ,Param2=", "x"], seven entries;
        /// null parameters give three.
        /// </summary>
        private object[] GetScriptFootprintParams(string label, string name, object[] parameters)
        {
            var ftParams = new object[((parameters != null) ? parameters.Length : 0) * 2 + 3];
            ftParams[0] = null;
            ftParams[1] = " ," + label + "=";
            ftParams[2] = name;
            if (parameters != null)
            {
                for (var i = 0; i < parameters.Length; i++)
                {
                    ftParams[i * 2 + 3] = " ,Param" + (i + 1) + "=";
                    ftParams[i * 2 + 4] = parameters[i];
                }
            }
            return ftParams;
        }

        /// <summary>
        /// The outer trace scope ends as soon as Task.Run has queued the work; EvaluateScript then
        /// runs on a thread-pool thread, not on the caller's thread, and opens its own scope.
        /// </summary>
        public override Task<IJavascriptResponse> EvaluateScriptAsync(string name, object[] parameters)
        {
            using (new Footprint<Ambits.Browser>(GetScriptFootprintParams("Script", name, parameters)))
            {
                return Task.Run(() => EvaluateScript(name, parameters)); // wrap sync method for now
            }
        }

        /// <summary>
        /// Any exception from InvokeScript becomes a JavascriptResponse with success false and the
        /// exception message, so callers never see the exception.
        /// </summary>
        public override IJavascriptResponse EvaluateScript(string name, object[] parameters)
        {
            using (new Footprint<Ambits.Browser>(GetScriptFootprintParams("Script", name, parameters)))
            {
                object rval;
                try
                {
                    rval = _axBrowserCtrl.InvokeScript(name, parameters);
                }
                catch (Exception ie)
                {
                    return new JavascriptResponse(false, ie.Message);
                }

                return new JavascriptResponse(true, rval);
            }
        }

        /// <summary>
        /// Executing Java-Script code
        /// </summary>
        /// <param name="script">script to execute (as string)</param>
        public override void ExecuteScript(string script)
        {
            // Exceptions are logged and swallowed; the method returns nothing and cannot report a
            // script failure.
            using (new Footprint<Ambits.Browser>(null, ", Script=", script))
            {
                try
                {
                    _axBrowserCtrl.ExecScript(script);
                }
                catch (Exception e)
                {
                    Log<Ambits.Browser>.LogException(e, "IeBrowserCtrl.ExecuteScript()");
                }
            }
        }

        /// <summary>
        /// Call JS-Object methods directly - not using any script wrapper
        /// </summary>
        /// <param name="jsObject">javascript object</param>
        /// <param name="methodName">method name</param>
        /// <param name="methodParams">method params</param>
        /// <returns>generic return object</returns>
        public override IJavascriptResponse InvokeJsObjectMethod(object jsObject, string methodName, object[] methodParams)
        {
            // jsObject.GetType() is read for the trace before anything else, so jsObject must not
            // be null; a null methodName becomes "", which Type.InvokeMember treats as the default
            // member.
            using (new Footprint<Ambits.Browser>(GetScriptFootprintParams("Method Call", jsObject.GetType().Name + "." + methodName, methodParams)))
            {
                if (methodName == null)
                {
                    methodName = "";
                }
                try
                {
                    var rval = jsObject.GetType().InvokeMember(methodName, BindingFlags.InvokeMethod, null, jsObject, methodParams);
                    return new JavascriptResponse(true, rval);
                }
                catch (Exception e)
                {
                    return new JavascriptResponse(false, e.Message);
                }
            }
        }

        /// <summary>
        /// Return informationen about web debug tool type
        /// </summary>
        public override IWebDebugTools DebugTools
        {
            get
            {
                // In remote context this stays null, so Dispose and HandleDocumentComplete skip
                // all debug-tools updates there.
                if (_debugTools is null && !IsRunningInRemoteContext)
                {
                    _debugTools = new IeWebDebugTools(this);
                }
                return _debugTools;
            }
        }

        /// <summary>
        /// Order: base disposal, handler removal (which also releases the shared timer), native
        /// control disposal, then removal of this control's frame name; the name is removed only
        /// when the static map still points to this control, since another control may hold the
        /// same name.
        /// </summary>
        public override void Dispose()
        {
            using (new Footprint<Ambits.Browser>())
            {
                base.Dispose();
                UnregisterEventHandlers();
                _axBrowserCtrl.Dispose();
                if (_frameName != null)
                {
                    if (_namedFrames.ContainsKey(_frameName) && _namedFrames[_frameName] == this)
                    {
                        _namedFrames.Remove(_frameName);
                    }
                }
                if (DebugTools != null)
                {
                    DebugTools.NativeDocument = null;
                    DebugTools.InvalidateDocument();
                }
            }
        }

        /// <summary>
        /// Return the whole document text as string
        /// </summary>
        public override Task<string> GetDocumentTextAsync()
        {
            // The text is read synchronously on the calling thread; the returned task only wraps
            // the value, and on failure it yields an empty string.
            using (new Footprint<Ambits.Browser>())
            {
                var documentText = "";
                try
                {
                    documentText = _axBrowserCtrl.GetDocumentText();
                }
                catch (Exception e)
                {
                    Log<Ambits.Browser>.LogException(e, "IeBrowserCtrl.GetDocumentTextAsync()");
                }
                return Task.Run(() => documentText);
            }
        }

        public override object JavascriptObject => _javascriptObject;


        /// <summary>
        /// Set by MakeJavascriptObjectAvailable after each supported navigation other than
        /// about:blank; a failed fetch keeps the previous value.
        /// </summary>
        private object _javascriptObject;
        private bool _isRunningInRemoteContext;
        /// <summary>
        /// Moving from false to true computes the moniker name of the native control; setting false
        /// keeps the old name. The flag also gates debug tools, HTTPS pre-connection, user-agent
        /// adaptation, postponement of opener navigations and wiring of the external object.
        /// </summary>
        public bool IsRunningInRemoteContext
        {
            get => _isRunningInRemoteContext;
            set
            {
                if (value != _isRunningInRemoteContext)
                {
                    _isRunningInRemoteContext = value;
                    if (_isRunningInRemoteContext)
                    {
                        _nativeBrowserMonikerName = Native.GetMonikerNameForRemotableObject(_axBrowserCtrl);
                    }
                }
            }
        }

        /// <summary>
        /// When true, AdaptUserAgent keeps the original user agent for requested document modes 9
        /// and above.
        /// </summary>
        public bool UseOriginalUserAgentForStandardmodes { get; set; }

        private string _nativeBrowserMonikerName;
        public string NativeBrowserMonikerName => _nativeBrowserMonikerName;

        private string _documentMonikerName;
        public string DocumentMonikerName => _documentMonikerName;

        public override void Navigate(INavigateData navData)
        {
            // Collects the post data as text, used for tracing and, for long URLs, as the base of
            // the new POST body.
            var postBody = new Postbody("");
            if (navData.PostData != null && navData.PostData.Length > 0)
            {
                postBody.Append(Encoding.UTF8.GetString(navData.PostData));
            }
            using (new Footprint<Ambits.Browser>(null, ", Url=", navData.Url, ", PostBody=", postBody, ", Headers=", navData.HeaderString, ", TargetFrameName=", navData.TargetFrameName))
            {
                object urlO = navData.Url;
                object dataO = navData.PostData;
                object headersO = navData.HeaderString;
                object targetFrameNameO = navData.TargetFrameName;

                if (navData.Url.Length > 2048)
                {
                    // Parsing is not guarded here, so a long URL that Uri cannot parse throws
                    // UriFormatException to the caller.
                    var uri = new Uri(navData.Url);
                    var url = uri.AbsoluteUri;
                    int qm = url.IndexOf('?');
                    if (qm >= 0)
                    {
                        url = url.Substring(0, qm);
                    }
                    var query = new UrlQueryString(uri.Query);
                    // Query parameters are appended after any original post data already in
                    // postBody, so both end up in one body.
                    postBody.Append(query);
                    var intent = uri.AbsoluteUri;
                    RuntimeUtil.AddIntentIfNeeded(ref url, ref intent);
                    urlO = url;
                    dataO = Encoding.UTF8.GetBytes(postBody.AsStringQuery);

                    // A fresh NavigateData is used only to parse and rebuild the header string;
                    // all original headers are kept and only Content-Type is added or overwritten.
                    var newNavData = new NavigateData();
                    newNavData.AddHeaders(navData.HeaderString);
                    if (!newNavData.Headers.ContainsKey("Content-Type"))
                    {
                        newNavData.Headers.Add("Content-Type",
                            "application/x-www-form-urlencoded");
                    }
                    else
                    {
                        newNavData.Headers["Content-Type"] =
                            "application/x-www-form-urlencoded";
                    }

                    headersO = newNavData.HeaderString;

                    // The cache key is the query-free URL after AddIntentIfNeeded;
                    // HandleDocumentComplete compares it with the completed top-level URL cut at
                    // '?' and hands the body to DomContentLoaded once.
                    _cachedPostData = new KeyValuePair<string, byte[]>(url, dataO as byte[]);
                    Log<Ambits.Browser>.Verbose(
                        $"Url length exceeds limit of 2048 chars. We need to shorten URL and translate to POST request: Url={url}, PostBody={postBody}, Headers={newNavData.HeaderString}, TargetFrameName={navData.TargetFrameName}");
                }

                // Flags are passed only for IeNavigateData; any other INavigateData navigates with
                // null flags.
                object flags = (navData as IeNavigateData)?.Flags;
                _axBrowserCtrl.Navigate2(ref urlO, ref flags, ref targetFrameNameO, ref dataO, ref headersO);
            }
        }

        private KeyValuePair<string, byte[]> _cachedPostData;

        /// <summary>
        /// A null URL is ignored; exactly 2048 characters go straight to Navigate2, while 2049 or
        /// more go through the POST conversion in Navigate(INavigateData).
        /// </summary>
        public override void Navigate(string urlString)
        {
            using (new Footprint<Ambits.Browser>(null, ", Url=", urlString))
            {
                if (urlString != null)
                {
                    if (urlString.Length <= 2048)
                    {
                        object t_urlString = urlString;
                        _axBrowserCtrl.Navigate2(ref t_urlString);
                    }
                    else
                    {
                        var navData = new IeNavigateData { Url = urlString };
                        Navigate(navData);
                    }
                }
            }
        }

        public override void Refresh(bool completely)
        {
            using (new Footprint<Ambits.Browser>())
            {
                // Making this control active first means the requests of the refresh receive this
                // control's cookies and emulation settings in the static interceptor handlers.
                _activeBrowserControl = this;
                object rf = completely ? BrowserUtil.REFRESHTYPE.REFRESH_COMPLETELY
                    : BrowserUtil.REFRESHTYPE.REFRESH_NORMAL;
                _axBrowserCtrl.Refresh2(ref rf);
            }
        }

        /// <summary>
        /// Navigate back
        /// </summary>
        public override void Back()
        {
            using (new Footprint<Ambits.Browser>())
            {
                try
                {
                    // Any exception from GoBack is swallowed, so Back has no visible effect when
                    // navigation fails; CanGoBack reports whether back navigation is enabled.
                    _axBrowserCtrl?.GoBack();
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Returns the native browser control
        /// </summary>
        /// <see cref="System.Windows.Forms.WebBrowser.ActiveXInstance"/>
        public override object ActiveX => _axBrowserCtrl;

        public override object Control => _axBrowserCtrl;

        public override bool DisplayDeveloperTools { get; set; }

        private IWindowExternal _external;
        /// <summary>
        /// Holds a non-null external object until the next top-level OnBeforeNavigate2 applies it
        /// to the native control and clears it.
        /// </summary>
        private object _pendingExternal;

        /// <summary>
        /// Additional window handler for IE-based external implementation. We do not need it anymore now that we rely on
        /// HTA' for legacy
        /// plugin support. We keep it here for the moment in case we need to extend the implementation for debugging.
        /// </summary>
        /// <see cref="dramevel.nw.nwbc.model.api.runtime.IWindowExternal" />
        internal IWindowExternal WindowExternal => _external;

        /// <summary>
        /// Returns a Type object repesenting the type used for the  <see cref="DebugTools" /> property.
        /// </summary>
        public Type DebugToolsType => typeof(IeWebDebugTools);

        public override FontSize FontSize
        {
            set
            {
                // The enum value is sent as an integer with OLECMDID_ZOOM without prompting;
                // nothing happens when the native control is null.
                object fontSize = (int)value;
                object output = null;
                _axBrowserCtrl?.ExecWB(BrowserUtil.OLECMDID.OLECMDID_ZOOM, BrowserUtil.OLECMDEXECOPT.OLECMDEXECOPT_DONTPROMPTUSER, ref fontSize, ref output);
            }
        }

        /// <summary>
        /// A null argument installs an EmptyWindowExternal on the native control right away and
        /// wires its events; a non-null argument is applied later at the next top-level navigation.
        /// If the native control is no longer a valid COM object, the method returns before
        /// _external is updated.
        /// </summary>
        public override void SetExternal(object windowExternal)
        {
            using (new Footprint<Ambits.Browser>())
            {
                _pendingExternal = windowExternal;
                if (windowExternal is null)
                {
                    try
                    {
                        var winexternal = new EmptyWindowExternal();
                        _axBrowserCtrl.SetExternal(winexternal);
                        Log<Ambits.Browser>.Verbose("Called AxNativeBrowser.SetExternal(new EmptyWindowExternal()).");
                        winexternal.WindowOpening += OnWindowOpening;
                        // The script is assigned after the subscribers have run, so
                        // EnhanceWindowOpenScript replaces anything a subscriber put into
                        // ScriptToExecuteInScope.
                        winexternal.ScriptObjectAvailable += (sender, args) =>
                        {
                            ScriptObjectAvailable?.Invoke(this, args);
                            args.ScriptToExecuteInScope = EnhanceWindowOpenScript;
                        };
                        winexternal.PopupResize += OnPopupResize;
                    }
                    catch (InvalidComObjectException)
                    {
                        return;
                    }
                }
                // Sets a custom interface to be used at the time of a script call (window.external).

                _external = windowExternal as IWindowExternal;
                // complete external only when run on backend only
                if (_external != null && !IsRunningInRemoteContext)
                {
                    _external.ScriptObjectAvailable += (sender, args) =>
                    {
                        ScriptObjectAvailable?.Invoke(this, args);
                        args.ScriptToExecuteInScope = EnhanceWindowOpenScript;
                    };

                    _external.WindowOpening += OnWindowOpening;
                    _external.PopupResize += OnPopupResize;
                }
            }
        }

        /// <summary>
        /// Re-raises PopupResize with this control as sender, so listeners do not see the external
        /// object.
        /// </summary>
        private void OnPopupResize(object sender, IPopupResizeEventArgs e)
        {
            using (new Footprint<Ambits.Browser>(null, ", Width=", e.Width, ", Height=", e.Height))
            {
                PopupResize?.Invoke(this, e);
            }
        }

        /// <summary>
        /// Stores the features string for the next OnNewWindow3, which parses width and height from
        /// it and then clears it.
        /// </summary>
        private void OnWindowOpening(object sender, IWindowOpeningEventArgs e)
        {
            using (new Footprint<Ambits.Browser>(null, ", WindowId=", e.WindowId, ", Features=", e.Features))
            {
                _newWindowFeatures = e.Features;
            }
        }

        /// <summary>
        /// Wraps window.open once, guarded by openInternal being undefined, so that before each
        /// open the window name and features are reported to window.external.windowOpening; a
        /// missing name becomes "ChildWindow" plus a timestamp. Top-level windows also route
        /// resizeTo to window.external.resizeNwbcPopup.
        /// </summary>
        private const string EnhanceWindowOpenScript =
            "if(typeof window.openInternal == 'undefined'){\n  " +
            "window.openInternal = window.open;\n  " +
            "window.open = function(url, windowName, features){\n    " +
            "if(typeof windowName == 'undefined') { windowName = \"ChildWindow\" + Date.now()};\n    " +
            "try {window.external.windowOpening(windowName, \"nevermind\", features, undefined);}catch(e){};\n    " +
            "return (typeof features != 'undefined') ? this.openInternal(url, windowName, features) : " +
            "this.openInternal(url, windowName);\n  };\n}\n" +
            "if(window == window.top) { window.resizeTo = function(width,height){window.external.resizeNwbcPopup(width,height);}}\n";


        private string _newWindowFeatures;

        /// <summary>
        /// Taken from NavigationStartingEventArgs on each top-level navigation in remote context;
        /// when true, OriginalUserAgent drops a fixed token from the agent string.
        /// </summary>
        private bool _hideNwbcInUserAgent;

        /// <summary>
        /// Takes the highest version after "EmulateIE" or, failing that, "IE="; "edge" counts as
        /// 11. Example: "IE=EmulateIE8; IE=8; IE=Edge" finds EmulateIE, splits "8; IE=8; IE=Edge"
        /// into "8", " IE=8", " IE=Edge"; only "8" parses, so maxversion is 8. "IE=edge" yields 11.
        /// An unset mode or one without a version restores the original agent, which is how
        /// OnBeforeNavigate2 resets it with null.
        /// </summary>
        public void AdaptUserAgent(string documentMode)
        {
            using (new Footprint<Ambits.Browser>(null, ", documentMode=" + documentMode))
            {
                // parse Document mode: "EmulateIE8" or "IE=EmulateIE8; IE=8; IE=Edge"
                var agentToSet = OriginalUserAgent;
                if (documentMode.IsSet())
                {
                    documentMode = documentMode.Trim();
                    var replacementToken = @"EmulateIE";
                    int pos = documentMode.IndexOf(replacementToken, StringComparison.InvariantCultureIgnoreCase);
                    if (pos < 0)
                    {
                        replacementToken = @"IE=";
                        pos = documentMode.IndexOf(replacementToken, StringComparison.InvariantCultureIgnoreCase);
                    }
                    if (pos >= 0)
                    {
                        var val = documentMode.Substring(pos + replacementToken.Length);
                        var vals = val.Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries);
                        var maxversion = 0;
                        foreach (var nextval in vals)
                        {
                            var nextversion = 0;
                            if (nextval.Trim().Equals("edge", StringComparison.InvariantCultureIgnoreCase))
                            {
                                nextversion = 11;
                            }
                            else
                            {
                                int.TryParse(nextval, out nextversion);
                            }
                            if (nextversion > maxversion)
                            {
                                maxversion = nextversion;
                            }
                        }
                        if (maxversion > 0)
                        {
                            // Versions below 7 are raised to 7, e.g. "IE=5" is handled as 7.
                            if (maxversion < 7)
                            {
                                maxversion = 7;
                            }
                            if (maxversion <= 8)
                            {
                                // Example for mode 8 and "Mozilla/5.0 (Windows NT 10.0; WOW64;
                                // Trident/7.0; rv:11.0) like Gecko": this step yields "Mozilla/4.0
                                // (...)", the steps below insert "compatible; MSIE 8.0;", cut ";
                                // rv:11.0" and the text after the last ')', giving "Mozilla/4.0
                                // (compatible; MSIE 8.0; Windows NT 10.0; WOW64; Trident/7.0)".
                                agentToSet = agentToSet.Replace("Mozilla/5.0", "Mozilla/4.0",
                                    StringComparison.InvariantCultureIgnoreCase);
                            }
                            if (maxversion < 11)
                            {
                                if (!agentToSet.ToLowerInvariant().Contains("compatible"))
                                {
                                    // string.Replace changes every '(' in the agent, not only the
                                    // first.
                                    agentToSet = agentToSet.Replace("(", "(compatible; ",
                                        StringComparison.InvariantCultureIgnoreCase);
                                }
                                if (!agentToSet.ToLowerInvariant().Contains("msie"))
                                {
                                    agentToSet = agentToSet.Replace("compatible;",
                                        "compatible; MSIE " + maxversion + ".0;",
                                        StringComparison.InvariantCultureIgnoreCase);
                                }
                                else
                                {
                                    // An existing MSIE token has its version replaced up to the
                                    // next ';', e.g. "MSIE 7.0;" becomes "MSIE 9.0;" for mode 9.
                                    int pos1 = agentToSet.IndexOf("MSIE", StringComparison.InvariantCultureIgnoreCase);
                                    int pos2 = agentToSet.IndexOf(';', pos1);
                                    if (pos2 > pos1)
                                    {
                                        agentToSet = agentToSet.Substring(0, pos1 + "MSIE".Length) + " " + maxversion +
                                                     ".0;" + agentToSet.Substring(pos2 + 1);
                                    }
                                }
                                // Removes from the ';' before "rv:" up to, not including, the next
                                // ';' or ')', so "Trident/7.0; rv:11.0)" becomes "Trident/7.0)".
                                int pos3 = agentToSet.IndexOf("rv:", StringComparison.InvariantCultureIgnoreCase);
                                if (pos3 > 0)
                                {
                                    int pos5 = pos3;
                                    int pos4 = pos3;
                                    while (agentToSet[pos4] != ';')
                                    {
                                        pos4--;
                                    }
                                    while (agentToSet[pos5] != ';' && agentToSet[pos5] != ')')
                                    {
                                        pos5++;
                                    }
                                    agentToSet = agentToSet.Substring(0, pos4) + agentToSet.Substring(pos5);
                                }
                                // Cuts everything after the last ')', which drops a trailing "like
                                // Gecko".
                                if (agentToSet.ToLowerInvariant().Contains("gecko"))
                                {
                                    agentToSet = agentToSet.Substring(0, agentToSet.LastIndexOf(')') + 1);
                                }
                            }
                            // Tidies the spaces left by the insertions above, turning "( " into
                            // "(" and ";  " into "; ".
                            agentToSet = agentToSet.Replace("( ", "(").Replace(";  ", "; ");
                            // For standards modes with the option set, all rewriting above is
                            // discarded and the original agent is used.
                            if (maxversion >= 9 && UseOriginalUserAgentForStandardmodes)
                            {
                                agentToSet = OriginalUserAgent;
                                Log.Verbose("Setting original user agent '" + OriginalUserAgent + "' for documents requested standards mode (IE" + maxversion + ")");
                            }
                            else
                            {
                                Log.Verbose("Replaced original user agent '" + OriginalUserAgent + "' by '" + agentToSet +
                                            "' to meet requested document mode of IE" + maxversion);
                            }
                        }
                    }
                }
                // The setter skips unset values and values equal to the current one, so repeated
                // calls with the same mode do not reach urlmon.
                CurrentUserAgent = agentToSet;
            }
        }

        /// <summary>
        /// Cached once per process from system information; the per-instance hiding of the token is
        /// applied on every read, not stored.
        /// </summary>
        private static string _originalUserAgent = null;
        private string OriginalUserAgent
        {
            get
            {
                if (_originalUserAgent is null)
                {
                    _originalUserAgent = BasicSystemInformation.GetOriginalUserAgent();
                }
                return _hideNwbcInUserAgent ? _originalUserAgent.Replace("SAP NetWeaverBusinessClient; ", "") : _originalUserAgent;
            }
        }

        private const int URLMON_OPTION_USERAGENT = 0x10000001;
        private string _currentlUserAgent;

        /// <summary>
        /// Set user agent for WinInet
        /// </summary>
        [DllImport(@"urlmon.dll", CharSet = CharSet.Ansi)]
        private static extern int UrlMkSetSessionOption(
            int dwOption,
            string pBuffer,
            int dwBufferLength,
            int dwReserved);

        /// <summary>
        /// Defaults to the original agent on first read. The setter calls UrlMkSetSessionOption,
        /// which applies to the urlmon session of the whole process rather than to this control; a
        /// positive return is logged as an error and the cached value is left unchanged, so the
        /// next set retries.
        /// </summary>
        private string CurrentUserAgent
        {
            get
            {
                if (_currentlUserAgent is null)
                {
                    _currentlUserAgent = OriginalUserAgent;
                }
                return _currentlUserAgent;
            }
            set
            {
                if (value.IsSet())
                {
                    if (_currentlUserAgent == value)
                    {
                        Log.Verbose("Skip setting of identical user agent.");
                        return;
                    }
                    var iRet = UrlMkSetSessionOption(URLMON_OPTION_USERAGENT, value, value.Length, 0);
                    if (iRet > 0)
                    {
                        Log<Ambits.Browser>.Error($"Could not set user agent: status= {iRet}, agentToSet= {value}");
                    }
                    else
                    {
                        _currentlUserAgent = value;
                    }
                }
            }
        }

        /// <summary>
        /// Cancel current downloads
        /// </summary>
        public override void Stop()
        {
            using (new Footprint<Ambits.Browser>())
            {
                _axBrowserCtrl.Stop();
            }
        }

        /// <summary>
        /// Starts leaving the current page, if needed by the browser type.
        /// </summary>
        public override void TryLeavePage(Action<bool> completedCallback)
        {
            using (new Footprint<Ambits.Browser>())
            {
                // Leaving completes at once with true when handlers were never registered, when no
                // top-level URL is known, or on a res: page.
                if (!_registerComplete || (_currentTopLevelUrl?.StartsWith("res:") ?? true))
                {
                    completedCallback?.Invoke(true);
                    return;
                }
                // The callback is stored for the later completion paths: while downloading,
                // OnDownloadComplete or the 5-second timeout in UpdateReadystate continues the
                // leave.
                _leftCallback = completedCallback;
                if (_downloading)
                {
                    _leavingWhileBusyRequested = DateTime.Now;
                    return;
                }
                LeavePageRegularly();
            }
        }

        /// <summary>
        /// Sets _leaving before navigating to about:blank; OnNavigateComplete2 then completes the
        /// leave with true, or UpdateReadystate completes it with false after the control turned
        /// busy and returned to Loading. If any step throws, the callback is invoked with true at
        /// once.
        /// </summary>
        private void LeavePageRegularly()
        {
            using (new Footprint<Ambits.Browser>())
            {
                try
                {
                    _leavingWhileBusyRequested = null;
                    Stop();
                    _leaving = true;
                    _busyLeaving = false;
                    Navigate("about:blank");
                }
                catch (Exception)
                {
                    _leftCallback?.Invoke(true);
                }
            }
        }

        /// <summary>
        /// Replaces the page with a message and reports the leave as done with true whether or not
        /// the text could be set.
        /// </summary>
        private void LeavePageForcefully()
        {
            using (new Footprint<Ambits.Browser>())
            {
                try
                {
                    Busy = false;
                    _axBrowserCtrl.SetDocumentText("Leaving page timed out. Closing tab forcefully.");
                }
                catch (Exception)
                {
                }
                _leftCallback?.Invoke(true);
            }
        }

        protected override void OnPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs args)
        {
            using (new Footprint<Ambits.Browser>(null, ", Property=", args.PropertyName))
            {
                // Zoom is recomputed before the base class raises the notification, so listeners
                // see the native zoom already updated.
                switch (args.PropertyName)
                {
                    case "OpticalZoom":
                    case "DpiScaleFactor":
                        UpdateBrowserZoom();
                        break;
                }

                base.OnPropertyChanged(sender, args);
            }
        }

        /// <summary>
        /// Invoked by several paths (navigation complete, busy detection, timeout, exceptions); it
        /// is not cleared after use.
        /// </summary>
        private Action<bool> _leftCallback;
        private bool _leaving;
        private bool _busyLeaving;
        private DateTime? _leavingWhileBusyRequested;
        /// <summary>
        /// True once RegisterEventHandlers has run; TryLeavePage and UnregisterEventHandlers rely
        /// on it.
        /// </summary>
        private bool _registerComplete;
        private bool _canGoBack;
        /// <summary>
        /// Thread id of an open file dialog found by FindDialogThread; 0 means none is being
        /// tracked.
        /// </summary>
        private int _dialogThreadId;

        /// <summary>
        /// Called once per control, either from OnFirstBeforeNavigate2 or OnSecondBeforeNavigate2,
        /// each of which first unhooks itself; a second call would attach every handler twice.
        /// Subscribing to the shared timer starts polling of this control's ready state.
        /// </summary>
        private void RegisterEventHandlers()
        {
            using (new Footprint<Ambits.Browser>())
            {
                _axBrowserCtrl.BeforeNavigate2 += OnBeforeNavigate2;
                _axBrowserCtrl.DocumentComplete += OnDocumentComplete;
                _axBrowserCtrl.FileDownload += OnFileDownload;
                _axBrowserCtrl.NavigateComplete2 += OnNavigateComplete2;
                _axBrowserCtrl.NavigateError += OnNavigateError;
                _axBrowserCtrl.NewWindow3 += OnNewWindow3;
                _axBrowserCtrl.OnUserNewWindow += OnUserNewWindow;
                _axBrowserCtrl.OnUserRefresh += OnUserRefresh;
                _axBrowserCtrl.OnUserRefreshCompletely += OnUserRefreshCompletely;
                _axBrowserCtrl.SetSecureLockIcon += OnSetSecureLockIcon;
                _axBrowserCtrl.TitleChange += OnTitleChange;
                _axBrowserCtrl.WindowClosing += OnWindowClosing;
                _axBrowserCtrl.OnScriptError += OnScriptError;
                _axBrowserCtrl.DownloadBegin += OnDownloadBegin;
                _axBrowserCtrl.DownloadComplete += OnDownloadComplete;
                _axBrowserCtrl.OnUserZoomChanged += OnUserZoomChanged;
                _axBrowserCtrl.CommandStateChange += OnCommandStateChange;
                DatabindingTimer.Instance.Tick += UpdateReadystate;
                _axBrowserCtrl.RegisterAsBrowser = true;
                _registerComplete = true;
            }
        }

        private void OnCommandStateChange(object sender, AxBrowserUtil.INativeBrowserEvents_CommandStateChangeEvent e)
        {
            // See CommandStateChangeConstants http://msdn.microsoft.com/en-us/library/aa752051(v=VS.85).aspx
            if (e.command == 2)
            {
                // Only the command whose enable state backs CanGoBack is tracked; all other
                // command ids are ignored.
                _canGoBack = e.enable;
            }
        }

        private void UnregisterEventHandlers()
        {
            using (new Footprint<Ambits.Browser>())
            {
                // Skipping before registration keeps a control that never navigated from
                // decrementing the shared timer's listener count for a handler it never added.
                if (!_registerComplete)
                {
                    return;
                }
                _axBrowserCtrl.BeforeNavigate2 -= OnBeforeNavigate2;
                _axBrowserCtrl.DocumentComplete -= OnDocumentComplete;
                _axBrowserCtrl.FileDownload -= OnFileDownload;
                _axBrowserCtrl.NavigateComplete2 -= OnNavigateComplete2;
                _axBrowserCtrl.NavigateError -= OnNavigateError;
                _axBrowserCtrl.NewWindow3 -= OnNewWindow3;
                _axBrowserCtrl.OnUserNewWindow -= OnUserNewWindow;
                _axBrowserCtrl.OnUserRefresh -= OnUserRefresh;
                _axBrowserCtrl.OnUserRefreshCompletely -= OnUserRefreshCompletely;
                _axBrowserCtrl.SetSecureLockIcon -= OnSetSecureLockIcon;
                _axBrowserCtrl.TitleChange -= OnTitleChange;
                _axBrowserCtrl.WindowClosing -= OnWindowClosing;
                _axBrowserCtrl.OnScriptError -= OnScriptError;
                _axBrowserCtrl.DownloadBegin -= OnDownloadBegin;
                _axBrowserCtrl.DownloadComplete -= OnDownloadComplete;
                _axBrowserCtrl.OnUserZoomChanged -= OnUserZoomChanged;
                _axBrowserCtrl.CommandStateChange -= OnCommandStateChange;
                DatabindingTimer.Instance.Tick -= UpdateReadystate;
            }
        }

        private bool IsTopLevel(object pDisp)
        {
            // Reference comparison of the event's dispatch object with the control's Application;
            // frame events carry their own dispatch objects and so count as not top-level.
            return pDisp == _axBrowserCtrl.Application;
        }

        /// <summary>
        /// Called both by the shared timer (sender set) and directly from event handlers (sender
        /// null); the fallback DocumentComplete below only fires from timer ticks.
        /// </summary>
        private void UpdateReadystate(object sender = null, EventArgs ev = null)
        {
            try
            {
                var oldReadyState = ReadyState;
                ReadyState = _axBrowserCtrl.ReadyState;
                if (oldReadyState != ReadyState)
                {
                    Log.Verbose($"ReadyState changed from {oldReadyState} to {ReadyState}.");
                }

                // Busy is true only while the ready state is Loading or Loaded and a download is
                // in progress between DownloadBegin and DownloadComplete.
                Busy = (ReadyState == WebBrowserReadyState.Loading
                        || ReadyState == WebBrowserReadyState.Loaded)
                       && _downloading;

                // A leave deferred because of a running download is forced once 5 seconds have
                // passed since TryLeavePage, e.g. requested at t=0 and checked at t=5.1 s.
                if (_leavingWhileBusyRequested.HasValue)
                {
                    var now = DateTime.Now;
                    var timeoutTime = now - _leavingWhileBusyRequested;
                    if (timeoutTime.Value.TotalSeconds >= 5.0)
                    {
                        _leavingWhileBusyRequested = null;
                        LeavePageForcefully();
                    }
                }

                // The leave is finished when the control was seen busy and is then idle again with
                // ReadyState Loading; the callback gets false on this path, unlike the true from
                // OnNavigateComplete2.
                if (_leaving)
                {
                    if (_axBrowserCtrl.Busy)
                    {
                        _busyLeaving = true;
                    }
                    else if (_busyLeaving && ReadyState == WebBrowserReadyState.Loading)
                    {
                        // Called post HTTP redirect to about:blank. Finished.
                        _leaving = false;
                        _leftCallback?.Invoke(false);
                    }
                }

                // The scheduled navigation is cleared before being queued, so a later tick cannot
                // start it twice; BeginInvoke runs it after the current handler or tick has
                // returned.
                if (_scheduledNavigation != null && ReadyState == WebBrowserReadyState.Complete)
                {
                    var navData = _scheduledNavigation;
                    _scheduledNavigation = null;
                    _axBrowserCtrl.BeginInvoke(new Action(() =>
                    {
                        Log.Verbose($"Starting scheduled navigation to '{navData.Url}'.");
                        Navigate(navData);
                    }));
                }

                // OnNavigateComplete2 stamps top-level completion; OnDocumentComplete and
                // top-level OnBeforeNavigate2 clear it. If the ready state is Complete and more
                // than 500 ms have passed, DocumentComplete is synthesised with LocationUrl.
                // Example: stamped at t=0, ticks at 300 ms (too early) and 600 ms (fires).
                if (_pendingtopLevelDocumentComplete != null && ReadyState == WebBrowserReadyState.Complete && sender != null)
                {

                    var now = DateTime.Now;
                    var timeoutTime = now - _pendingtopLevelDocumentComplete;
                    if (timeoutTime > TimeSpan.FromMilliseconds(500))
                    {
                        Log.Verbose("Toplevel DocumentComplete not fired?! Firing...");
                        _pendingtopLevelDocumentComplete = default(DateTime?);
                        HandleDocumentComplete(true, LocationUrl);
                    }
                }

                // Download progress is reported as 0 from OnFileDownload, 50 when a dialog appears
                // or no dialog shows within 1500 ms after the download, and 100 when finished.
                if (FileDownload != null && _fileDownLoadStarted != null)
                {
                    bool hasFinished = false;
                    // First the dialog thread is searched for; once found, the download counts as
                    // finished when that thread has no windows left.
                    if (_dialogThreadId == 0)
                    {
                        _dialogThreadId = FindDialogThread();
                        if (_dialogThreadId > 0)
                        {
                            Log.Verbose("File dialogs have been opened.");
                            // Handle Progress of download as began. Better support for back-button, due to transmission of downloaded file before popup has been opened.
                            FileDownload(this, new FileDownloadEventArgs(_currentUrl, null, 50));
                        }
                    }
                    else
                    {
                        var windowCount = GetThreadWindowCount(_dialogThreadId);
                        if (windowCount == 0)
                        {
                            Log.Verbose("File dialogs have been closed.");
                            _dialogThreadId = 0;
                            hasFinished = true;
                        }
                    }

                    if (!hasFinished)
                    {
                        // A download opened inside the browser finishes immediately without
                        // waiting for a dialog.
                        if (_fileDownloadOpenedInplace)
                        {
                            Log.Verbose("File Download was opened inplace.");
                            hasFinished = true;
                        }
                        else if (_downloading)
                        {
                            // Downloading anyway, so wait unit finished.
                            _fileDownLoadStarted = DateTime.Now;
                        }
                        else if (_dialogThreadId == 0)
                        {
                            // Without any dialog after 1500 ms, 50 and then 100 are reported in
                            // the same tick.
                            var now = DateTime.Now;
                            var timeoutTime = now - _fileDownLoadStarted;
                            if (timeoutTime > TimeSpan.FromMilliseconds(1500))
                            {
                                Log.Verbose("No file dialogs have been opened in time after download ended.");
                                FileDownload(this, new FileDownloadEventArgs(_currentUrl, null, 50));
                                hasFinished = true;
                            }
                        }
                    }

                    if (hasFinished)
                    {
                        Log.Verbose("Notify file download finished.");
                        // All tracking fields are reset together so the next download starts from
                        // a clean state.
                        _fileDownLoadStarted = null;
                        _dialogThreadId = 0;
                        _fileDownloadOpenedInplace = false;
                        FileDownload(this, new FileDownloadEventArgs(_currentUrl, null, 100));
                    }
                }
            }
            catch (Exception)
            {
                // Any exception during polling invokes the pending leave callback with true; no
                // other state is reset here.
                _leftCallback?.Invoke(true);
            }
        }

        /// <summary>
        /// Find dialog thread
        /// Window is searched, which must be opened after most recent HTTP response.
        /// </summary>
        /// <returns>Thread Id</returns>
        private int FindDialogThread()
        {
            // Picks the first thread of the process started after the last navigation that owns
            // more than two windows; returns 0 when none qualifies or no navigation has started.
            foreach (ProcessThread t in Process.GetCurrentProcess().Threads)
            {
                if (_navigationStarted != null && t.StartTime > _navigationStarted)
                {
                    var windowCount = GetThreadWindowCount(t.Id);
                    if (windowCount > 2) // count is 3 if opened for the first time in thread
                    {
                        Log.Verbose($"Amodal save dialog thread: Id: {t.Id.ToString("X")} Window Count: {windowCount} Started: {t.StartTime}");
                        return t.Id;
                    }
                }
            }
            return 0;
        }

        /// <summary>
        /// Counts the windows of the given thread.
        /// </summary>
        /// <param name="threadId">UI threadId</param>
        /// <returns>Number of windows</returns>
        private int GetThreadWindowCount(int threadId)
        {
            // Counts the top-level windows EnumThreadWindows reports for the thread; an id of 0 or
            // less yields 0 without a native call.
            int numThreadWindows = 0;
            if (threadId > 0)
            {
                Native.EnumThreadWindows((uint)threadId, (hwnd, lParam) =>
                {
                    numThreadWindows++;
                    return true;
                }, IntPtr.Zero);
            }
            return numThreadWindows;
        }

        #region Web browser event handling
        /// <summary>
        /// One-shot hook. Without an Opener it just registers the handlers and forwards the event.
        /// With an Opener a named target frame is first offered to TryNavigateInExistingFrame, then
        /// to an existing control of that name, which navigates instead while NavigationFailed
        /// carries that control; otherwise this control claims the name in the static frame map.
        /// </summary>
        private void OnFirstBeforeNavigate2(object sender, AxBrowserUtil.INativeBrowserEvents_BeforeNavigate2Event ev)
        {
            _activeBrowserControl = this;
            _axBrowserCtrl.BeforeNavigate2 -= OnFirstBeforeNavigate2;
            if (Opener != null)
            {
                IeNavigateData navData = new IeNavigateData
                {
                    Url = ev.uRL as String,
                    Flags = ev.flags,
                    TargetFrameName = ev.targetFrameName as String,
                    PostData = (byte[])ev.postData
                };
                navData.AddHeaders(ev.headers as String);
                if (navData.TargetFrameName != null)
                {
                    if (TryNavigateInExistingFrame?.Invoke(navData) == true)
                    {
                        ev.cancel = true;
                        return;
                    }
                    else if (_namedFrames.ContainsKey(navData.TargetFrameName))
                    {
                        var existing = _namedFrames[navData.TargetFrameName];
                        existing.Navigate(navData);
                        NavigationFailed?.Invoke(this, new NavigationFailedEventArgs(navData.Url, IsTopLevel(ev.pDisp), existing));
                        ev.cancel = true;
                        return;
                    }
                    else
                    {
                        _frameName = navData.TargetFrameName;
                        _namedFrames.Add(_frameName, this);
                    }
                }
                // Postponement sequence: cancel this navigation, wait for DocumentComplete,
                // navigate to about:blank, wait for the second DocumentComplete, then replay the
                // stored navigation, whose BeforeNavigate2 finally registers the full handler set.
                if (!"about:blank".Equals(navData.Url, StringComparison.InvariantCultureIgnoreCase) && !IsRunningInRemoteContext)
                {
                    ev.cancel = true;
                    _postPonedNavigation = navData;
                    _axBrowserCtrl.DocumentComplete += OnFirstDocumentComplete;
                    return;
                }
            }
            RegisterEventHandlers();
            OnBeforeNavigate2(sender, ev);
        }

        /// <summary>
        /// Swaps itself for the second-stage handler before navigating, so the DocumentComplete of
        /// about:blank reaches OnSecondDocumentComplete.
        /// </summary>
        private void OnFirstDocumentComplete(object sender, AxBrowserUtil.INativeBrowserEvents_DocumentCompleteEvent ev)
        {
            _axBrowserCtrl.DocumentComplete -= OnFirstDocumentComplete;
            _axBrowserCtrl.DocumentComplete += OnSecondDocumentComplete;
            Navigate("about:blank");
        }

        /// <summary>
        /// Hooks the last stage before replaying, so the replayed navigation's BeforeNavigate2
        /// reaches OnSecondBeforeNavigate2.
        /// </summary>
        private void OnSecondDocumentComplete(object sender, AxBrowserUtil.INativeBrowserEvents_DocumentCompleteEvent ev)
        {
            _axBrowserCtrl.DocumentComplete -= OnSecondDocumentComplete;
            _axBrowserCtrl.BeforeNavigate2 += OnSecondBeforeNavigate2;
            Navigate(_postPonedNavigation);
            _postPonedNavigation = null;
        }

        /// <summary>
        /// Unhooks itself before registering, so the full handlers are attached exactly once.
        /// </summary>
        private void OnSecondBeforeNavigate2(object sender, AxBrowserUtil.INativeBrowserEvents_BeforeNavigate2Event ev)
        {
            _axBrowserCtrl.BeforeNavigate2 -= OnSecondBeforeNavigate2;
            RegisterEventHandlers();
            OnBeforeNavigate2(sender, ev);
        }

        private void OnBeforeNavigate2(object sender, AxBrowserUtil.INativeBrowserEvents_BeforeNavigate2Event ev)
        {
            using (new Footprint<Ambits.Browser>(null, ", Url=", ev.uRL as string, ", TargetFrameName=", ev.targetFrameName as String, ", Leaving=", _leaving))
            {
                _activeBrowserControl = this;
                UpdateReadystate();
                // During a leave the navigation proceeds without NavigationStarting and cannot be
                // cancelled, so about:blank always loads.
                if (_leaving)
                {
                    return;
                }
                var isTopLevel = IsTopLevel(ev.pDisp);
                string url = ev.uRL as String;
                if (isTopLevel)
                {
                    _pendingtopLevelDocumentComplete = default(DateTime?);
                }
                IeNavigateData navData = new IeNavigateData
                {
                    Url = url,
                    Flags = ev.flags,
                    TargetFrameName = ev.targetFrameName as String,
                    PostData = (byte[])ev.postData
                };
                navData.AddHeaders(ev.headers as String);
                NavigationStartingEventArgs args = new NavigationStartingEventArgs(navData, isTopLevel, _hideNwbcInUserAgent);

                // Subscribers can cancel; with an AbortMessage the target navigates to "about:"
                // plus the message, top-level deferred via BeginInvoke until this event returns,
                // frames through late-bound Navigate2 on the frame's dispatch object.
                if (NavigationStarting != null)
                {
                    NavigationStarting(this, args);
                    ev.cancel = args.Cancel;
                    if (args.Cancel)
                    {
                        Log.Verbose($"Navigation to '{url}' cancelled!");
                        if (args.AbortMessage.IsSet())
                        {
                            var abortUrl = $"about:{args.AbortMessage}";
                            if (isTopLevel)
                            {
                                _axBrowserCtrl.BeginInvoke(
                                    new Action(() =>
                                    {
                                        Stop();
                                        Navigate(abortUrl);
                                    }));
                            }
                            else
                            {
                                ev.pDisp.GetType().InvokeMember("Navigate2", BindingFlags.InvokeMethod, null, ev.pDisp, new object[] { abortUrl });
                            }
                        }
                        else if (url != args.NavigationData.Url)
                        {
                            Log.Verbose($"Scheduling Navigation to '{args.NavigationData.Url}'.");
                            _scheduledNavigation = navData;
                        }
                    }
                }
                // For an accepted navigation: in remote context the user agent is reset to the
                // original, respecting the hide flag; the top-level URL is recorded; a pending
                // external object is applied. Frame navigations only set _isNavigatingInFrame,
                // which blocks default emulation-mode injection.
                if (!args.Cancel)
                {
                    _currentUrl = navData.Url;
                    if (isTopLevel)
                    {
                        if (IsRunningInRemoteContext)
                        {
                            _hideNwbcInUserAgent = args.HideNwbcInUseragent;
                            AdaptUserAgent(null);
                        }

                        _currentTopLevelUrl = _currentUrl;
                        _isNavigatingInFrame = false;

                        if (_pendingExternal != null)
                        {
                            _axBrowserCtrl.SetExternal(_pendingExternal);
                            Log<Ambits.Browser>.Verbose("Called AxNativeBrowser.SetExternal() with non-null param.");
                            _pendingExternal = null;
                        }
                    }
                    else
                    {
                        _isNavigatingInFrame = true;
                    }
                    // FindDialogThread only considers threads started after this time.
                    _navigationStarted = DateTime.Now;
                }
            }
        }

        private void OnDocumentComplete(object sender, AxBrowserUtil.INativeBrowserEvents_DocumentCompleteEvent ev)
        {
            var topLevel = IsTopLevel(ev.pDisp);
            var url = ev.uRL as string;
            using (new Footprint<Ambits.Browser>(null, ", Url=", url, ", TopLevel=", topLevel))
            {
                // Clearing the stamp first stops UpdateReadystate from synthesising a second
                // DocumentComplete for the same navigation.
                _pendingtopLevelDocumentComplete = default(DateTime?);
                HandleDocumentComplete(topLevel, url);
            }
        }

        /// <summary>
        /// True between DownloadBegin and DownloadComplete; read by Busy, TryLeavePage and the
        /// file-download tracking.
        /// </summary>
        private bool _downloading;

        private void HandleDocumentComplete(bool topLevel, string url)
        {
            using (new Footprint<Ambits.Browser>(null, ", Url=", url, ", TopLevel=", topLevel))
            {
                UpdateReadystate();
                if (topLevel && "about:blank".Equals(url, StringComparison.InvariantCultureIgnoreCase))
                {
                    // IE does not set the document title for blank pages.
                    DocumentTitle = url;
                }
                // Unsupported top-level schemes clear the debug document and raise no
                // DomContentLoaded.
                if (!IsProtocolSupported(url, topLevel))
                {
                    if (DebugTools != null)
                    {
                        DebugTools.NativeDocument = null;
                        DebugTools.InvalidateDocument();
                    }
                    return;
                }
                else
                {
                    var htmlDocument = _axBrowserCtrl.document as IHTMLDocument2;
                    if (htmlDocument != null)
                    {
                        if (htmlDocument.body == null && htmlDocument.readyState.Equals("loading", StringComparison.InvariantCultureIgnoreCase))
                        {
                            // Workaround browser issue: DocumentComplete will fire early, when the document body is not yet constructed.
                            Log<Ambits.Browser>.Verbose($"DocumentComplete event was fired while body is still loading. Will not propagate event to listeners.");
                        }
                        else
                        {
                            // Scroll sizes fall back to 0 when the body is missing or not an
                            // IHTMLElement2.
                            var scrollHeight = htmlDocument.body is IHTMLElement2 docBody ? docBody.scrollHeight : 0;
                            var scrollWidth = htmlDocument.body is IHTMLElement2 body ? body.scrollWidth : 0;
                            byte[] data = null;

                            string targetUrl = "";
                            if (url != null && url.Contains("?"))
                            {
                                var qmark = url.IndexOf("?", StringComparison.InvariantCulture);
                                targetUrl = url.Substring(0, qmark);
                            }
                            else
                            {
                                targetUrl = url;
                            }

                            Log<Ambits.Browser>.Verbose(
                                $"Check for cached postbody for urls: \ncachedurl: {_cachedPostData.Key}\n targetUrl: {targetUrl}");

                            // on GET fallback replay cached postbody if needed
                            if (topLevel && url != null && _cachedPostData.Key.IsSet() &&
                                targetUrl.Equals(_cachedPostData.Key))
                            {
                                data = _cachedPostData.Value;
                                Log<Ambits.Browser>.Verbose($"Postdata was set by cached postdata: {data}");
                                _cachedPostData = new KeyValuePair<string, byte[]>();
                                url = targetUrl;
                            }

                            DomContentLoaded?.Invoke(this, new DomContentLoadedEventArgs(url, topLevel, scrollHeight, scrollWidth, data));


                            if (topLevel && FaviconUrlChanged != null)
                            {
                                ScanDocumentForFavicon(url).ContinueWith(
                                    // Delay execution until update is invoked. This avoids blocking invoker for this update
                                    (favIconUrlTask =>
                                        FaviconUrlChanged?.Invoke(this, new WebResourceEventArgs(favIconUrlTask.Result, true))));
                            }
                            // Retries a zoom change that failed earlier, now that a document
                            // exists.
                            if (_browserZoomChangePending)
                            {
                                UpdateBrowserZoom();
                            }
                        }
                    }
                    // Debug tools get the new document only for top-level completions; frame
                    // completions leave the top-level document in place.
                    if (DebugTools != null && topLevel)
                    {
                        DebugTools.NativeDocument = _axBrowserCtrl.document;
                        DebugTools.InvalidateDocument();
                    }
                }
            }
        }

        /// <summary>
        /// A failed script fetch keeps the previous script object; in remote context the document
        /// moniker name is refreshed as well. Returns whether a script object is present.
        /// </summary>
        private bool MakeJavascriptObjectAvailable()
        {
            using (new Footprint<Ambits.Browser>())
            {
                try
                {
                    _javascriptObject = _axBrowserCtrl.GetScript();
                }
                catch (Exception)
                {
                }
                if (IsRunningInRemoteContext)
                {
                    try
                    {
                        if (_axBrowserCtrl.document != null)
                        {
                            _documentMonikerName = Native.GetMonikerNameForRemotableObject(_axBrowserCtrl.document);
                        }
                    }
                    catch (Exception e)
                    {
                        Log.LogException(e, "MakeJavascriptObjectAvailable");
                    }
                }
                return _javascriptObject != null;
            }
        }

        private void OnFileDownload(object sender, AxBrowserUtil.INativeBrowserEvents_FileDownloadEvent ev)
        {
            using (new Footprint<Ambits.Browser>(null, ", ActiveDocument=", ev.activeDocument))
            {
                UpdateReadystate();
                if (FileDownload == null)
                {
                    return;
                }
                // A download not shown in the browser raises FileDownload with progress 0 and can
                // be cancelled; otherwise its start time begins the polling in UpdateReadystate.
                if (!ev.activeDocument)
                {
                    var args = new FileDownloadEventArgs(_currentUrl, null, 0);
                    FileDownload(this, args);
                    if (args.Cancel)
                    {
                        ev.cancel = true;
                        return;
                    }
                    else
                    {
                        _fileDownLoadStarted = DateTime.Now;
                    }
                }
                else
                {
                    // A document opened in place while a download is tracked marks that download
                    // as opened in place, which finishes it on the next poll.
                    if (_fileDownLoadStarted != null)
                    {
                        _fileDownloadOpenedInplace = true;
                    }
                }
            }
        }

        private bool IsProtocolSupported(string url, bool topLevel)
        {
            // Unset URLs are never supported; frame URLs are always supported; top-level URLs only
            // with http:, https:, res: or about:.
            if (!url.IsSet())
            {
                return false;
            }

            return !topLevel || (url.StartsWith(Uri.UriSchemeHttp + ":", StringComparison.InvariantCultureIgnoreCase)
                || url.StartsWith(Uri.UriSchemeHttps + ":", StringComparison.InvariantCultureIgnoreCase)
                || url.StartsWith("res:", StringComparison.InvariantCultureIgnoreCase)
                || url.StartsWith("about:", StringComparison.InvariantCultureIgnoreCase));
        }

        private void OnNavigateComplete2(object sender, AxBrowserUtil.INativeBrowserEvents_NavigateComplete2Event ev)
        {
            using (new Footprint<Ambits.Browser>(null, ", Url=", ev.uRL as string))
            {
                // Completion of the about:blank leave navigation finishes the leave with true and
                // raises no navigation events.
                if (_leaving)
                {
                    _leaving = false;
                    Busy = false;
                    _leftCallback?.Invoke(true);
                    return;
                }
                else
                {
                    LocationUrl = _axBrowserCtrl.LocationURL;
                    var url = ev.uRL as string;
                    var topLevel = IsTopLevel(ev.pDisp);
                    if (topLevel)
                    {
                        // Starts the 500 ms fallback window for a missing top-level
                        // DocumentComplete.
                        _pendingtopLevelDocumentComplete = DateTime.Now;
                    }
                    if (!IsProtocolSupported(url, topLevel))
                    {
                        UpdateReadystate();
                        return;
                    }

                    // url is not null here, because IsProtocolSupported returned false for unset
                    // URLs above.
                    if (!url.Equals("about:blank", StringComparison.InvariantCultureIgnoreCase))
                    {
                        MakeJavascriptObjectAvailable();
                    }
                    UpdateReadystate();
                    NavigationCompleted?.Invoke(this, new WebResourceEventArgs(url, topLevel));
                }
            }
        }

        private void OnNavigateError(object sender, AxBrowserUtil.INativeBrowserEvents_NavigateErrorEvent ev)
        {
            using (new Footprint<Ambits.Browser>(null, ", Url=", ev.uRL.ToString()))
            {
                UpdateReadystate();
                // The status code of that HRESULT is reported as the string "UNKNOWN_PROTOCOL";
                // any other code is passed through unchanged.
                var status = (int)ev.statusCode == unchecked((int)0x800C000D)
                    ? "UNKNOWN_PROTOCOL" : ev.statusCode;
                NavigationFailed?.Invoke(this, new NavigationFailedEventArgs(ev.uRL.ToString(), IsTopLevel(ev.pDisp), status));
            }
        }

        private void OnDownloadBegin(object sender, System.EventArgs ev)
        {
            using (new Footprint<Ambits.Browser>())
            {
                _downloading = true;
            }
        }

        private void OnDownloadComplete(object sender, System.EventArgs ev)
        {
            using (new Footprint<Ambits.Browser>())
            {
                _downloading = false;
                // A leave deferred by TryLeavePage continues here as soon as the download ends,
                // before the 5-second timeout.
                if (_leavingWhileBusyRequested != null)
                {
                    LeavePageRegularly();
                }

                LocationUrl = _axBrowserCtrl.LocationURL;
                // Both settings are pushed to the native control after each download and only when
                // they differ.
                if (IgnoreScriptErrors != _axBrowserCtrl.IgnoreScriptErrors)
                {
                    _axBrowserCtrl.IgnoreScriptErrors = IgnoreScriptErrors;
                }
                if (EnableElementEvents != _axBrowserCtrl.EnableElementEvents)
                {
                    _axBrowserCtrl.EnableElementEvents = EnableElementEvents;
                }
            }
        }

        public override double DpiScaleFactor
        {
            get => _dpiScaleFactor;
            set
            {
                // A change raises OnPropertyChanged, which applies the new scale through
                // UpdateBrowserZoom.
                if (_dpiScaleFactor != value)
                {
                    _dpiScaleFactor = value;
                    OnPropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs("DpiScaleFactor"));
                }
            }
        }

        private bool _browserZoomChangePending;

        /// <summary>
        /// Native zoom is OpticalZoom times DpiScaleFactor, truncated: 100 at 1.25 gives 125. On
        /// failure the pending flag stays set and HandleDocumentComplete retries after the next
        /// document completes.
        /// </summary>
        private void UpdateBrowserZoom()
        {
            _browserZoomChangePending = true;
            try
            {
                _axBrowserCtrl.OpticalZoom = (int)(OpticalZoom * DpiScaleFactor);
                _browserZoomChangePending = false;
            }
            catch (Exception) { }
        }

        private void OnNewWindow3(object sender, AxBrowserUtil.INativeBrowserEvents_NewWindow3Event ev)
        {
            using (new Footprint<Ambits.Browser>(null, ", Url=", ev.bstrUrl, ", Context=", ev.bstrUrlContext, ", Flags=", ev.dwFlags))
            {
                UpdateReadystate();
                if (NewWindowRequested == null)
                {
                    return;
                }
                // Returns without setting ev.cancel, so the native control handles such a request
                // itself.
                if (ev.bstrUrl.IsSet() && ev.bstrUrl.StartsWith("javascript:void(0)"))
                {
                    // avoid creation of new RLWindow which would happen because the javascripts call window.open in order to
                    // start
                    // an anchor click as
                    // subsequent task triggered from event thrown already. This javascript snippet comes from the webdynpro
                    // runtime.
                    return;
                }
                var devWidth = 0;
                var devHeigth = 0;
                // Example: features "width=400,height=300" give devWidth 400 and devHeigth 300;
                // keys are compared case-sensitively after trimming, and the features are cleared
                // so they apply to one window only.
                if (_newWindowFeatures.IsSet())
                {
                    var features = _newWindowFeatures.Split(new Char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    foreach (var feature in features)
                    {
                        var entry = feature.Split(new Char[] { '=' }, StringSplitOptions.RemoveEmptyEntries);
                        if (entry.Length == 2)
                        {
                            if (entry[0].Trim().Equals("width"))
                            {
                                int.TryParse(entry[1].Trim(), out devWidth);
                            }
                            else if (entry[0].Trim().Equals("height"))
                            {
                                int.TryParse(entry[1].Trim(), out devHeigth);
                            }
                        }
                    }
                    _newWindowFeatures = null;
                }

                // Forcewindow and Suggestwindow are passed as separate flags from dwFlags.
                var eventArgs = new NewWindowRequestedEventArgs(ev.bstrUrl, ev.dwFlags.IsFlagSet(NewWindow3Flags.Forcewindow),
                    ev.bstrUrlContext, ev.dwFlags.IsFlagSet(NewWindow3Flags.Suggestwindow), devHeigth, devWidth, false, false);
                NewWindowRequested(this, eventArgs);
                ev.cancel = eventArgs.Cancel;

                // Handing the new control's Application back through ppDisp makes the native
                // control open the popup inside that control; failures are logged and the native
                // control proceeds without ppDisp set.
                if (eventArgs.NewWebBrowserCtrl != null)
                {
                    try
                    {
                        if (eventArgs.NewWebBrowserCtrl is IWebBrowserCtrl)
                            ev.ppDisp = ((AxBrowserUtil.AxNativeBrowser)eventArgs.NewWebBrowserCtrl.Control).Application;
                        else
                        {
                            var type = eventArgs.NewWebBrowserCtrl.Control.GetType();
                            ev.ppDisp = type.InvokeMember("Application", BindingFlags.GetProperty, null, eventArgs.NewWebBrowserCtrl.Control, new object[] { });
                        }
                    }
                    catch (Exception e)
                    {
                        Log.LogException(e, "NewWindowRequested: Get Application object of new window");
                    }
                }
            }
        }
        /// <summary>
        /// Bit values of the NewWindow3 dwFlags; this code reads Forcewindow and Suggestwindow.
        /// </summary>
        [Flags]
        enum NewWindow3Flags
        {
            Unloading = 0x00000001,
            Userinited = 0x00000002,
            First = 0x00000004,
            Overridekey = 0x00000008,
            Showhelp = 0x00000010,
            Htmldialog = 0x00000020,
            Fromdialogchild = 0x00000040,
            Userrequested = 0x00000080,
            Userallowed = 0x00000100,
            Forcewindow = 0x00010000,
            Forcetab = 0x00020000,
            Suggestwindow = 0x00040000,
            Suggesttab = 0x00080000,
            Inactivetab = 0x00100000
        }

        /// <summary>
        /// The debug document and JavascriptError subscribers are notified before logging;
        /// IgnoreScriptErrors only changes the log level.
        /// </summary>
        private void OnScriptError(object sender, AxBrowserUtil.INativeBrowserEvents_OnScriptErrorEvent ev)
        {
            if (DebugTools?.Document is IeHtmlDocument document)
            {
                document.OnScriptError(sender, ev);
            }
            JavascriptError?.Invoke(new ScriptErrorMessage(ev.pVal).ToString());
            using (new Footprint<Ambits.Browser>())
            {
                var msgBuilder = new StringBuilder();
                var isValue = false;
                // pVal alternates names and values: ["line", 3, "msg", "x"] builds "line=3, msg=x,
                // ".
                foreach (var o in ev.pVal)
                {
                    msgBuilder.Append(o);
                    msgBuilder.Append(isValue ? ", " : "=");
                    isValue = !isValue;
                }
                if (!IgnoreScriptErrors)
                {
                    Log<Ambits.Browser>.Error("ScriptError: ", msgBuilder);
                }
                else
                {
                    Log<Ambits.Browser>.Verbose("ScriptError: ", msgBuilder);
                }
            }
        }

        private void OnSetSecureLockIcon(object sender, AxBrowserUtil.INativeBrowserEvents_SetSecureLockIconEvent ev)
        {
            using (new Footprint<Ambits.Browser>())
            {
                UpdateReadystate();

                // Values not defined in SecurityEncryptionLevel leave SecurityLevel unchanged.
                if (Enum.IsDefined(typeof(SecurityEncryptionLevel), ev.secureLockIcon))
                {
                    SecurityLevel = (SecurityEncryptionLevel)ev.secureLockIcon;
                }
            }
        }

        private void OnTitleChange(object sender, AxBrowserUtil.INativeBrowserEvents_TitleChangeEvent ev)
        {
            using (new Footprint<Ambits.Browser>(null, ", Title=", ev.text))
            {
                UpdateReadystate();
                if (!"about:blank".Equals(ev.text)) // Avoid overwrite of title in case of rendering without being
                                                    // started yet.
                {
                    DocumentTitle = ev.text;
                }
            }
        }

        private void OnUserZoomChanged(object sender, EventArgs eventArgs)
        {
            using (new Footprint<Ambits.Browser>())
            {
                // Inverse of UpdateBrowserZoom, truncated: native 125 at 1.25 gives 100; at 1.5,
                // OpticalZoom 33 is set as 49 and read back as 32.
                OpticalZoom = (int)(_axBrowserCtrl.OpticalZoom / DpiScaleFactor);
            }
        }

        private void OnUserRefresh(object sender, EventArgs args)
        {
            using (new Footprint<Ambits.Browser>())
            {
                UpdateReadystate();
                UserRefresh?.Invoke(this, new RefreshEventArgs());
            }
        }

        private void OnUserRefreshCompletely(object sender, EventArgs args)
        {
            using (new Footprint<Ambits.Browser>())
            {
                UpdateReadystate();
                // A complete refresh is reported with the flag set in RefreshEventArgs.
                UserRefresh?.Invoke(this, new RefreshEventArgs(true));
            }
        }

        private void OnUserNewWindow(object sender, EventArgs args)
        {
            using (new Footprint<Ambits.Browser>())
            {
                UpdateReadystate();
                UserNewWindow?.Invoke(this, new EventArgs());
            }
        }

        private void OnWindowClosing(object sender, AxBrowserUtil.INativeBrowserEvents_WindowClosingEvent ev)
        {
            using (new Footprint<Ambits.Browser>())
            {
                UpdateReadystate();
                // Without a subscriber the window closes; otherwise the subscriber's Cancel
                // decides.
                if (Closing == null)
                {
                    return;
                }
                var args = new CancellableEventArgs();
                Closing(this, args);
                ev.cancel = args.Cancel;
            }
        }

        #endregion Web browser events

        /// <summary>
        /// Starts at 1, so zoom equals OpticalZoom until a scale factor is set.
        /// </summary>
        private double _dpiScaleFactor = 1;

        public override bool DisplaySearchBar => false;

        public override List<SearchFeatures> SearchFeatures => null;

        public override event EventHandler<ISearchMatchCountEventArgs> MatchCountChanged;
        public override event EventHandler<ISearchSelectionChangedEventArgs> SelectionChanged;

        public override void Find(string searchText, List<MatchOptions> matchOptions, bool forward, bool findNext)
        {
        }

        public override void StopFinding()
        {
        }
        #endregion Methods

        #region Emulation support

        private string _emulationMode;
        public string EmulationMode
        {
            get => _emulationMode;
            set
            {
                _emulationMode = value;
                // In remote context any mode except "none" rewrites the user agent; outside remote
                // context the mode is only stored.
                if (IsRunningInRemoteContext && value != "none")
                {
                    AdaptUserAgent(value);
                }
            }
        }

        private string _defaultEmulationMode;

        /// <summary>
        /// Used by HttpInterceptorEmulationModeMissing; null disables injection of a default mode.
        /// </summary>
        public void SetDefaultEmulationMode(string mode)
        {
            _defaultEmulationMode = mode;
        }
        #endregion

        private Dictionary<string, IWindowStub> _referencedWindows = new Dictionary<string, IWindowStub>();
        /// <summary>
        /// Static, shared by all controls: maps target frame names to the control that claimed them
        /// in OnFirstBeforeNavigate2; Dispose removes a name only while it still maps to the
        /// disposing control.
        /// </summary>
        private static Dictionary<string, IWebBrowserCtrl> _namedFrames = new Dictionary<string, IWebBrowserCtrl>();

        /// <summary>
        /// Navigation held back by OnFirstBeforeNavigate2 and replayed by OnSecondDocumentComplete.
        /// </summary>
        private NavigateData _postPonedNavigation;
        /// <summary>
        /// Set when a NavigationStarting subscriber redirected a navigation; started and cleared by
        /// UpdateReadystate once ReadyState is Complete.
        /// </summary>
        private NavigateData _scheduledNavigation;
        private string _frameName;
        private string _currentUrl;
        private string _currentTopLevelUrl;
        private bool _isNavigatingInFrame;
        private DateTime? _navigationStarted;
        private DateTime? _fileDownLoadStarted;
        private bool _fileDownloadOpenedInplace;
        /// <summary>
        /// Time of the last top-level NavigateComplete2 still awaiting DocumentComplete; null when
        /// none is pending.
        /// </summary>
        private DateTime? _pendingtopLevelDocumentComplete;
        public Dictionary<string, IWindowStub> ReferencedWindows => _referencedWindows;

        public string WindowName { get; set; }

        /// <summary>
        /// Path(server) of window.opener
        /// </summary>
        public string OpenerName { get; set; }

        public void PostMessage(string message, string targetOrigin, string origin, string sourceWindowId, string targetWindowId)
        {

        }

        public void ExecuteWindowMethod(string method, string windowName)
        {


        }

        public void SetLocationUrl(string url, bool noHistory, string windowName)
        {

        }

        /**
         * Location changed in a window opened by the currend window via window.open
         */
        public void OnLocationChanged(string newLocationUrl, string windowName)
        {
        }

        /// <summary>
        /// Window has been closed in which context the current window was opened via window.open.
        /// </summary>
        /// <param name="windowName">Name of the closed window</param>
        public void OnWindowClosed(string windowName)
        {

        }

        public event EventHandler<IPopupResizeEventArgs> PopupResize;

    }

}
