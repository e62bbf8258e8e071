using System.Threading.Tasks;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.model.runtime
{
    /// <summary>What the runtime layer tells the shell about its connections.</summary>
    public interface IConnectionsService
    {
        /// <summary>The connection of the active shell window; null before a logon.</summary>
        Connection ActiveConnection { get; }

        /// <summary>The settings scope of the active connection (values kept per system).</summary>
        string ActiveConnectionSettingsScope { get; }

        /// <summary>The logon language of the active connection as a culture name.</summary>
        string ConvertedLoginLanguage { get; }
    }

    /// <summary>The navigation nodes the runtime layer provides.</summary>
    public interface INodesService
    {
        Node FederatedVirtualRoot { get; }

        Node IndexPageNode { get; }

        Node NewTabPageNode { get; }

        Node NewFioriPageNode { get; }

        Node EasyAccessPageNode { get; }

        Task<Node> FindNodeById(string id);
    }

    public interface IJouleService
    {
        bool IsJouleBootstrapInfoAvailable { get; }

        string WebClientBridgeUrl { get; }
    }

    /// <summary>
    /// The services of the runtime layer the shell's views use. The runtime sets them when it starts; until
    /// then they are null.
    /// </summary>
    public static partial class RuntimeServices
    {
        public static IConnectionsService Connections { get; set; }

        public static INodesService Nodes { get; set; }

        public static IJouleService Joule { get; set; }
    }
}
