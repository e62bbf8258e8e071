/*
 * Builds the environment the runtime tests share. It points the configuration folder at a fresh
 * temporary directory, writes a landscape file there, and runs an HttpListener on a free loopback
 * port whose answers depend on the request path. Tests read the request count and the last Cookie
 * header per path, and they set Navigation to change what navigation requests return. TestShell
 * stands in for the shell's UI side: it records in public fields what the runtime asks of it, and
 * it drives a logon screen that either logs on at once or is closed. The assembly attribute makes
 * tests run one at a time, and the fixture changes process-wide state such as an environment
 * variable.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using dramevel.nw.nwbc.httpruntime.login.api;
using dramevel.nw.nwbc.httpruntime.login.backend;
using dramevel.nw.nwbc.httpruntime.login.data;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.api.ui;
using dramevel.nw.nwbc.runtime.implementation;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace NwbcRuntime.Tests
{
    /// <summary>
    /// A user's landscape in a temporary configuration folder (XDG_CONFIG_HOME) with HTTP systems on 127.0.0.1:
    /// one answered by a small HTTP server the fixture runs, one failing with 500 and one on a closed port.
    /// </summary>
    public class RuntimeFixture : IDisposable
    {
        /// <summary>
        /// This one listener serves every landscape system that points at the fixture's port.
        /// </summary>
        private readonly HttpListener _server = new HttpListener();

        public RuntimeFixture()
        {
            // A new GUID per fixture makes the folder unique, so each run starts without
            // configuration from an earlier run.
            Home = Path.Combine(Path.GetTempPath(), "nwbcruntime-tests-" + Guid.NewGuid().ToString("N"));
            // The variable is set before ApplicationData is read, so on Unix, where .NET takes
            // that folder from XDG_CONFIG_HOME, the folder below lies under Home.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Home);
            string folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SAP", "NWBC");
            Directory.CreateDirectory(folder);

            // DEV, BROKEN and FLP all use this port; only OFF gets a second one.
            int port = FreePort();
            // DEV and FLP point here, so the fixture's own listener answers them.
            ServerUrl = "http://127.0.0.1:" + port + "/sap/bc/ui2/";
            // The prefix covers the whole port, so /sap/bc/ui2/, /broken/, /proxy/ and
            // /opensearch.xml all reach the same Serve loop.
            _server.Prefixes.Add("http://127.0.0.1:" + port + "/");
            _server.Start();
            // A background thread does not keep the process alive once the tests end.
            new Thread(Serve) { IsBackground = true }.Start();

            // The landscape holds four connection services, DEV, BROKEN, FLP and OFF in that
            // order, and three search providers. OFF uses a second FreePort port on which nothing
            // listens. Find's action URL ends with q=, Wiki's has a {searchTerms} placeholder, and
            // Favorites and recents has no action URL at all.
            File.WriteAllText(Path.Combine(folder, "Landscape.xml"),
                "<Landscape><Services>" +
                "<Service type=\"NWBC\" GUID=\"g-dev\" Name=\"DEV\" Url=\"" + ServerUrl + "\"/>" +
                "<Service type=\"NWBC\" GUID=\"g-broken\" Name=\"BROKEN\" Url=\"http://127.0.0.1:" + port + "/broken/\"/>" +
                "<Service type=\"FIORI\" GUID=\"g-flp\" Name=\"FLP\" Url=\"" + ServerUrl + "\"/>" +
                "<Service type=\"NWBC\" GUID=\"g-off\" Name=\"OFF\" Url=\"http://127.0.0.1:" + FreePort() + "/\"/>" +
                "<Service type=\"GLOBAL_SEARCH_PROVIDER\" GUID=\"g-find\" Name=\"Find\" SERVICE_ACTION_SERVICE=\"http://127.0.0.1/find?q=\"/>" +
                "<Service type=\"GLOBAL_SEARCH_PROVIDER\" GUID=\"g-wiki\" Name=\"Wiki\" SERVICE_ACTION_SERVICE=\"http://127.0.0.1/wiki?q={searchTerms}\"/>" +
                "<Service type=\"GLOBAL_SEARCH_PROVIDER\" GUID=\"g-fav\" Name=\"Favorites and recents\"/>" +
                "</Services></Landscape>");
        }

        public string Home { get; }

        public string ServerUrl { get; }

        /// <summary>
        /// Serve runs on its own thread, so the count is raised with Interlocked while tests read
        /// it from theirs.
        /// </summary>
        public int Requests;

        /// <summary>The navigation content the system sends; null: an empty answer.</summary>
        public string Navigation;

        /// <summary>The Cookie header of the last request to each path.</summary>
        public readonly System.Collections.Concurrent.ConcurrentDictionary<string, string> Cookies = new System.Collections.Concurrent.ConcurrentDictionary<string, string>();

        /// <summary>
        /// Binding to port 0 lets the system pick a free port; the listener is stopped at once so
        /// that port can be used elsewhere.
        /// </summary>
        private static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        private void Serve()
        {
            // Loops until Dispose stops the listener. GetContext then throws
            // HttpListenerException, and the thread returns.
            while (_server.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = _server.GetContext();
                }
                catch (HttpListenerException)
                {
                    return;
                }

                Interlocked.Increment(ref Requests);
                string path = context.Request.Url.AbsolutePath;
                // Each request overwrites the value for its path, and a request without a Cookie
                // header stores null.
                Cookies[path] = context.Request.Headers["Cookie"];
                // The status is chosen by path prefix: /broken gives 500, /proxy gives 407 (proxy
                // authentication required), and anything else gives 200.
                context.Response.StatusCode = path.StartsWith("/broken") ? 500 : path.StartsWith("/proxy") ? 407 : 200;
                // A navigation request gets the test's content only while Navigation is set;
                // otherwise the body stays empty.
                if (path.EndsWith("/sapnavigation") && Navigation != null)
                {
                    byte[] body = System.Text.Encoding.UTF8.GetBytes(Navigation);
                    context.Response.OutputStream.Write(body, 0, body.Length);
                }
                else if (path == "/opensearch.xml")
                {
                    // The OpenSearch description has an RSS template and an HTML template; the
                    // HTML one carries an optional startPage parameter.
                    byte[] body = System.Text.Encoding.UTF8.GetBytes(
                        "<OpenSearchDescription xmlns=\"http://a9.com/-/spec/opensearch/1.1/\"><ShortName>Orders</ShortName>" +
                        "<Url type=\"application/rss+xml\" template=\"http://127.0.0.1/rss?q={searchTerms}\"/>" +
                        "<Url type=\"text/html\" template=\"http://127.0.0.1/find?q={searchTerms}&amp;p={startPage?}\"/></OpenSearchDescription>");
                    context.Response.ContentType = "application/opensearchdescription+xml";
                    context.Response.OutputStream.Write(body, 0, body.Length);
                }

                // Closing sends the status and any body, including the empty body of most
                // requests.
                context.Response.Close();
            }
        }

        /// <summary>
        /// Stopping the listener makes GetContext throw, which ends Serve's loop.
        /// </summary>
        public void Dispose() => _server.Stop();
    }

    /// <summary>The shell's side of a logon: its logon screen logs the user on (or is closed) when the logon starts.</summary>
    public class TestShell : IShellUiCallback
    {
        /// <summary>
        /// When this is false, the logon screen cancels instead of logging on.
        /// </summary>
        public bool UserLogsOn = true;
        public string StartupFinishedFor;
        public bool LogonOnUiThread;
        /// <summary>
        /// Set-Cookie value that the logon page delivers; null means no cookie.
        /// </summary>
        public string SessionCookie;
        public object LoginDataSent;

        /// <summary>Client/language/user the logon screen was given.</summary>
        public string LogonAsked;

        public void SetRuntime(FederatedRuntime federatedRuntime)
        {
        }

        /// <summary>
        /// Each logon gets a new Screen that writes back into this shell.
        /// </summary>
        public ILoginUi GetLoginUi(Connection connection) => new Screen(this);

        public void StartupFinished(Connection connection, string error) => StartupFinishedFor = connection.Name;

        public void SetBusyCursor(bool b)
        {
        }

        public void NdaSetLoginData(object loginData) => LoginDataSent = loginData;

        public string DesktopSearched;

        public void StartDesktopSearch(string query) => DesktopSearched = query;

        public int ShellWindowsCreated;

        public SessionId ClosedCanvas;
        public string Preloading = "";
        /// <summary>
        /// The state reported for another shell's connection. Tests set Online together with
        /// OtherShellLogin to offer another shell's logon.
        /// </summary>
        public ConnectionState OtherShellState = ConnectionState.DISCONNECTED;
        public LoginData OtherShellLogin;
        public string CookiesAskedFor;
        public bool ProxyUserAsked;

        public void CloseCanvas(SessionId sessionId) => ClosedCanvas = sessionId;

        /// <summary>
        /// Show and hide calls are appended to one log, so tests can check their order, as in "show
        /// DEV;hide;".
        /// </summary>
        public void ShowPreloadingWindow(string loadingData) => Preloading += "show " + loadingData + ";";

        public void HidePreloadingWindow() => Preloading += "hide;";

        public ConnectionState NdaGetConnectionState(string name) => OtherShellState;

        public object NdaGetLoginData(string connectionName) => OtherShellLogin;

        /// <summary>
        /// Records the URL asked for and reports success.
        /// </summary>
        public bool NdaGetCookiesForUrl(string connectionName, string url)
        {
            CookiesAskedFor = url;
            return true;
        }

        /// <summary>
        /// Answers a proxy credential request with the user PROXYUSER and confirms it, leaving the
        /// password as it was.
        /// </summary>
        public void UserPasswordNeeded(ref string user, ref System.Security.SecureString password, out bool dataConfirmed)
        {
            ProxyUserAsked = true;
            user = "PROXYUSER";
            dataConfirmed = true;
        }

        /// <summary>
        /// Counts calls; the null it returns carries no window id.
        /// </summary>
        public dramevel.nw.nwbc.model.api.CanvasWindowId CreateNewShellWindow()
        {
            ShellWindowsCreated++;
            return null;
        }

        /// <summary>
        /// Acts as both the logon UI and its control. Logon stores the data it is given. Show then
        /// either fills in user TESTER and client 100 and raises OnLoggedIn, or marks the logon
        /// cancelled and raises OnLoginEnded through Close.
        /// </summary>
        private class Screen : ILoginUi, ILoginControl
        {
            private readonly TestShell _shell;

            public Screen(TestShell shell) => _shell = shell;

            public LogonState LogonState { get; set; }

            public event LoginEventHandler OnLoginEnded;
            public event EventHandler OnLoggedIn;
            public event EventHandler OnLoginProcessStarted;
            public event LoginCanceledEventHandler OnLoginCancelled;

            public ILoginData LoginData { get; set; }

            public bool IsLoggedIn { get; private set; }

            public void SetTitle(string title)
            {
            }

            public ILoginControl GetLoginControl() => this;

            public void CreateBrowser()
            {
            }

            public void DestroyBrowser()
            {
            }

            public void Logon(ILoginData loginData)
            {
                // Records whether Logon runs on the UI thread, which one test asserts.
                _shell.LogonOnUiThread = dramevel.nw.nwbc.uiutil.api.UI.Thread.IsSameThread();
                _shell.LogonAsked = loginData.Client + "/" + loginData.LoginLanguage + "/" + loginData.LoginUser;
                LoginData = loginData;
            }

            public void Show()
            {
                if (_shell.UserLogsOn)
                {
                    LoginData.LoginUser = "TESTER";
                    LoginData.Client = "100";
                    // Only tests that set SessionCookie feed a cookie into the store, under the
                    // connection's URL.
                    if (_shell.SessionCookie != null)
                    {
                        // The logon page's answer sets the session cookie, which the browser hands to the program's store.
                        dramevel.nw.nwbc.util.cookiestore.CookieHandler.Instance.OnExternalResponse(
                            dramevel.nw.nwbc.util.cookiestore.CookieHandler.Instance.GetInternalCookieStore().ID, LoginData.ConnectionUrl, _shell.SessionCookie);
                    }

                    IsLoggedIn = true;
                    OnLoggedIn?.Invoke(this, EventArgs.Empty);
                }
                else
                {
                    // The state is set first, so it is already cancelled when Close raises
                    // OnLoginEnded with the connection's status.
                    LogonState = LogonState.CANCELED;
                    Close();
                }
            }

            public void ShowDialog() => Show();

            public event EventHandler Closed;

            /// <summary>
            /// Raises OnLoginEnded with the connection's current status taken from the login data.
            /// </summary>
            public void Close() => OnLoginEnded?.Invoke(this, new LoginEventArgs(LoginData.Connection.Status));
        }
    }
}
