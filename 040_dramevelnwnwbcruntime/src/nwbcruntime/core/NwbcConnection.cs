using System;
using System.Net;
using System.Security;
using System.Threading.Tasks;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.httpruntime.login.api;
using dramevel.nw.nwbc.httpruntime.login.data;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.nwbcruntime.core
{
    /// <summary>
    /// A connection to an HTTP system of the landscape. Connecting checks that the system answers, then runs the
    /// logon in the host's logon screen and keeps what it found out (<see cref="LoginData"/>).
    /// </summary>
    public class NwbcConnection : HttpConnection
    {
        /// <summary>The connection of a service: a Fiori connection for a launchpad service.</summary>
        public static NwbcConnection Create(HttpRuntime runtime, LandscapeService service) =>
            service is LandscapeServiceFiori ? new FioriConnection(runtime, service) : new NwbcConnection(runtime, service);

        public NwbcConnection(HttpRuntime runtime, LandscapeService service) : base(service.Name, runtime, service)
        {
        }

        /// <summary>The data of the last successful logon; null before one.</summary>
        public LoginData LoginData { get; private set; }

        public override async Task Connect(SncSsoLogonMode sncssoMode, CanvasWindowId windowId)
        {
            using (new Footprint(null, "connection=", Name))
            {
                if (Status.State == ConnectionState.Online)
                {
                    return;
                }

                SncNoSso = sncssoMode == SncSsoLogonMode.SncNoSso;
                if (!Uri.IsWellFormedUriString(Url, UriKind.Absolute))
                {
                    throw new LogonUnsuccessfulException(this, LogonState.ConnectionUnreachable, "Invalid URL: " + Url);
                }

                SetStatus(ConnectionState.Logon);
                try
                {
                    // Checked on the calling thread, so the logon screen below is made on it too (the host's UI thread).
                    HttpStatusCode status = CheckServer();
                    if (status == HttpStatusCode.ProxyAuthenticationRequired && AskForProxyCredentials())
                    {
                        status = CheckServer();
                    }

                    if ((int)status >= 500)
                    {
                        throw new LogonUnsuccessfulException(this, LogonState.ConnectionUnreachable, Url + ": HTTP " + (int)status);
                    }
                }
                catch (System.Net.WebException e)
                {
                    SetStatus(ConnectionState.DISCONNECTED);
                    throw new LogonUnsuccessfulException(this, LogonState.ConnectionUnreachable, e.Message);
                }
                catch (LogonUnsuccessfulException)
                {
                    SetStatus(ConnectionState.DISCONNECTED);
                    throw;
                }

                if (TakeLogonOfOtherShell())
                {
                    FireUICallBackLogonFinished(windowId, Task.FromResult(true));
                    return;
                }

                Task<bool> logon = Logon();
                // Not resumed on the calling thread: a caller may block it waiting for the logon.
                bool success = await logon.ConfigureAwait(false);
                FireUICallBackLogonFinished(windowId, logon);
                if (!success)
                {
                    throw new LogonUnsuccessfulException(this, LogonState.Cancelled, "Logon to " + Name + " was cancelled.");
                }
            }
        }

        /// <summary>Runs the logon in the host's logon screen; true when the user got logged on.</summary>
        private Task<bool> Logon()
        {
            ILoginUi loginUi = (Runtime as HttpRuntime)?.UiCallback?.GetLoginUi(this);
            if (loginUi == null)
            {
                SetStatus(ConnectionState.DISCONNECTED);
                throw new LogonUnsuccessfulException(this, LogonState.Failed, "The program has no logon screen for " + Name);
            }

            var result = new TaskCompletionSource<bool>();
            loginUi.CreateBrowser();
            ILoginControl control = loginUi.GetLoginControl();
            control.OnLoggedIn += (sender, e) =>
            {
                TakeLoginData(control.LoginData as LoginData);
                result.TrySetResult(true);
                loginUi.Close();
            };
            loginUi.OnLoginEnded += (sender, e) =>
            {
                if (!control.IsLoggedIn)
                {
                    SetStatus(ConnectionState.DISCONNECTED);
                    result.TrySetResult(false);
                }
            };
            control.Logon(new LoginData
            {
                Connection = this,
                ConnectionName = Name,
                ConnectionUrl = Url,
                Client = Client,
                LoginLanguage = Language,
                LoginUser = CurrentUser,
            });
            loginUi.Show();
            return result.Task;
        }

        private HttpStatusCode CheckServer()
        {
            using (WebUtil.ResponseData response = WebUtil.SendHttpRequest(Url, this, timeout: 30000))
            {
                return response.StatusCode;
            }
        }

        private IShellUiCallback Shell => (Runtime as HttpRuntime)?.UiCallback as IShellUiCallback;

        /// <summary>The proxy wants credentials: the user is asked, and the proxy gets what the user confirmed.</summary>
        private bool AskForProxyCredentials()
        {
            string user = null;
            SecureString password = null;
            bool confirmed = false;
            Shell?.UserPasswordNeeded(ref user, ref password, out confirmed);
            if (confirmed && WebRequest.DefaultWebProxy != null)
            {
                WebRequest.DefaultWebProxy.Credentials = new NetworkCredential(user, password);
            }

            return confirmed;
        }

        /// <summary>
        /// Another shell process is logged on to this connection: the desktop agent hands over its logon data and
        /// cookies, and the connection is online without a logon screen.
        /// </summary>
        private bool TakeLogonOfOtherShell()
        {
            IShellUiCallback shell = Shell;
            ConnectionState state = shell?.NdaGetConnectionState(Name) ?? ConnectionState.DISCONNECTED;
            if ((state != ConnectionState.Online && state != ConnectionState.CONNECTED) || !(shell.NdaGetLoginData(Name) is LoginData loginData))
            {
                return false;
            }

            shell.NdaGetCookiesForUrl(Name, Url);
            TakeLoginData(loginData);
            return true;
        }

        private void TakeLoginData(LoginData loginData)
        {
            LoginData = loginData;
            if (LoginData != null)
            {
                Client = LoginData.Client ?? Client;
                Language = LoginData.LoginLanguage ?? Language;
                SetSysParamValue("User", LoginData.LoginUser);
            }

            SetStatus(ConnectionState.Online);
        }

        /// <summary>Makes a node's URL absolute against the connection's URL.</summary>
        public override bool Resolve(ref NavigationContext context)
        {
            Node node = context?.Node;
            if (node == null || !node.Url.IsSet())
            {
                return false;
            }

            if (node is MutableNode mutable && !Uri.IsWellFormedUriString(node.Url, UriKind.Absolute) && Url.IsSet())
            {
                mutable.Url = new Uri(new Uri(Url), node.Url).ToString();
            }

            context.IsResolved = true;
            return true;
        }

        public override void ReloadNavigationTree()
        {
        }

        /// <summary>
        /// The tags of a GUI screen as the system's tag service (beside the connection's URL) sends them, read by the
        /// shell's XML download window where the shell gave one; null when the download failed.
        /// </summary>
        public override string RequestTagInfo(string programName, string screenNumber)
        {
            string url = ServiceUrl(TagService, "program=" + Uri.EscapeDataString(programName) + "&screen=" + Uri.EscapeDataString(screenNumber));
            WebUtil.IXmlDownloader downloader = (Runtime as HttpRuntime)?.XmlDownloader;
            if (downloader != null)
            {
                return downloader.DownloadXml(url).GetAwaiter().GetResult();
            }

            return Request(url, "GET", null);
        }

        /// <summary>Sends the fields (XML) to the system's conversion service; its answer, or null when it failed.</summary>
        public override string RequestExtIntConversion(string queryString, string fieldsXml)
        {
            return Request(ServiceUrl(ConversionService, queryString), "POST", fieldsXml);
        }

        private string Request(string url, string method, string postData)
        {
            try
            {
                using (WebUtil.ResponseData response = WebUtil.SendHttpRequest(url, this, method, true, postData))
                {
                    return response.IsSuccessful ? response.ContentString : null;
                }
            }
            catch (WebException e)
            {
                Log.LogException(e, "Request to " + url + " failed");
                return null;
            }
        }

        /// <summary>The services of the system beside the connection's URL.</summary>
        public const string TagService = "sapguitags";

        public const string ConversionService = "sapguiconversion";

        private string ServiceUrl(string service, string query) =>
            new Uri(new Uri(Url.TrimEnd('/') + "/"), service) + (query.IsSet() ? "?" + query : "");
    }
}
