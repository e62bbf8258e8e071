using System.Collections.Generic;
using System.Threading.Tasks;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.runtime.implementation
{
    /// <summary>
    /// A runtime with no back end: it holds connections made up by the program, such as <see cref="TEMP_CONNECTION"/>,
    /// which stands for a system that another process (a shell window the desktop agent knows) is connected to.
    /// </summary>
    public class SyntheticRuntime : Runtime
    {
        public static readonly SyntheticRuntime INSTANCE = new SyntheticRuntime();

        public static readonly Connection TEMP_CONNECTION = new SyntheticConnection("TEMP_CONNECTION", INSTANCE);

        /// <summary>The connection of web pages and local side panels that belong to no back end.</summary>
        public static readonly Connection WEB_CONNECTION = new SyntheticConnection("WEB_CONNECTION", INSTANCE);

        private readonly List<Connection> _connections = new List<Connection>();

        public override string Name => "SyntheticRuntime";

        public override List<Connection> Connections => _connections;

        public override List<Connection> LoadConnections() => _connections;

        private class SyntheticConnection : Connection
        {
            public SyntheticConnection(string name, Runtime runtime) : base(name, runtime, null)
            {
                IsTemporaryConnection = true;
            }

            /// <summary>There is nothing to log on to: the connection counts as connected.</summary>
            public override Task Connect(SncSsoLogonMode sncssoMode, CanvasWindowId windowId)
            {
                SetStatus(ConnectionState.CONNECTED);
                return Task.FromResult(0);
            }
        }
    }
}
