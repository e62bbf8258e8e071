using System;
using System.Linq;
using System.Net;
using System.Security;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Linq;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.httpruntime.login.api;
using dramevel.nw.nwbc.httpruntime.login.data;
using dramevel.nw.nwbc.httpruntime.navigation.core;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using UI = dramevel.nw.nwbc.uiutil.api.UI;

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

        public NwbcConnection(HttpRuntime runtime, LandscapeService service) : base(null, runtime, service)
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
                    // Checked on the calling thread; the logon screen below is made on the UI thread.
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
                    await LoadNavigationTree().ConfigureAwait(false);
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

                await LoadNavigationTree().ConfigureAwait(false);
            }
        }

        /// <summary>
        /// The navigation content after a logon, loaded off the calling thread (the shell's download window needs the
        /// UI thread); a launchpad brings its own content.
        /// </summary>
        private Task LoadNavigationTree() => IsFiori ? Task.CompletedTask : Task.Run(LoadNavigationContent);

        /// <summary>Runs the logon in the host's logon screen, made and driven on the UI thread; true when the user got logged on.</summary>
        private Task<bool> Logon()
        {
            var result = new TaskCompletionSource<bool>();
            UI.Thread.Run((state, args) => ShowLogon(result));
            return result.Task;
        }

        private void ShowLogon(TaskCompletionSource<bool> result)
        {
            ILoginUi loginUi = (Runtime as HttpRuntime)?.UiCallback?.GetLoginUi(this);
            if (loginUi == null)
            {
                SetStatus(ConnectionState.DISCONNECTED);
                throw new LogonUnsuccessfulException(this, LogonState.Failed, "The program has no logon screen for " + Name);
            }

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

        /// <summary>Loads the navigation content again, in the background (the shell calls it on its UI thread).</summary>
        public override void ReloadNavigationTree()
        {
            Task.Run(LoadNavigationContent);
        }

        /// <summary>
        /// Reads the navigation content from the system's navigation service (beside the connection's URL):
        /// <c>&lt;Navigation&gt;</c> with <c>&lt;Root&gt;</c>, <c>&lt;Menu&gt;</c>, <c>&lt;Help&gt;</c> and
        /// <c>&lt;Personalization&gt;</c>, each holding <c>&lt;Node id title url type flags&gt;</c> elements (type: a
        /// <see cref="CanvasAppType"/>, flags: <see cref="FilterFlags"/> names) with their child nodes. The connection's
        /// root goes under the runtime's virtual root, the others fill its menu trees; then the runtime's content changed.
        /// </summary>
        private void LoadNavigationContent()
        {
            string xml = DownloadXml(ServiceUrl(NavigationService, null));
            XElement navigation;
            try
            {
                navigation = XDocument.Parse(xml ?? "").Root;
            }
            catch (XmlException e)
            {
                Log.LogException(e, "No navigation content from " + Url);
                return;
            }

            var root = new RootNode(this) { Flags = FlagsOf(navigation.Element("Root")) };
            AddNodes(root, navigation.Element("Root"));
            FederatedRuntime runtime = FederatedRuntime.INSTANCE;
            FederatedRuntime.VIRTUAL_ROOT.Children.Remove(Root);
            Root = root;
            FederatedRuntime.VIRTUAL_ROOT.AddChild(root);
            AddNodes(runtime.MenuTree, navigation.Element("Menu"));
            AddNodes(runtime.HelpTree, navigation.Element("Help"));
            AddNodes(runtime.PersonalizationTree, navigation.Element("Personalization"));
            runtime.EvContentChanged();
        }

        /// <summary>The parent's children become the nodes of the element, with theirs.</summary>
        private void AddNodes(Node parent, XElement element)
        {
            parent.Children.Clear();
            foreach (XElement child in element?.Elements("Node") ?? Enumerable.Empty<XElement>())
            {
                Enum.TryParse((string)child.Attribute("type"), true, out CanvasAppType type);
                var node = new NavigationNode(this, (string)child.Attribute("title"), (string)child.Attribute("id"), (string)child.Attribute("url"), type)
                {
                    Flags = FlagsOf(child),
                };
                parent.AddChild(node);
                AddNodes(node, child);
            }

            parent.ChildrenLoaded = true;
        }

        private static FilterFlags FlagsOf(XElement element)
        {
            Enum.TryParse((string)element?.Attribute("flags"), true, out FilterFlags flags);
            return flags;
        }

        /// <summary>
        /// The tags of a GUI screen as the system's tag service (beside the connection's URL) sends them, read by the
        /// shell's XML download window where the shell gave one; null when the download failed.
        /// </summary>
        public override string RequestTagInfo(string programName, string screenNumber)
        {
            return DownloadXml(ServiceUrl(TagService, "program=" + Uri.EscapeDataString(programName) + "&screen=" + Uri.EscapeDataString(screenNumber)));
        }

        private string DownloadXml(string url)
        {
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

        public const string NavigationService = "sapnavigation";

        private string ServiceUrl(string service, string query) =>
            new Uri(new Uri(Url.TrimEnd('/') + "/"), service) + (query.IsSet() ? "?" + query : "");
    }
}
