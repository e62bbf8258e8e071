using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.canvas.browser;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.httpruntime.login.api;
using dramevel.nw.nwbc.httpruntime.login.backend;
using dramevel.nw.nwbc.httpruntime.login.data;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.remoting.implementation;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.cookiestore;
using dramevel.nw.nwbc.util.trace;
using ConnectionType = dramevel.nw.nwbc.model.api.runtime.ConnectionType;
using System;
using System.Drawing;
using System.Net;
using System.Reflection;
using System.Security;
using System.Security.Authentication;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Windows.Forms.Integration;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.translation.api;
using Ambits = dramevel.nw.nwbc.util.trace.Ambits;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    ///     Control for LogonscreenDialog.
    ///     It displays the logon page of the SAP server.
    /// </summary>
    public class LoginControl : Control, ILoginControl, ILogin
    {
        private IWebBrowserCtrl _browserCtrl;
        private static readonly string[] LOGON_COMPLETION_INDICATORS = new string[] {  "{DALRUNTIME}",
                                                                                       "TicketIssuerResponse" };

        private ILoginData _loginData;
        private const string CanvasDescription = "[Login Control]";
        private const string MYSSOCNTL = "/sap/public/myssocntl";

        private bool _logonPageShowing;
        private static string _getScrollSizeScript =
            @"(function() { return """" +
 Math.max(document.body.scrollWidth, document.documentElement.scrollWidth,
          document.body.offsetWidth, document.documentElement.offsetWidth,
          document.body.clientWidth, document.documentElement.clientWidth) + ',' +
 Math.max(document.body.scrollHeight, document.documentElement.scrollHeight,
          document.body.offsetHeight, document.documentElement.offsetHeight,
          document.body.clientHeight, document.documentElement.clientHeight)})()";

        public bool Visible 
        {
            get { return base.Visible; }
            set { base.Visible = value; }
        }

        #region ILoginControl events

        public event EventHandler OnLoginReadyToUse;
        public event EventHandler OnLoggedIn;
        public event EventHandler OnLoginProcessStarted;
        public event LoginCanceledEventHandler OnLoginCancelled;
        public event EventHandler<IWebResourceEventArgs> LoginPageLoaded;
        public event EventHandler<INavigationStartingEventArgs> LoginDataSubmitted;
        public event EventHandler<IWebResourceEventArgs> LoginNavigate;

        #endregion

        #region ILoginControl

        public void CreateBrowser()
        {
            using (new Footprint())
            {
                _loginData = new LoginData();

                _browserCtrl = BrowserFactory.Instance.CreateBrowser(
                    (BrowserType)NwbcConfig.INSTANCE.GetSingleProperty(CfgEnums.eCUST_CLIENT_BROWSER).Value);

                var browserControl = ((IControlWrapper)_browserCtrl).Control;

                var formsControl = browserControl as Control;
                if (formsControl != null)
                {
                    formsControl.Dock = DockStyle.Fill;
                    formsControl.Enabled = true;
                    formsControl.Location = new Point(0, 0);
                    formsControl.Margin = new Padding(0);
                    formsControl.TabIndex = 0;
                    Controls.Add(formsControl);
                    // force lazy creation of windows handle control should use
                    // KB-2970140
                    formsControl.CreateControl();
                }
                else
                {
                    var uiControl = browserControl as System.Windows.UIElement;
                    if (uiControl != null)
                    {
                        var host = new ElementHost();
                        host.Dock = DockStyle.Fill;
                        host.Enabled = true;
                        host.Location = new Point(0, 0);
                        host.Margin = new Padding(0);
                        host.TabIndex = 0;
                        Controls.Add(host);
                        host.Child = uiControl;

                        host.CreateControl();
                    }
                }
               

                _browserCtrl.IgnoreScriptErrors = !CanvasContainerBase.ShowJavascriptErrorPopups.Value;
                _browserCtrl.NavigationCompleted += OnLogonNavigated;
                _browserCtrl.DomContentLoaded += OnLogonPageLoaded;
                _browserCtrl.NavigationFailed += OnLogonNavigateError;
                _browserCtrl.NavigationStarting += OnLogonNavigationStarting;
                _browserCtrl.BasicAuthenticationRequested += OnBasicAuthenticationRequested;
                _browserCtrl.InstanceCrashed += OnInstanceCrashed;

                if (_browserCtrl is IRemoteInputGestureTransmitter transmitter)
                {
                    transmitter.RemoteInputGesture += OnRemoteInputGesture;
                }

                NWBCCommands.OpenBrowserDevToolsCommand.Executed += OnBrowserDevToolsCommandExecuted;
                // The control stays hidden until the first real logon page has loaded.
                Visible = false;
                // Cookies set during logon are held in a transaction. It is committed on success
                // and discarded on a crash, a setup error or a navigation failure.
                CookieHandler.Instance.OpenTransaction(); 
                OnLoginReadyToUse?.Invoke(this, new EventArgs());
            }
        }

        private void OnInstanceCrashed(object sender, EventArgs e)
        {
            CookieHandler.Instance.DiscardTransaction();
            OnLoginCancelled?.Invoke(this,
                new LoginCanceledEventArgs(Translation.Get(NwbcTextID.SH_APP_BROWSER_CRASH_TITLE)));
        }

        private void OnRemoteInputGesture(object sender, InputGestureEventArgs e)
        {
            var command = NWBCCommands.FindCommand(e.InputGesture);
            if (command != null)
            {
                e.Handled = true;
                UI.Thread.BeginRun(delegate { command.ExecuteExt(null, null); });
            }
        }

        internal static void OnBasicAuthenticationRequested(object sender, IBasicAuthenticationRequestedEventArgs e)
        {
            using (new Footprint())
            {
                var ldataConfirmed = false;
                string luser = null;
                SecureString lpassword = null;
                
                // The dialog runs synchronously on the UI thread, and the locals are written back
                // from inside the delegate. They are only read after Run returns, so the event
                // args get the values the user confirmed. Cancel is set when the dialog was not
                // confirmed.
                UI.Thread.Run(delegate
                {
                    var userpassDialog = new UserPasswordPopUp();
                    userpassDialog.SetWindowTitle(Translation.Get(NwbcTextID.SH_SECURITY_WARNING), true);
                    userpassDialog.Owner = ShellWindow.LastUsedShellWindow;
                    userpassDialog.User = luser;
                    userpassDialog.Password = lpassword;
                    userpassDialog.ShowDialog();

                    ldataConfirmed = userpassDialog.IsConfirmed;
                    luser = userpassDialog.User;
                    lpassword = userpassDialog.Password;
                });

                e.Cancel = !ldataConfirmed;
                e.User = luser;
                e.Password = lpassword;
            }
        }

        public void DestroyBrowser()
        {
            using (new Footprint())
            {
                _browserCtrl.NavigationCompleted -= OnLogonNavigated;
                _browserCtrl.DomContentLoaded -= OnLogonPageLoaded;
                _browserCtrl.NavigationFailed -= OnLogonNavigateError;
                _browserCtrl.NavigationStarting -= OnLogonNavigationStarting;
                _browserCtrl.BasicAuthenticationRequested -= OnBasicAuthenticationRequested;
                _browserCtrl.InstanceCrashed -= OnInstanceCrashed;

                if (_browserCtrl is IRemoteInputGestureTransmitter transmitter)
                {
                    transmitter.RemoteInputGesture -= OnRemoteInputGesture;
                }

                NWBCCommands.OpenBrowserDevToolsCommand.Executed -= OnBrowserDevToolsCommandExecuted;

                // The events above are detached without a null check, so DestroyBrowser must not
                // be called before CreateBrowser or called twice.
                _browserCtrl?.Dispose();
                _browserCtrl = null;
                Controls.Clear();
            }
        }

        private void OnBrowserDevToolsCommandExecuted(object sender, EventArgs e)
        {
            if (_browserCtrl.DebugTools != null)
            {
                ((BrowserDevToolsCanvas)SapBrowserCanvas2.DevToolsPopup._canvas.Children[1]).DebugTools = _browserCtrl.DebugTools;

                if (!SapBrowserCanvas2.DevToolsPopup.IsVisible)
                {
                    SapBrowserCanvas2.DevToolsPopup.Show();
                }
                else
                {
                    SapBrowserCanvas2.DevToolsPopup.Activate();
                }
            }
            else
            {
                // With no debug tools present yet, the browser is registered as the owner so the
                // dev tools can be attached to it later.
                SapBrowserCanvas2.DevToolsOwner = _browserCtrl;
            }
        }

        public void Logon(ILoginData loginData)
        {
            using (new Footprint())
            {
                // Logon only runs on the UI thread, because it drives the browser and raises
                // events directly.
                if (!UI.Thread.IsSameThread())
                {
                    Log.Error("Login.Logon => Logon must be called from UI thread");
                    throw new ThreadStateException("Logon must be called from UI thread!");
                }
                
                // Passing null keeps the data from an earlier call, or the empty data made in
                // CreateBrowser.
                if (loginData != null)
                {
                    _loginData = loginData;
                }
                
                TriggerLogon();
            }
        }

        private void TriggerLogon()
        {
            using (new Footprint())
            {
                try
                {
                    if (!_loginData.ConnectionUrl.IsSet())
                    {
                        Log.Warn("Login.TriggerLogon => Connection Url is not set");
                        throw new LogonUnsuccessfulException(_loginData.Connection, LogonState.ConnectionUnreachable,
                            Translation.Get(NwbcTextID.SH_LOGON_FAILED_NO_URL));
                    }

                    if (!Uri.IsWellFormedUriString(_loginData.ConnectionUrl, UriKind.Absolute))
                    {
                        Log.Warn("Login.TriggerLogon => Connection Url is not well formed");
                        throw new LogonUnsuccessfulException(_loginData.Connection, LogonState.ConnectionUnreachable,
                            Translation.Get(NwbcTextID.SH_LOGON_FAILED_INVALID_URL, _loginData.ConnectionUrl));
                    }

                    // Reset property that is used to detect if the
                    // logon page is currently displayed (we only want to
                    // process navigation data if this is the case).
                    _logonPageShowing = false;
                    OnLoginProcessStarted?.Invoke(this, new EventArgs());

                    /* Now trigger logon by navigating to remote system */
                    if (!_loginData.ConnectionUrl.EndsWith("/"))
                    {
                        _loginData.ConnectionUrl += "/";
                    }
                    _loginData.LogonUrl = _loginData.ConnectionUrl +  "TicketIssuer";

                    /* Disable logon via SNC for ABAP connections */
                    if (_loginData.Connection is HttpConnection &&
                        ((HttpConnection)_loginData.Connection).SncNoSso &&
                        ((HttpConnection)_loginData.Connection).SsoParameter.IsSet())
                    {
                        var logonUrl = _loginData.LogonUrl;
                        RuntimeUtil.AddUrlParameter(ref logonUrl,
                            ((HttpConnection)_loginData.Connection).SsoParameter);
                        _loginData.LogonUrl = logonUrl;
                    }

                    if (_loginData.Connection.Type.Equals(ConnectionType.GUI))
                    {
                        var logonUrl = _loginData.LogonUrl;
                        RuntimeUtil.AddUrlParameter(
                            ref logonUrl,
                            "required_abap_runtime_version=3.1.0&");
                        _loginData.LogonUrl = logonUrl;

                        // SNW only http client: Userinfo only needed by SAPUI5, SNW only client benefits from CA logic
                        _loginData.LogonUrl += HttpConnection.AppendClientInfoToUrl();
                    }

                    // ACC replacements
                    _loginData.LogonUrl = URLTools.PrepareUrlForAcc(_loginData.LogonUrl, CanvasAppType.None,
                        _loginData.Connection);

                    var logonUrl2 = _loginData.LogonUrl;
                    // A random value forces each logon request to bypass caches. It is added or
                    // replaced, so calling TriggerLogon again does not stack more copies of it.
                    RuntimeUtil.AddOrReplaceUrlParameter(ref logonUrl2, "NWBC_avoidCache",
                        SystemUtil.RandomValue().ToString());
                    _loginData.LogonUrl = logonUrl2;

                    var backend = BackendSpecifics.Get(_loginData.Connection.Type);
                    if (backend == null)
                        throw new NotSupportedException("Connection type '" + _loginData.Connection.Type +
                                                        "' not supported");

                    var query = backend.UrlQueryArguments;
                    var suffix = "";
                    var logUrlSuffix = "";

                    // add logon data
                    suffix += query.User(_loginData.LoginUser);
                    suffix += query.Client(_loginData.Client);
                    suffix += query.Language(_loginData.LoginLanguage);

                    // add password
                    if (_loginData.LoginUser.IsSet())
                    {
                        if (CommandLineOptions.Password.IsSet())
                        {
                            // logUrlSuffix holds the same query with the password masked, for
                            // tracing. It stays empty when no command-line password is given, and
                            // in that case the logged URL leaves out user, client and language
                            // altogether.
                            logUrlSuffix = suffix + query.Password("***");
                            suffix += query.Password(CommandLineOptions.Password.AsString());
                        }

                        //: unescape user name, because it is escaped twice due to
                        // two connection codepaths
                        //: to abap and java
                        _loginData.LoginUser = _loginData.LoginUser.IsSet()
                            ? Uri.UnescapeDataString(_loginData.LoginUser)
                            : "";
                    }

                    // The URL is captured for logging before the real suffix is added, so the
                    // plain password never reaches the trace.
                    var logUrlPart = _loginData.LogonUrl + logUrlSuffix;
                    _loginData.LogonUrl += suffix;

                    if (!_loginData.ReentranceTicket.IsSet())
                    {
                        _browserCtrl.Navigate(_loginData.LogonUrl);
                        Log<Ambits.Browser>.Verbose("Login.Trigger => Navigate to url = " + logUrlPart);
                    }
                    else
                    {
                        Log.Verbose("sap-nwbc URL contains a reentrance ticket " +
                                    _loginData.ReentranceTicket.SecureCookieString() +
                                    " => This needs to be handled with a special service call !!!");

                        var reentTicketFeatureSupported =
                            NwbcConfiguration.Instance.GetSinglePropertyValue<bool?>(CfgEnums
                                .PROXY_SETTING__NWBC_USAGE_OF_REENTRANCE_TICKET_SUPPORTED);
                        // If the setting is absent (null), the reentrance ticket is not used and
                        // the logon URL is opened directly.
                        if (reentTicketFeatureSupported != null)
                        {
                            var supportReentranceTicket = reentTicketFeatureSupported.Value;
                            Log.Verbose("By registry value the usage of reentrance ticket in external start URL is " +
                                        (supportReentranceTicket ? "allowed" : "disabled"));
                            if (supportReentranceTicket)
                            {
                                HandleReentranceTicket(backend);
                            }
                            else
                            {
                                _browserCtrl.Navigate(_loginData.LogonUrl);
                                Log<Ambits.Browser>.Verbose("Login.Trigger => Navigate to url = " + logUrlPart);
                            }
                        }
                        else
                        {
                            _browserCtrl.Navigate(_loginData.LogonUrl);
                            Log<Ambits.Browser>.Verbose("Login.Trigger => Navigate to url = " + logUrlPart);
                        }
                    }
                }
                catch (Exception ex)
                {
                    Log.LogException(ex, "Failed to initialize Logon page.");
                    CookieHandler.Instance.DiscardTransaction();
                    OnLoginCancelled?.Invoke(this, new LoginCanceledEventArgs(ex.Message));
                }
            }
        }

        private void HandleReentranceTicket(BackendSpecifics backend)
        {
            using (new Footprint())
            {
                var navigateData = new NavigateData();
                // The SSO header value is the client followed directly by the ticket. The redirect
                // header carries the full logon URL, so the SSO service can forward to it after it
                // has checked the ticket.
                navigateData.Headers.Add(backend.MySapSso, _loginData.Client + _loginData.ReentranceTicket);
                navigateData.Headers.Add(backend.MySapRed, _loginData.LogonUrl);

                var uri = new Uri(_loginData.ConnectionUrl);
                var url = uri.GetLeftPart(UriPartial.Authority);
                url += MYSSOCNTL + "?" + backend.UrlQueryArguments.Client(_loginData.Client);

                navigateData.Url = url;

                _browserCtrl.Navigate(navigateData);
                Log<Ambits.Browser>.Verbose("Call special service: Login.Trigger => Navigate to url = " + url);
            }
        }

        /// <summary>
        ///     Check if logon was successful and set redirected logon page url.
        ///     Analyzes the page content to determine logon success.
        ///     If a custom logon html template was maintained logon is supposed to be successful only if the OK button of the standard
        ///     logon page was pressed. (But we can test only if TicketIssuer.jsp is called).
        /// </summary>
        private async void OnLogonPageLoaded(object sender, IWebResourceEventArgs e)
        {
            using (new Footprint(null, "sender=", sender, " URL=", e.Url))
            {
                // Blank or unset locations come from the browser's own start-up loads and must not
                // count as a logon page or a completed logon.
                if (!_browserCtrl.LocationUrl.IsSet() || _browserCtrl.LocationUrl.ToLower() == "about:blank")
                    return;

                var document = await _browserCtrl.GetDocumentTextAsync();
                /* Test if logon was successful (= remote call returned) */
                if (IsLogonComplete(document)) // do not check URL anymore, always call redirect b/c of custom logon page templates
                {
                    _loginData.AbapRuntimeVersion = ParseRuntimeVersionFromTicketIssuer(document);
                    _loginData.IsAccessibilityMode = ParseAccModeFromTicketIssuer(document);

                    /* Instead of checking the "locationUrl" directly, re-authentication in the meantime (eg. if user has changed the password) should be supported. 
                     * Because of different SSO cookies, the server might decide to redirect to other URL. Thus overwrite "redirectedLoginUrl" after each successful
                     * logon and keep the final "locationUrl". */
                    _loginData.RedirectedLoginUrl = _browserCtrl.LocationUrl;

                    // These two handlers are detached after success, so later page loads in the
                    // same browser cannot fire success or cancellation a second time.
                    _browserCtrl.DomContentLoaded -= OnLogonPageLoaded;
                    _browserCtrl.NavigationFailed -= OnLogonNavigateError;

                    LogonSucceeded();
                }
                else
                {
                    // Set our custom window title as defined by the custom
                    // profile page.
                    PimpDocumentTitle();

                    /* We show the login page again! We need to make sure that
                    * it is visible and listen for any navigation events on it so that
                    * we can determine when the user submits the Logon page. */
                    Visible = true;
                    // This arms OnLogonNavigationStarting, so the next navigation is treated as
                    // the user submitting the form.
                    _logonPageShowing = true;

                    _browserCtrl.OpticalZoom = SapBrowserCanvas2.DefaultZoom;

                    LoginPageLoaded?.Invoke(sender, e);

                    CommMessageRecorder.Instance.OnBrowserDocumentLoaded(sender, e, document, CanvasDescription);
                }
            }
        }

        private void OnLogonNavigationStarting(object sender, INavigationStartingEventArgs e)
        {
            using (new Footprint(null, "URL=", e.NavigationData.Url, " TargetFrameName=",
                e.NavigationData.TargetFrameName, " PostData=", e.NavigationData.PostData != null ? "***" : null,
                " Headers=", e.NavigationData.HeaderString, " Cancel=", e.Cancel))
            {
                // The control hides on every navigation and is shown again only when a non-final
                // page finishes loading, so the user never sees intermediate redirect pages.
                Visible = false;

                // Post data is only read for the first navigation after the logon page was shown.
                // The flag is cleared at once, so later navigations from the same page (redirects,
                // the ticket call) do not overwrite the user, client or language taken from the
                // form.
                if (_logonPageShowing)
                {
                    _logonPageShowing = false;

                    LoginDataSubmitted?.Invoke(sender, e);

                    if (e.NavigationData.PostData == null)
                    {
                        return;
                    }

                    // Each byte is widened to one char, so this is a Latin-1 style reading with no
                    // URL decoding. Multi-byte UTF-8 values come out as several chars, and
                    // percent-escapes stay as they are in the field values.
                    var bytes = e.NavigationData.PostData;
                    var chars = new char[bytes.Length];
                    for (var i = 0; i < bytes.Length; i++)
                    {
                        chars[i] = (char)bytes[i];
                    }
                    var postString = new string(chars);

                    var user = false;
                    var client = false;
                    var language = false;
                    var basicAuth = false;
                    var fields = postString.Split('&');
                    var backend = BackendSpecifics.Get(_loginData.Connection.Type);
                    if (backend == null)
                        return;

                    //  JAVA: Additionally, the j_user_domain gets sent, but is an entirely separate parameter.
                    var username = backend.GetFormField(fields, backend.UserField, ref user);
                    var clientField = backend.GetFormField(fields, backend.ClientField, ref client);
                    var languageField = backend.GetFormField(fields, backend.LanguageField, ref language);
                    var basicAuthField = backend.GetFormField(fields, backend.BasicAuthField, ref basicAuth);

                    // A basic-authentication form field of "X" wins over a submitted user name.
                    // The user is cleared so the name entered in the credentials popup is used
                    // instead.
                    if (basicAuth && basicAuthField == "X")
                    {
                        _loginData.LoginUser = null;
                        _loginData.IsBasicAuthentification = true;
                        Log.Debug("Login is using Basic Authentification => reset user to null");
                    }
                    else if (user)
                    {
                        _loginData.LoginUser = username;
                        _loginData.IsBasicAuthentification = false;
                    }
                    if (client)
                    {
                        _loginData.Client = clientField;
                    }
                    if (language)
                    {
                        _loginData.LoginLanguage = languageField;
                    }
                }
                CommMessageRecorder.Instance.OnBrowserNavigationStarting(sender, e, CanvasDescription);
            }
        }


        /// <summary>
        ///     Error handler for Login navigation -> if there's a 401 "denied" response on our login page, we didn't log on
        ///     properly.
        ///     This is most likely due to bad credentials that the user tried to enter.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private async void OnLogonNavigateError(object sender, INavigationFailedEventArgs e)
        {
            // The WebBrowser control fires this event before any user entered any wrong data. 
            // JAVA STACK: Additionally the test for re-authentication worked with this fix so that the error is not necessary anymore. (Test scenario: login with wrong data).
            if (e.StatusCode != null && (HttpStatusCode)e.StatusCode == HttpStatusCode.Unauthorized)
            {
                Log<Ambits.Browser>.Warn("Ignored NavigateError event with statusCode = 401.");
                return;
            }

            using (new Footprint(null, "URL=", e.Url))
            {
                Visible = false;

                Log<Ambits.Browser>.Error("Login.OnLogonNavigateError => StatusCode =  " + e.StatusCode);
                // Only a failure of the logon URL itself cancels the logon. Failures of
                // sub-resources or other pages are logged and then dropped. The stored LogonUrl is
                // run through the same ACC preparation again so it can be compared with the URL
                // the browser reports.
                if (e.Url != null &&
                    BcUtility.CompareUrls(URLTools.PrepareUrlForAcc(_loginData.LogonUrl, CanvasAppType.None,
                            _loginData.Connection),
                        e.Url))
                {
                    var status = "" + e.StatusCode;

                    // This code is checked before the cast to HttpStatusCode, because it is not an
                    // HTTP status and has no readable text of its own.
                    if (e.StatusCode is int i && (int)e.StatusCode == HttpStatusCodes.INET_E_RESOURCE_NOT_FOUND)
                    {
                        status = "The server or proxy was not found. " + Environment.NewLine +
                                 "The error code is INET_E_RESOURCE_NOT_FOUND";
                        Log<Ambits.Browser>.Error("HTTP error: " + status);
                    }
                    else
                    {
                        try
                        {
                            status = ToString((HttpStatusCode)e.StatusCode);
                        }
                        catch (Exception ex)
                        {
                            Log.LogException(ex, "Failed to convert HTTP status code to human readable text: " +
                                                 e.StatusCode);
                        }

                        try
                        {
                            var missingResponse = await _browserCtrl.GetDocumentTextAsync();
                            // The Server could not be reached at all.
                            // In this case the document must not be parsed,
                            // because it is only empty and parsing would produce
                            // an exception.
                            Log.Error("HTTP error: ", status, Environment.NewLine, missingResponse);
                        }
                        catch (Exception ex)
                        {
                            Log.Warn("Failed to get current document: ", ex.Message);
                        }
                    }

                    CookieHandler.Instance.DiscardTransaction();
                    OnLoginCancelled?.Invoke(this, new LoginCanceledEventArgs(status));
                }
            }
        }

        /// <summary>
        /// Provides a human readable text for the given HTTP status code.
        ///
        /// The returned text is locale dependent and produced by the .Net framework.
        /// This method uses reflection on a protected/non public field as no other method is given
        /// for accessing the same string. Hopefully Microsoft will provide a public method for accessing
        /// the mapped text/code combined string in the future.
        /// </summary>
        private static string ToString(HttpStatusCode code)
        {
            var netResAssembly = code.GetType().Assembly;
            var netResType = netResAssembly.GetType("System.Net.NetRes");
            var netResMethod = netResType.GetMethod("GetWebStatusCodeString",
                BindingFlags.Public | BindingFlags.Static, null,
                new Type[] { typeof(HttpStatusCode), typeof(string) },
                null);
            var check = netResMethod.Invoke(null, new object[] { code, "" });
            return check.ToString();
        }

        /// <summary>
        ///     Called while navigating the Logon Control.
        ///     Forwards the completed navigation to the listeners of <see cref="LoginNavigate"/>.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnLogonNavigated(object sender, IWebResourceEventArgs e)
        {
            using (new Footprint(null, "sender=", sender, " URL=", e.Url))
            {
                LoginNavigate?.Invoke(sender, e);
            }
            CommMessageRecorder.Instance.OnBrowserNavigationCompleted(sender, e, CanvasDescription);
        }

        /// <summary>
        ///     Adapt Java Login page title.
        /// </summary>
        private void PimpDocumentTitle()
        {
            var title = _browserCtrl.DocumentTitle;
            if (WindowTitle.IsSet() && title != WindowTitle)
            {
                // The title is escaped for a double-quoted script string literal, so backslashes,
                // quotes and line breaks cannot end the literal early.
                var escapedTitle = WindowTitle.Replace("\\", "\\\\").Replace("\"", "\\\"")
                    .Replace("\r", "\\r").Replace("\n", "\\n");
                _browserCtrl.ExecuteScript(@"(function() { document.title = """ + escapedTitle + @"""; })()");
            }
        }

        /// <summary>
        /// Parses the logon page and checks for a value of the runtime/system version. The version is defined inside 
        /// the logon page index.html between the markers {RUNTIME_VERSION}.
        /// NOTE: As much as this feels hacky is the only possible way to get the information without sending an 
        /// additional request.
        /// </summary>
        /// <param name="doc">The text of the current logon page, format is expected to be similar to 
        /// compiled/sapsetup(_general_landscape)/resources/WEB_ROOT_SAP_PUBLIC/index.html .</param>
        /// <returns>The value of the System/Runtime/ABAP-Add-On version or <c>null</c> if not defined.</returns>
        internal static string ParseRuntimeVersionFromTicketIssuer(string doc)
        {
            // Get the runtime version from the document
            var openIndex = doc.IndexOf("{RUNTIME_VERSION}");
            if (openIndex < 0)
            {
                return null;
            }
            openIndex += "{RUNTIME_VERSION}".Length;

            var closeIndex = doc.IndexOf("{RUNTIME_VERSION}", openIndex);
            // The closing marker is searched only after the opening one. If the text has a single
            // marker, closeIndex is -1 and Substring throws, so callers get an exception rather
            // than null.
            return doc.Substring(openIndex, closeIndex - openIndex);
        }

        /// <summary>
        /// Parses the logon page and checks for a value of the current accessibility value. The value is defined inside
        /// the logon page index.html between the markers {ACCESSIBILITY}. The marker encloses an 'X' for true and ''
        /// for false.
        /// </summary>
        /// <param name="doc">The text of the current logon page, format is expected to be similar to
        /// .\compiled\sapsetup(_general_landscape)\resources\WEB_ROOT_SAP_PUBLIC\index.html .</param>
        /// <returns>True if the {ACCESSIBILITY} markers enclose an 'X', else false.</returns>
        internal static bool ParseAccModeFromTicketIssuer(string doc)
        {
            // Get the accessibility values from the document
            var openIndex = doc.IndexOf("{ACCESSIBILITY}");
            if (openIndex < 0)
            {
                return false;
            }
            openIndex += "{ACCESSIBILITY}".Length;

            var closeIndex = doc.IndexOf("{ACCESSIBILITY}", openIndex);
            // Same pairing rule as the runtime version: a lone opening marker makes Substring
            // throw. The value is upper-cased, so a lowercase 'x' also counts as accessibility
            // mode.
            var value = doc.Substring(openIndex, closeIndex - openIndex).ToUpper();
            return "X" == value;
        }

        internal static bool IsLogonComplete(string document)
        {
            // A document counts as complete if it contains any one of the markers, matched with
            // case sensitivity.
            foreach (string endFlag in LOGON_COMPLETION_INDICATORS)
            {
                if (document.Contains(endFlag))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        ///     Handler for successful logon. Use this to fire the appropriate events.
        /// </summary>
        private void LogonSucceeded()
        {
            using (new Footprint())
            {
                IsLoggedIn = true;
                // Hiding, committing the cookie transaction and raising OnLoggedIn are posted to
                // the UI thread. IsLoggedIn is already true before listeners run.
                UI.Thread.BeginRun(delegate
                {
                    Visible = false;
                    CookieHandler.Instance.CommitTransaction();
                    OnLoggedIn?.Invoke(this, new EventArgs());
                });

                Log.Verbose("Login.LogonSucceeded => loginDate = " + _loginData.ToString());
            }
        }

        public ILoginData LoginData
        {
            get { return _loginData; }
            set { _loginData = value; }
        }

        public bool IsLoggedIn { get; private set; }

        /// <summary>
        /// The window title that is set as the document title of the logon page.
        /// </summary>
        public string WindowTitle { get; internal set; }

        #endregion

        public LoginControl()
        {
        }

        public async Task<Size> GetScrollSize()
        {
            var scrollSize = new Size(0, 0);
            var response = await _browserCtrl.EvaluateScriptAsync("eval", _getScrollSizeScript);
            if (!response.Success)
            {
                Log<Ambits.Browser>.Warn("Executing javascript to get scroll size of document failed with message: " +
                                         response.Result);
            }
            else
            {
                // The script returns "width,height". For example, "800,600" at a zoom of 125 gives
                // a scroll size of 1000x750. If the result is not two parts, the size stays 0x0.
                var sizeResult = string.Concat(response.Result).Split(',');
                if (sizeResult.Length == 2)
                {
                    scrollSize.Width = int.Parse(sizeResult[0]);
                    scrollSize.Height = int.Parse(sizeResult[1]);
                }

                // fix for the height and width of the document if using a zoom level other than 100%
                var zoomMultiplier = SapBrowserCanvas2.DefaultZoom / 100.0;
                scrollSize.Width = (int) Math.Round(zoomMultiplier * scrollSize.Width);
                scrollSize.Height = (int) Math.Round(zoomMultiplier * scrollSize.Height);
            }

            return scrollSize;
        }
    }
}
