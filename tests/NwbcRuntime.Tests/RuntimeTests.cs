/*
 * Exercises the federated runtime end to end against the fixture's landscape and loopback server.
 * It covers activating connections and failed logons, the logon data an entry carries, renames,
 * and the last system saved for the next start. It also covers taking over another shell's logon,
 * proxy credentials, downloads, the launchpad, navigation content, cookies on later requests,
 * finding connections, and search providers. Each test builds a new FederatedRuntime with a
 * TestShell, then reads back what the shell recorded, what the server saw, or the runtime's state.
 * Several tests first set a connection to DISCONNECTED so that activation logs on again even if
 * earlier state left it online. Tests that add to the landscape or replace the downloader undo
 * that in finally.
 */
using System;
using System.IO;
using System.Linq;
using dramevel.nw.nwbc.httpruntime.login.api;
using dramevel.nw.nwbc.httpruntime.services;
using dramevel.nw.nwbc.httpruntime.login.data;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.nwbcruntime.core;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.fioriruntime.windowexternal;
using dramevel.nw.nwbc.httpruntime.session;
using dramevel.nw.nwbc.model.runtime;
using dramevel.nw.nwbc.httpruntime.navigation.portal;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.settings;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using Xunit;

namespace NwbcRuntime.Tests
{
    public class RuntimeTests : IClassFixture<RuntimeFixture>
    {
        private readonly RuntimeFixture _fixture;

        /// <summary>
        /// xUnit creates the fixture once for every test of this class and passes it to each
        /// instance.
        /// </summary>
        public RuntimeTests(RuntimeFixture fixture) => _fixture = fixture;

        [Fact]
        public void ActivatesAConnectionOfTheLandscapeAgainstTheServer()
        {
            var shell = new TestShell();
            var runtime = new FederatedRuntime(shell);
            // The count taken before activation shows that activation really reached the server.
            int requests = _fixture.Requests;

            // Activation logs on through the shell's screen, which logs on as TESTER on client
            // 100.
            Connection connection = runtime.ActivateConnection("g-dev", null);

            Assert.Equal("DEV", connection.Name);
            Assert.True(_fixture.Requests > requests);
            Assert.Equal(ConnectionState.Online, connection.Status.State);
            Assert.Same(connection, runtime.ActivePrimaryConnection);
            Assert.True(runtime.IsLoggedIn(null));
            Assert.Equal("DEV", shell.StartupFinishedFor);
            // One shell window, plus a preloading window for DEV that is shown and then hidden,
            // are the visible traces of a start.
            Assert.Equal(1, shell.ShellWindowsCreated);
            Assert.Equal("show DEV;hide;", shell.Preloading);
            // The activated system heads the list of recent systems.
            Assert.Equal("DEV", runtime.RecentSystemsManager.GetRecentSystems(5).First().ServiceName);
            Assert.Same(connection, runtime.LastUsedConnection);

            // What the logon found out goes to the connection and, as login data, to the desktop agent.
            var loginData = Assert.IsType<LoginData>(shell.LoginDataSent);
            Assert.Equal(("TESTER", "100", _fixture.ServerUrl), (loginData.LoginUser, loginData.Client, loginData.ConnectionUrl));
            Assert.Equal(("TESTER", "100"), (connection.CurrentUser, connection.Client));
        }

        /// <summary>
        /// OFF has no listener and BROKEN answers 500, and both are reported as unreachable. DEV is
        /// reachable, but its screen is closed without a logon, which reports cancellation.
        /// </summary>
        [Theory]
        [InlineData("g-off", LogonState.ConnectionUnreachable, true)]
        [InlineData("g-broken", LogonState.ConnectionUnreachable, true)]
        [InlineData("g-dev", LogonState.Cancelled, false)]
        public void AnUnsuccessfulLogonThrowsWithItsState(string serviceGuid, LogonState state, bool userLogsOn)
        {
            var runtime = new FederatedRuntime(new TestShell { UserLogsOn = userLogsOn });
            // The connection starts disconnected, so the logon really runs.
            runtime.FindConnectionById(serviceGuid).SetStatus(ConnectionState.DISCONNECTED);

            var e = Assert.Throws<LogonUnsuccessfulException>(() => runtime.ActivateConnection(serviceGuid, null));

            Assert.Equal(state, e.State);
            Assert.Equal(serviceGuid, e.Connection.LandscapeService.GUID);
            // A failed activation leaves the connection disconnected and sets no primary
            // connection.
            Assert.Equal(ConnectionState.DISCONNECTED, e.Connection.Status.State);
            Assert.Null(runtime.ActivePrimaryConnection);
        }

