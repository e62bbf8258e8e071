using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.httpruntime.login.api;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.runtime;
using dramevel.nw.nwbc.nwbcruntime.core;
using dramevel.nw.nwbc.remoting.implementation;
using ConnectionType = dramevel.nw.nwbc.model.api.runtime.ConnectionType;
using dramevel.nw.nwbc.runtime.implementation.history;
using dramevel.nw.nwbc.sapguiruntime.core;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.runtime.implementation
{
    /// <summary>
    /// The runtime of a program: it joins the runtimes of the kinds of back end (HTTP systems, GUI systems) and
    /// answers for all their connections, built from the landscape. It activates (logs on to) a connection and
    /// keeps the one the program works with.
    /// </summary>
    public partial class FederatedRuntime : IConnectionsService, INodesService, IRuntimeContentService
    {
        public static FederatedRuntime INSTANCE;

        private readonly IUiCallback _uiCallback;
        private readonly List<Runtime> _runtimes;

        public FederatedRuntime(IUiCallback uiCallback)
        {
            INSTANCE = this;
            _uiCallback = uiCallback;
            HttpRuntime.INSTANCE.UiCallback = uiCallback;
            _runtimes = new List<Runtime> { HttpRuntime.INSTANCE, SapGuiRuntime.Instance };
            RuntimeServices.Connections = this;
            RuntimeServices.Nodes = this;
            RuntimeServices.RuntimeContent = this;
            RuntimeServices.Fiori = fioriruntime.core.FioriService.INSTANCE;
            RuntimeServices.FioriTestPage = fioriruntime.core.FioriTestPageService.INSTANCE;
            RuntimeServices.Joule = fioriruntime.core.JouleService.INSTANCE;
            uiCallback?.SetRuntime(this);
        }

        /// <summary>The root of the navigation content of all connections (the menus hang below it).</summary>
        public static readonly Node VIRTUAL_ROOT = new Node(null, "VIRTUAL_ROOT", "VIRTUAL_ROOT", null, CanvasAppType.None);

        /// <summary>The logon language of the active connection, for the texts of the program; null before a logon.</summary>
        public static string LoginLanguageForTranslationRefill => INSTANCE?.ActivePrimaryConnection?.Language;

        public RecentsManager RecentsManager { get; } = new RecentsManager();

        public RecentSystemsManager RecentSystemsManager { get; } = new RecentSystemsManager();

        /// <summary>The menu trees of the active connection.</summary>
        public Node MenuTree { get; } = new Node(null, "Menu", "MenuTree", null, CanvasAppType.None);

        public Node HelpTree { get; } = new Node(null, "Help", "HelpTree", null, CanvasAppType.None);

        public Node PersonalizationTree { get; } = new Node(null, "Personalize", "PersonalizationTree", null, CanvasAppType.None);

        /// <summary>True once a connection was activated.</summary>
        public bool IsStarted { get; private set; }

        /// <summary>Set when the program was started from a support (OSS) link.</summary>
        public bool IsOssConnection { get; set; }

        /// <summary>The connection of a system reached through the active one (for example from a portal page).</summary>
        public Connection ActiveRemoteConnection { get; set; }

        public bool IsPortal => ActivePrimaryConnection?.Type == ConnectionType.CONNECTION_TYPE_PORTAL;

        public string ClientVersion => Assembly.GetExecutingAssembly().GetName().Version.ToString();

        /// <summary>The connection of the system logged on to last (from the recent systems).</summary>
        public Connection LastUsedConnection =>
            RecentSystemsManager.GetRecentSystems(1).Select(s => FindConnectionById(s.ServiceGuid)).FirstOrDefault();

        /// <summary>The connections of all runtimes, HTTP systems first.</summary>
        public List<Connection> Connections => _runtimes.SelectMany(r => r.Connections).ToList();

        /// <summary>The connection the program is logged on to and works with; null before a logon.</summary>
        public Connection ActivePrimaryConnection { get; private set; }

        public Connection ActiveConnection => ActivePrimaryConnection;

        public string ActivePrimaryConnectionUrl => ActivePrimaryConnection?.Url;

        public string ActivePrimaryLogonUser => ActivePrimaryConnection?.CurrentUser;

        /// <summary>The settings scope of the active connection: the GUID of its landscape service (else its name).</summary>
        public string ActiveConnectionSettingsScope => ActivePrimaryConnection?.LandscapeService?.GUID ?? ActivePrimaryConnection?.Name;

        public string ConvertedLoginLanguage => ActivePrimaryConnection?.Language;

        Node INodesService.FederatedVirtualRoot => VIRTUAL_ROOT;

        Node INodesService.IndexPageNode => GetIndexPageNode();

        Node INodesService.NewTabPageNode => GetNewTabPageNode();

        Node INodesService.NewFioriPageNode => GetNewFioriPageNode();

        Node INodesService.EasyAccessPageNode => null;

        Task<Node> INodesService.FindNodeById(string id) => Task.FromResult(GetNavigationNode(id, true));

        IList<object> IRuntimeContentService.GetRecentsLru() => RecentsManager.GetRecentsLru().Cast<object>().ToList();

        IList<object> IRuntimeContentService.GetRecentsMfu() => RecentsManager.GetRecentsMfu().Cast<object>().ToList();

        /// <summary>The connections that are logged on.</summary>
        public List<Connection> ActiveConnections => Connections.Where(IsOnline).ToList();

        /// <summary>Raised when the content (connections, menus) changed, for example after a connection was activated.</summary>
        public event EventHandler RuntimeContentChanged;

        public void EvContentChanged() => RuntimeContentChanged?.Invoke(this, EventArgs.Empty);

        /// <summary>A session was closed (for example after it was idle): its canvas is closed in the shell.</summary>
        public void EvCloseSession(SessionId sessionId)
        {
            (_uiCallback as IShellUiCallback)?.CloseCanvas(sessionId);
        }

        /// <summary>True while no connection brought navigation content.</summary>
        public bool HasEmptyContent() => !VIRTUAL_ROOT.HasChildren && !MenuTree.HasChildren;

        /// <summary>Reads the connections of the landscape again (after the configuration changed).</summary>
        public void InitializeRuntimeStatesFromConfig() => HttpRuntime.INSTANCE.Reload();

        public string GetConnectionUrl(Connection connection) => connection?.Url;

        private Node _indexPageNode;
        private Node _newTabPageNode;

        public Node GetIndexPageNode() =>
            _indexPageNode ?? (_indexPageNode = new MutableNode(SyntheticRuntime.WEB_CONNECTION, "Index", ContentNodeEnum.GetString(ContentNode.INDEX_PAGE), "sapbc://index", CanvasAppType.SAP_NWBC_TAB_TYPE_INDEXPAGE));

        public Node GetNewTabPageNode() =>
            _newTabPageNode ?? (_newTabPageNode = new MutableNode(SyntheticRuntime.WEB_CONNECTION, "New Tab", ContentNodeEnum.GetString(ContentNode.NEW_TAB_PAGE), "sapbc://newtab", CanvasAppType.SAP_NWBC_TAB_TYPE_NEWTABPAGE));

        private Node _newFioriPageNode;

        /// <summary>The launchpad of the active Fiori connection (its new tab page); null while no Fiori connection is active.</summary>
        public Node GetNewFioriPageNode()
        {
            if (!(ActivePrimaryConnection is FioriConnection connection))
            {
                return null;
            }
            if (_newFioriPageNode?.Connection != connection)
            {
                _newFioriPageNode = new MutableNode(connection, connection.Name, "FLP:" + connection.Name, connection.Url, CanvasAppType.FioriLaunchpad);
            }
            return _newFioriPageNode;
        }

        /// <summary>A node of the navigation content (or a start page) by its id; with <paramref name="deep"/> the whole tree is searched.</summary>
        public Node GetNavigationNode(string nodeId, bool deep)
        {
            foreach (Node node in new[] { GetIndexPageNode(), GetNewTabPageNode() })
            {
                if (node.Id == nodeId)
                {
                    return node;
                }
            }

            return new[] { VIRTUAL_ROOT, MenuTree, HelpTree, PersonalizationTree }.Select(n => FindNode(n, nodeId, deep)).FirstOrDefault(n => n != null);
        }

        private static Node FindNode(Node parent, string nodeId, bool deep)
        {
            foreach (Node child in parent.Children)
            {
                Node found = child.Id == nodeId ? child : deep ? FindNode(child, nodeId, true) : null;
                if (found != null)
                {
                    return found;
                }
            }

            return null;
        }

        /// <summary>The connection a URL (or a connection name) belongs to.</summary>
        public Connection FindConnectionByContext(RuntimeContextKey key, string value) =>
            key == RuntimeContextKey.URL ? HttpRuntime.INSTANCE.FindSubConnectionByUrl(value) ?? FindConnectionByUrl(value) : FindConnection(value);

        /// <summary>A logged-on connection on the server of the URL.</summary>
        public Connection FindActiveConnectionByUrl(string url)
        {
            Connection connection = FindConnectionByUrl(url);
            return connection != null && IsOnline(connection) ? connection : null;
        }

        public Connection FindSubConnectionByUrl(string url) => HttpRuntime.INSTANCE.FindSubConnectionByUrl(url);

        /// <summary>
        /// The connection for a start URL: the landscape's connection on that server, else a temporary HTTP connection
        /// with the client and language of the link (it is not saved in the landscape).
        /// </summary>
        public Connection GetOrCreateConnectionForStartup(string url, SapNwbcUrl sapNwbcUrl)
        {
            Connection connection = FindConnectionByUrl(url);
            if (connection != null)
            {
                return connection;
            }

            LandscapeService service = sapNwbcUrl?.ConnectionType == remoting.implementation.ConnectionType.Fiori
                ? (LandscapeService)new LandscapeServiceFiori()
                : new LandscapeServiceNwbc();
            service.ToBeSaved = false;
            service.Name = new Uri(url).Authority;
            service.Url = url;
            var temporary = NwbcConnection.Create(HttpRuntime.INSTANCE, service);
            temporary.IsTemporaryConnection = true;
            temporary.Client = sapNwbcUrl?.AbapClient;
            temporary.Language = sapNwbcUrl?.Language;
            HttpRuntime.INSTANCE.Connections.Add(temporary);
            return temporary;
        }

        /// <summary>
        /// The node a sap-nwbc:// link opens on the connection: a transaction node (on the link's system) for a
        /// transaction, an object-based navigation node for OBN, else a node of the path on the link's server. A link for an application window opens
        /// in a new window.
        /// </summary>
        public Node ResolveNavigationUrl(Connection connection, SapNwbcUrl sapNwbcUrl)
        {
            Uri server = ConvertUtils.CreateUriAndDotEscape(sapNwbcUrl.LoginUrl ?? connection?.Url);
            string url = server == null ? sapNwbcUrl.ServerRelativePath : new Uri(server, "/" + sapNwbcUrl.ServerRelativePath).ToString();
            MutableNode node;
            switch (sapNwbcUrl.TargetType)
            {
                case TargetType.Transaction:
                    node = new httpruntime.navigation.core.AbapTransactionNode(connection, sapNwbcUrl.R3Transaction, server?.ToString());
                    break;
                case TargetType.OBN:
                    node = new httpruntime.navigation.core.ObnNode(connection, sapNwbcUrl.ServerRelativePath, "OBN:" + sapNwbcUrl.ServerRelativePath, url);
                    break;
                default:
                    node = new MutableNode(connection, sapNwbcUrl.ServerRelativePath, "SYNTH:" + sapNwbcUrl.ServerRelativePath, url,
                        sapNwbcUrl.TargetType == TargetType.WDA ? CanvasAppType.WEBDYNPRO_WINDOW : CanvasAppType.Web);
                    break;
            }

            node.Change.NavigationMode = sapNwbcUrl.OpenAppWindow ? LsapiNavMode.NewWindow : LsapiNavMode.Standard;
            return node;
        }

        /// <summary>Reads the description of a search provider a page announced, in the background.</summary>
        public Task ResolveDynamicOpenSearchServicesInBackground(httpruntime.services.OpenSearchProvider provider) =>
            httpruntime.services.DynamicOpenSearchProvider.ResolveInBackground(provider);

        /// <summary>Forgets the search providers pages announced, and the searches built from the settings (they are built again).</summary>
        public void ResetSearchProviders()
        {
            httpruntime.services.DynamicOpenSearchProvider.Reset();
            _searchServices = null;
        }

        public Connection FindOrCreateConnectionForSapShortcut(SapGuiRuntime runtime, SapShortcut shortcut) =>
            runtime.FindOrCreateTemporaryConnection(shortcut).GetAwaiter().GetResult();

        private static bool IsOnline(Connection connection) =>
            connection.Status.State == ConnectionState.Online || connection.Status.State == ConnectionState.CONNECTED;

        /// <summary>True when the connection (the active one for null) is logged on.</summary>
        public bool IsLoggedIn(Connection connection = null)
        {
            connection = connection ?? ActivePrimaryConnection;
            return connection != null && IsOnline(connection);
        }

        public Connection FindConnection(string name) =>
            name.IsSet() ? Connections.FirstOrDefault(c => c.Name == name) : null;

        /// <summary>The connection made from the landscape service with the GUID.</summary>
        public Connection FindConnectionById(string serviceGuid) =>
            serviceGuid.IsSet()
                ? Connections.FirstOrDefault(c => string.Equals(c.LandscapeService?.GUID, serviceGuid, StringComparison.OrdinalIgnoreCase))
                : null;

        /// <summary>The connection whose URL is on the same server (scheme, host and port) as the URL; null when none is.</summary>
        public Connection FindConnectionByUrl(string url) => Connections.FirstOrDefault(c => SecurityUtil.SameServer(url, c.Url));

        /// <summary>
        /// Logs on to the connection of the landscape service and makes it the active one; unless it is temporary, its
        /// service also becomes the last system of the user configuration file, which the next start logs on to. A logon
        /// that does not end connected throws <see cref="LogonUnsuccessfulException"/>.
        /// </summary>
        public Connection ActivateConnection(string serviceGuid, CanvasWindowId windowId, bool ignoreSso = false)
        {
            using (new Footprint(null, "serviceGuid=", serviceGuid, " ignoreSso=", ignoreSso))
            {
                Connection connection = FindConnectionById(serviceGuid) ??
                                        throw new ArgumentException("No connection for the landscape service " + serviceGuid);
                (_uiCallback as IShellUiCallback)?.SetBusyCursor(true);
                if (windowId == null)
                {
                    (_uiCallback as IShellUiCallback)?.ShowPreloadingWindow(connection.Name);
                }
                try
                {
                    connection.Connect(ignoreSso ? SncSsoLogonMode.SncNoSso : SncSsoLogonMode.Automatic, windowId).Wait();
                }
                catch (AggregateException e) when (e.InnerException is LogonUnsuccessfulException logonException)
                {
                    throw logonException;
                }
                catch (AggregateException e)
                {
                    throw new LogonUnsuccessfulException(connection, LogonState.ConnectionUnreachable, e.InnerException?.Message ?? e.Message);
                }
                finally
                {
                    (_uiCallback as IShellUiCallback)?.SetBusyCursor(false);
                    if (windowId == null)
                    {
                        (_uiCallback as IShellUiCallback)?.HidePreloadingWindow();
                    }
                }

                if (!IsOnline(connection))
                {
                    throw new LogonUnsuccessfulException(connection, LogonState.Failed, "Logon to " + connection.Name + " did not succeed.");
                }

                ActivePrimaryConnection = connection;
                IsStarted = true;
                RecentSystemsManager.AddRecentSystem(connection);
                if (!connection.IsTemporaryConnection)
                {
                    NwbcConfiguration.Instance.SetSinglePropertyValue(CfgEnums.LAST_SELECTED_SYSTEM_ID, connection.LandscapeService.GUID);
                    NwbcConfiguration.Instance.Save();
                }

                if (_uiCallback is IShellUiCallback shell)
                {
                    if (connection is NwbcConnection nwbcConnection && nwbcConnection.LoginData != null)
                    {
                        shell.NdaSetLoginData(nwbcConnection.LoginData);
                    }

                    if (windowId == null)
                    {
                        shell.CreateNewShellWindow();
                    }

                    shell.StartupFinished(connection, null);
                }

                EvContentChanged();
                return connection;
            }
        }
    }

    /// <summary>What a connection is looked up by.</summary>
    public enum RuntimeContextKey
    {
        URL,
        ConnectionName,
    }
}
