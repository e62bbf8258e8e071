/*
 * Keeps the single process-wide list of SAP GUI connections for the runtime. The list is built
 * lazily, on first use of Connections or FindConnection, from the SAP GUI and shortcut entries of
 * the landscape. After that, configuration add and delete events keep it in step, and shortcuts
 * that match no existing connection add temporary ones. Connections are matched to entries by both
 * name and GUID.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.remoting.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using ConnectionType = dramevel.nw.nwbc.model.api.runtime.ConnectionType;

namespace dramevel.nw.nwbc.sapguiruntime.core
{
    [ClassInterface(ClassInterfaceType.None)]
    public class SapGuiRuntime : Runtime
    {
        /// <summary>
        /// Created during static initialization; event handlers are attached only if the
        /// configuration instance already exists then.
        /// </summary>
        public static SapGuiRuntime Instance = new SapGuiRuntime();

        /// <summary>
        /// Null until first loaded; every path that reads or changes it goes through
        /// InitConnectionsFromConfig first.
        /// </summary>
        private List<Connection> _connections;

        private NwbcConfiguration _config;

        private SapGuiRuntime()
        {
            _config = NwbcConfiguration.Instance;
            registerEventHandlers(_config);
        }

        private void registerEventHandlers(NwbcConfiguration nwbcConfiguration)
        {
            if (nwbcConfiguration != null)
            {
                nwbcConfiguration.ServiceAdded += EvServiceAdded;
                nwbcConfiguration.ServiceDeleted += EvServiceDeleted;
            }
        }

        private void EvServiceDeleted(ConfigurationObject configurationobject)
        {
            // Non SAP GUI configuration objects are ignored.
            if (!(configurationobject is LandscapeServiceSapGui service))
            {
                return;
            }

            Connection serviceRuntimeConnection = FindConnection(service);
            // Online connections are kept even after their entry is deleted, so an active session
            // is not dropped.
            if (serviceRuntimeConnection != null &&
                serviceRuntimeConnection.Status.State != ConnectionState.Online &&
                _connections.Contains(serviceRuntimeConnection))
            {
                _connections.Remove(serviceRuntimeConnection);
            }
        }

        /// <summary>
        /// Adds a connection in Unknown state only when none with the same name and GUID exists, so
        /// a repeated event creates no duplicate.
        /// </summary>
        protected virtual void EvServiceAdded(LandscapeService service)
        {
            if (!(service is LandscapeServiceSapGui sapGuiService))
            {
                return;
            }

            Connection serviceRuntimeConnection = FindConnection(sapGuiService);
            if (serviceRuntimeConnection == null)
            {
                SapGuiConnection runtimeConnection = new SapGuiConnection(this, ConnectionState.Unknown,
                    ConnectionType.Netweaver_SapGui, sapGuiService);
                _connections.Add(runtimeConnection);
            }
        }

        public override string Name => "SapGuiRuntime: SAP NWBC Runtime for SAP GUI only connections";

        /// <summary>
        /// Each read ensures loading and returns the live list itself, so changes made by callers
        /// change the runtime's state.
        /// </summary>
        public override List<Connection> Connections
        {
            get
            {
                InitConnectionsFromConfig();
                return _connections;
            }
        }

        private void InitConnectionsFromConfig()
        {
            if (_connections == null)
            {
                _connections = LoadConnections();
            }
        }

        /// <summary>
        /// Builds a fresh list on every call without touching _connections. Shortcut entries are
        /// appended to the SAP GUI entries and become ordinary SAP GUI connections in Unknown
        /// state.
        /// </summary>
        public override List<Connection> LoadConnections()
        {
            using var footprint = new Footprint();

            List<Connection> connections = new List<Connection>();

            List<LandscapeServiceSapGui> sapGuiServices =
                Landscape.Instance.GetServices<LandscapeServiceSapGui>();
            List<LandscapeServiceShortcut> sapShortcuts =
                Landscape.Instance.GetServices<LandscapeServiceShortcut>();
            if (sapShortcuts.IsAny())
            {
                if (sapGuiServices == null)
                {
                    sapGuiServices = new List<LandscapeServiceSapGui>();
                }

                sapGuiServices.AddRange(sapShortcuts);
            }

            foreach (LandscapeServiceSapGui service in sapGuiServices)
            {
                SapGuiConnection serviceRuntimeConnection =
                    new SapGuiConnection(this, ConnectionState.Unknown, ConnectionType.Netweaver_SapGui, service);
                serviceRuntimeConnection.Type = ConnectionType.Netweaver_SapGui;
                connections.Add(serviceRuntimeConnection);
            }

            Log.Verbose("It was loaded: " + connections.Count() + " connections");

            return connections;
        }

        private Connection FindConnection(LandscapeServiceSapGui connection)
        {
            InitConnectionsFromConfig();
            // Connections without a landscape entry never match; both name and GUID must agree.
            return _connections.FirstOrDefault(sapguiConnection =>
                sapguiConnection.Name == connection.Name && sapguiConnection.LandscapeService != null &&
                sapguiConnection.LandscapeService.GUID.Equals(connection.GUID));
        }

        public async Task<Connection> FindOrCreateTemporaryConnection(SapShortcut sapShortcut)
        {
            // Returns the first connection, in list order, whose system id equals the shortcut's
            // and whose user, client and language pass IsEqualOnlyIfSet against the shortcut's
            // values.
            foreach (Connection connection in Connections)
            {
                if (connection.SystemId == sapShortcut.SystemId &&
                    connection.CurrentUser.IsEqualOnlyIfSet(sapShortcut.User) &&
                    connection.Client.IsEqualOnlyIfSet(sapShortcut.Client) &&
                    connection.Language.IsEqualOnlyIfSet(sapShortcut.Language))
                {
                    Log.Verbose($"Connection found (Name = {connection.Name}, SystemId = {connection.SystemId})");
                    return connection;
                }
            }

            // Without a system id the temporary connection is named "tmp".
            string sapId = sapShortcut.SystemId.IsSet() ? sapShortcut.SystemId : "tmp";
            Log.Verbose($"No fitting connection found. Need to create a temporary connection => {sapId}");

            LandscapeServiceSapGui tempService = new LandscapeServiceSapGui()
            {
                SystemID = sapShortcut.SystemId,
                User = sapShortcut.User,
                Client = sapShortcut.Client,
                Language = sapShortcut.Language
            };
            // The entry is marked not to be saved, and the connection below is flagged temporary.
            tempService.ToBeSaved = false;
            tempService.Name = sapId;

            // The local landscape is reloaded and awaited before the connection is created.
            await LandscapeLocal.Instance.LoadLandscapeAsXDocument();
            SapGuiConnection tempConnection =
                new SapGuiConnection(this, ConnectionState.Unknown, ConnectionType.Netweaver_SapGui, tempService);
            tempConnection.IsTemporaryConnection = true;
            // The list is already loaded here because the loop above read Connections.
            _connections.Add(tempConnection);

            return tempConnection;
        }
    }
}