        [Fact]
        public void AnEntrysLogonCarriesTheClientLanguageAndUserItsFormSavedAndItsGuiSessionsItsSapLogonDescription()
        {
            var shell = new TestShell();
            // The runtime is built only so that this shell is in place. The connection below is
            // made directly from an entry that is not in the landscape.
            new FederatedRuntime(shell);
            var service = new LandscapeServiceNwbc { Name = "ERP", Url = _fixture.ServerUrl };
            service.SetPropertyValue(CfgEnums.CLIENT, "100");
            service.SetPropertyValue(CfgEnums.LANG, "DE");
            service.SetPropertyValue(CfgEnums.USER, "ANNA");
            service.SetPropertyValue(CfgEnums.SAPGUI_LOGON_DESCRIPTION, "ERP 100");
            var connection = NwbcConnection.Create(dramevel.nw.nwbc.httpruntime.core.HttpRuntime.INSTANCE, service);

            // Connect returns a task; waiting on it lets the logon finish before the assertions.
            connection.Connect(dramevel.nw.nwbc.model.api.SncSsoLogonMode.Automatic, null).Wait();

            // The screen received the entry's client, language and user, joined as 100/DE/ANNA.
            Assert.Equal("100/DE/ANNA", shell.LogonAsked);
            Assert.Equal("ERP 100", connection.SaplogonDescrProperty);
        }

        [Fact]
        public void AnEntryRenamedOnTheConnectionsPageRenamesItsConnection()
        {
            var service = new LandscapeServiceNwbc { Name = "ERP", Url = _fixture.ServerUrl };
            var connection = NwbcConnection.Create(dramevel.nw.nwbc.httpruntime.core.HttpRuntime.INSTANCE, service);

            // Changing the name property on the entry after the connection exists is enough; the
            // connection reads the new name.
            service.SetPropertyValue(CfgEnums.CFG_ID_SERVICE_NAME, "ERP new");

            Assert.Equal("ERP new", connection.Name);
        }

        [Fact]
        public void TheLastSystemLoggedOnToIsTheNextStartsLastSystemInTheUserConfigurationFile()
        {
            var runtime = new FederatedRuntime(new TestShell());
            runtime.ActivateConnection("g-dev", null);
            runtime.ActivateConnection("g-flp", null);

            // A fresh configuration is read from the user file, as the next start would read it.
            // Of the two activations, the later one, FLP, is the stored value.
            var nextStart = new NwbcConfiguration(NwbcConfiguration.Instance.UserConfigFilePath, null);

            Assert.Equal("g-flp", nextStart.GetSinglePropertyValue(CfgProps.LAST_SELECTED_SYSTEM_ID));
        }

        [Fact]
        public void ALogonOfAnotherShellIsTakenOverFromTheDesktopAgent()
        {
            // The shell's own logon screen cancels, so the connection can come online only with
            // the other shell's data, user OTHER on client 200.
            var shell = new TestShell { UserLogsOn = false, OtherShellState = ConnectionState.Online, OtherShellLogin = new LoginData { LoginUser = "OTHER", Client = "200" } };
            var runtime = new FederatedRuntime(shell);
            runtime.FindConnectionById("g-dev").SetStatus(ConnectionState.DISCONNECTED);

            Connection connection = runtime.ActivateConnection("g-dev", null);

            Assert.Equal(("OTHER", "200", ConnectionState.Online), (connection.CurrentUser, connection.Client, connection.Status.State));
            // The runtime asked for the other shell's cookies for this connection's URL.
            Assert.Equal(_fixture.ServerUrl, shell.CookiesAskedFor);
        }

        [Fact]
        public void AProxyThatWantsCredentialsGetsWhatTheUserGives()
        {
            var shell = new TestShell();
            new FederatedRuntime(shell);
            // The /proxy/ path makes the fixture answer 407, which leads to the shell's proxy
            // credential prompt.
            var service = new dramevel.nw.nwbc.config.ServiceLandscape.LandscapeServiceNwbc { Name = "PROXY", Url = _fixture.ServerUrl.Replace("/sap/", "/proxy/") };

            NwbcConnection.Create(dramevel.nw.nwbc.httpruntime.core.HttpRuntime.INSTANCE, service).Connect(dramevel.nw.nwbc.model.api.SncSsoLogonMode.Automatic, null).Wait();

            Assert.True(shell.ProxyUserAsked);
            // The user name the shell gave ends up on the default web proxy's credentials, which
            // are shared by the whole process.
            Assert.Equal("PROXYUSER", ((System.Net.NetworkCredential)System.Net.WebRequest.DefaultWebProxy.Credentials).UserName);
        }

        [Fact]
        public void TheTagsOfAGuiScreenAreDownloadedThroughTheShellsDownloader()
        {
            var runtime = new FederatedRuntime(new TestShell());
            var downloader = new Downloader();
            // The downloader sits on the single HttpRuntime instance that all tests use, so it is
            // reset in finally.
            dramevel.nw.nwbc.httpruntime.core.HttpRuntime.INSTANCE.XmlDownloader = downloader;
            try
            {
                var connection = (dramevel.nw.nwbc.httpruntime.core.HttpConnection)runtime.FindConnection("DEV");

                Assert.Equal("<tags/>", connection.RequestTagInfo("SAPMV45A", "4001"));
                // The tag request goes to sapguitags under the server URL, with program and screen
                // as query parameters.
                Assert.Equal(_fixture.ServerUrl + "sapguitags?program=SAPMV45A&screen=4001", downloader.Url);
            }
            finally
            {
                dramevel.nw.nwbc.httpruntime.core.HttpRuntime.INSTANCE.XmlDownloader = null;
            }
        }

        /// <summary>
        /// Records the URL asked for and answers at once with fixed XML, so no request reaches the
        /// server.
        /// </summary>
        private class Downloader : WebUtil.IXmlDownloader
        {
            public string Url;

            public System.Threading.Tasks.Task<string> DownloadXml(string url)
            {
                Url = url;
                return System.Threading.Tasks.Task.FromResult("<tags/>");
            }
        }

        [Fact]
        public void AFioriConnectionStartsOnItsLaunchpadWhoseAssistantComesOnceThePageReportsIt()
        {
            var runtime = new FederatedRuntime(new TestShell());
            runtime.ActivateConnection("g-dev", null);
            // After only a plain connection, no launchpad page node exists yet.
            Assert.Null(RuntimeServices.Nodes.NewFioriPageNode);

            Connection connection = runtime.ActivateConnection("g-flp", null);

            Node launchpad = RuntimeServices.Nodes.NewFioriPageNode;
            // Activating FLP creates a launchpad node on the server URL for that connection.
            Assert.Equal((connection, _fixture.ServerUrl, CanvasAppType.FioriLaunchpad), (launchpad.Connection, launchpad.Url, launchpad.CanvAppType));
            // A session on the launchpad node gives the page's external window object, and through
            // it the private API the page calls.
            var epcm = (FioriEpcmApi)((FioriRuntimeWindowExternal)((SapSession)connection.CreateSession(launchpad)).WindowExternal).getPrivateEpcm();
            // The assistant is not available until the page reports its bridge URL through that
            // API; afterwards the runtime holds that URL.
            Assert.False(RuntimeServices.Joule.IsJouleBootstrapInfoAvailable);
            epcm.setJouleWebClientBridgeUrl("https://127.0.0.1/joule");
            Assert.Equal("https://127.0.0.1/joule", RuntimeServices.Joule.WebClientBridgeUrl);
        }

        [Fact]
        public void AClosedSessionClosesItsCanvasInTheShell()
        {
            var shell = new TestShell();
            var sessionId = new SessionId();

            // Closing a session asks the shell to close the canvas for that same session id.
            new FederatedRuntime(shell).EvCloseSession(sessionId);

            Assert.Same(sessionId, shell.ClosedCanvas);
        }

        [Fact]
        public void TheLogonScreenIsDrivenOnTheUiThread()
        {
            var shell = new TestShell();
            var runtime = new FederatedRuntime(shell);
            runtime.FindConnectionById("g-dev").SetStatus(ConnectionState.DISCONNECTED);

            // Activation here goes through a full logon, since the connection was set to
            // disconnected.
            runtime.ActivateConnection("g-dev", null);

            // The screen's Logon ran where UI.Thread.IsSameThread holds.
            Assert.True(shell.LogonOnUiThread);
        }

        [Fact]
        public void AfterALogonAndOnReloadTheConnectionsNavigationContentIsLoaded()
        {
            var runtime = new FederatedRuntime(new TestShell());
            var connection = (NwbcConnection)runtime.FindConnectionById("g-dev");
            connection.SetStatus(ConnectionState.DISCONNECTED);
            // Root holds a work center with one web node, and Menu holds one node flagged
            // OnlyInvisibleServerNodes.
            _fixture.Navigation = "<Navigation><Root><Node id=\"WC\" title=\"Sales\" flags=\"ShowWorkcenters\">" +
                "<Node id=\"VA01\" title=\"Create order\" url=\"va01\" type=\"Web\"/></Node></Root>" +
                "<Menu><Node id=\"M1\" title=\"Reports\" flags=\"OnlyInvisibleServerNodes\"/></Menu></Navigation>";
            try
            {
                runtime.ActivateConnection("g-dev", null);

                // The connection's root is attached under the virtual root, which is static and
                // shared by all runtimes.
                Assert.Contains(connection.Root, FederatedRuntime.VIRTUAL_ROOT.Children);
                Assert.Equal(("Create order", CanvasAppType.Web), (connection.FindNode("VA01").DisplayName, connection.FindNode("VA01").CanvAppType));
                // Filtering the menu by that flag finds the Reports node.
                Assert.Equal(new[] { "Reports" }, runtime.MenuTree.FilterChildren(FilterFlags.OnlyInvisibleServerNodes).Select(n => n.DisplayName));
                Assert.False(runtime.HasEmptyContent());

                _fixture.Navigation = "<Navigation><Menu><Node id=\"M2\" title=\"Lists\"/></Menu></Navigation>";
                // A reload finishes in the background, so the test waits up to ten seconds for
                // RuntimeContentChanged.
                var changed = new System.Threading.ManualResetEventSlim();
                runtime.RuntimeContentChanged += (sender, e) => changed.Set();
                connection.ReloadNavigationTree();

                Assert.True(changed.Wait(10000));
                // After the reload the menu holds only the new Lists node.
                Assert.Equal(new[] { "Lists" }, runtime.MenuTree.Children.Select(n => n.DisplayName));
            }
            finally
            {
                // Navigation is reset, so later tests get empty navigation answers again.
                _fixture.Navigation = null;
            }
        }

        [Fact]
        public void AServiceAddedToTheLandscapeAfterStartIsActivated()
        {
            var runtime = new FederatedRuntime(new TestShell());
            Assert.NotEmpty(runtime.Connections);
            var service = new dramevel.nw.nwbc.config.ServiceLandscape.LandscapeServiceNwbc { Name = "ADDED", Url = _fixture.ServerUrl };
            // The service joins the shared landscape after the runtime was built, yet
            // ActivateConnection still finds it by GUID.
            dramevel.nw.nwbc.config.ServiceLandscape.Landscape.Instance.AddService(service);
            try
            {
                Assert.Equal(ConnectionState.Online, runtime.ActivateConnection(service.GUID, null).Status.State);
            }
            finally
            {
                // The ?. covers an activation that failed before any connection existed.
                runtime.FindConnectionById(service.GUID)?.SetStatus(ConnectionState.DISCONNECTED);
                dramevel.nw.nwbc.config.ServiceLandscape.Landscape.Instance.DeleteService(service);
            }
        }

        [Fact]
        public void TheRuntimesRequestsAfterALogonCarryItsSessionCookie()
        {
            // During logon the screen stores this cookie, with its path attribute, for the
            // connection URL.
            var runtime = new FederatedRuntime(new TestShell { SessionCookie = "SAP_SESSIONID_DEV=S1; path=/" });
            var connection = (NwbcConnection)runtime.FindConnectionById("g-dev");
            connection.SetStatus(ConnectionState.DISCONNECTED);
            runtime.ActivateConnection("g-dev", null);

            // A later runtime request should carry only the cookie's name and value, without the
            // path attribute.
            connection.RequestExtIntConversion("mode=1", "<fields/>");

            // The key is the server path plus sapguiconversion, the path the request was sent to.
            Assert.Equal("SAP_SESSIONID_DEV=S1", _fixture.Cookies[new Uri(_fixture.ServerUrl).AbsolutePath + "sapguiconversion"]);
        }

        [Fact]
        public void TheLogoffRequestWithoutAConnectionCarriesTheCookieStoredForItsUrl()
        {
            string url = _fixture.ServerUrl + "logoff";
            // The cookie is stored for the logoff URL's path, with no connection involved.
            dramevel.nw.nwbc.util.cookiestore.CookieHandler.Instance.OnExternalResponse(
                dramevel.nw.nwbc.util.cookiestore.CookieHandler.Instance.GetInternalCookieStore().ID, url, "SAP_SESSIONID_LOGOFF=S2; path=" + new Uri(url).AbsolutePath);
            var answered = new System.Threading.ManualResetEventSlim();

            // The callback signals the answer, and the test waits for that signal before reading
            // the Cookie header the server got.
            WebUtil.AsyncDoHttpRequest(response => { answered.Set(); return null; }, url, null, null, false);

            Assert.True(answered.Wait(10000));
            Assert.Equal("SAP_SESSIONID_LOGOFF=S2", _fixture.Cookies[new Uri(url).AbsolutePath]);
        }

        [Fact]
        public void FindsConnectionsByNameIdAndServer()
        {
            var runtime = new FederatedRuntime(new TestShell());

            // Connections keep the landscape order and leave out the search providers.
            Assert.Equal(new[] { "DEV", "BROKEN", "FLP", "OFF" }, runtime.Connections.Select(c => c.Name));
            // Ids match whatever their case: G-DEV finds g-dev.
            Assert.Equal("DEV", runtime.FindConnectionById("G-DEV").Name);
            Assert.Equal("g-dev", runtime.FindConnection("DEV").LandscapeService.GUID);
            Assert.Null(runtime.FindConnection(null));

            // The first connection on the same scheme, host and port; another port or scheme is another server.
            Uri server = new Uri(_fixture.ServerUrl);
            // DEV and FLP share this server, and DEV comes first in the landscape, so DEV is the
            // match.
            Assert.Equal("DEV", runtime.FindConnectionByUrl("http://127.0.0.1:" + server.Port + "/other/path?x=1").Name);
            Assert.Null(runtime.FindConnectionByUrl("https://127.0.0.1:" + server.Port + "/"));
            Assert.Null(runtime.FindConnectionByUrl("http://127.0.0.2:" + server.Port + "/"));

            // A start URL of an unknown server makes a temporary connection that is found afterwards.
            Connection temporary = runtime.GetOrCreateConnectionForStartup("http://127.0.0.1:9/x/", null);
            // No entry uses this server, so a temporary connection is made for it.
            Assert.True(temporary.IsTemporaryConnection);
            Assert.IsType<NwbcConnection>(temporary);
            // Another path on the same server returns that same temporary connection.
            Assert.Same(temporary, runtime.GetOrCreateConnectionForStartup("http://127.0.0.1:9/y", null));
        }
    
        [Fact]
        public void ASearchProviderAPageAnnouncesIsReadFromItsDescription()
        {
            var runtime = new FederatedRuntime(new TestShell());
            string url = new Uri(new Uri(_fixture.ServerUrl), "/opensearch.xml").ToString();
            // Providers are kept per URL, so a second call with another name returns the same
            // object.
            OpenSearchProvider provider = DynamicOpenSearchProvider.GetOrCreateOpenSearchProvider(url, null, "n1");
            Assert.Same(provider, DynamicOpenSearchProvider.GetOrCreateOpenSearchProvider(url, null, "n2"));

            // Resolution downloads the description and fills in the name and templates.
            runtime.ResolveDynamicOpenSearchServicesInBackground(provider).Wait();

            Assert.Equal("Orders", provider.DisplayName);
            // The HTML template is used: the term is encoded with %20, and the optional startPage
            // becomes empty.
            Assert.Equal("http://127.0.0.1/find?q=a%20b&p=", provider.CreateSearchUrl("a b"));
            runtime.ResetSearchProviders();
            // Resetting the providers also clears the dynamic ones.
            Assert.Empty(DynamicOpenSearchProvider.GetProviders());
        }

        [Fact]
        public void TheSpeedBarSearchesWithTheEnabledProvidersInTheUsersOrderThenTheDesktopAndThePagesSearch()
        {
            var shell = new TestShell();
            var runtime = new FederatedRuntime(shell);
            Connection connection = runtime.ActivateConnection("g-dev", null);
            // Sort priorities are stored per name and GUID for DEV and put Wiki (0) before Find
            // (1).
            Settings.INSTANCE.Store("SP_SortPrio_Wiki_g-wiki", "0", "DEV");
            Settings.INSTANCE.Store("SP_SortPrio_Find_g-find", "1", "DEV");
            var page = DynamicOpenSearchProvider.GetOrCreateOpenSearchProvider(new Uri(new Uri(_fixture.ServerUrl), "/opensearch.xml").ToString(), connection, "n1");
            page.Resolve();
            // The session's page provider is the one that comes last in the list.
            var session = new Session(null) { DynamicSearchProvider = page };

            var services = runtime.GetSearchServices(session);

            string desktop = Translation.Get(NwbcTextID.SH_SEARCH_DESKTOP);
            // The order is the enabled landscape providers by priority, then desktop search, then
            // the page's provider. Favorites and recents, which has no action URL, is not in the
            // list.
            Assert.Equal(new[] { "Wiki", "Find", desktop, "Orders" }, services.Select(s => s.Name));
            // Wiki's {searchTerms} is replaced by the encoded term, while Find's URL ends with q=,
            // so the term is appended to it.
            Assert.Equal("http://127.0.0.1/wiki?q=a%20b", ((ClassicCanvasSearchService)services[0]).GetSearchNode("a b").Url);
            Assert.Equal("http://127.0.0.1/find?q=a%20b", ((ClassicCanvasSearchService)services[1]).GetSearchNode("a b").Url);
            ((StandaloneSearchService)services[2]).TriggerSearch("report");
            // The desktop entry hands the term to the shell unchanged.
            Assert.Equal("report", shell.DesktopSearched);
            Assert.Equal("http://127.0.0.1/find?q=x&p=", ((ClassicCanvasSearchService)services[3]).GetSearchNode("x").Url);

            // What the search provider page switches off is gone once it reset the searches; a built-in follows its flag.
            Settings.INSTANCE.Store("SP_IsEnabled_Wiki_g-wiki", "False", "DEV");
            Settings.INSTANCE.Store("SP_IsEnabled_Favorites and recents_g-fav", "False", "DEV");
            // The stored switches apply only once ResetSearchProviders rebuilds the list, and
            // without a session there is no page provider.
            runtime.ResetSearchProviders();
            Assert.Equal(new[] { "Find", desktop }, runtime.GetSearchServices(null).Select(s => s.Name));
            // Favorites and recents is switched off by its SP_IsEnabled setting, while standard
            // navigation, with no setting stored here, stays on.
            Assert.False(runtime.IsSearchProviderEnabled(NwbcTextID.SH_FAVORITES_AND_RECENTS, CfgEnums.FRONTEND_FAVORITES_RECENTS_SEARCH_ENABLED));
            Assert.True(runtime.IsSearchProviderEnabled(NwbcTextID.SH_STANDARD_NAVIGATION_ITEMS, CfgEnums.STANDARD_NAVIGATION_SEARCH_ENABLED));
        }

        [Fact]
        public void ASearchProviderTheLandscapeSwitchesOffIsOfferedOnlyOnceTheUserSwitchesItOn()
        {
            var runtime = new FederatedRuntime(new TestShell());
            runtime.ActivateConnection("g-dev", null);
            var mail = new LandscapeServiceSearchProvider(true, "g-mail") { Name = "Mail" };
            mail.GetPropertyById(CfgEnums.SERVICE_ACTION_SERVICE).Value = "http://127.0.0.1/mail?q=";
            // The landscape itself marks this new provider as disabled.
            mail.GetPropertyById(CfgEnums.SERVICE_ACTION_IS_ENABLED).Value = "false";
            Landscape.Instance.AddSearchProviderService(mail);
            try
            {
                // While the landscape disables it, the provider is left out.
                Assert.DoesNotContain("Mail", runtime.GetSearchServices(null).Select(s => s.Name));
                // A user setting of True overrides the landscape once the providers are reset.
                Settings.INSTANCE.Store("SP_IsEnabled_Mail_g-mail", "True", "DEV");
                runtime.ResetSearchProviders();
                Assert.Contains("Mail", runtime.GetSearchServices(null).Select(s => s.Name));
            }
            finally
            {
                // Removes the provider from the shared landscape so that later tests do not see
                // it.
                Landscape.Instance.DeleteService(mail);
            }
        }
    }
}
