using RemotingConnectionType = dramevel.nw.nwbc.remoting.implementation.ConnectionType;

namespace dramevel.nw.nwbc.model.api.runtime
{
    public static class ConnectionTypeExtensions
    {
        /// <summary>The runtime connection type of a connection type given on the command line or in a link.</summary>
        public static ConnectionType ToRuntimeConnectionType(this RemotingConnectionType type)
        {
            if (type == RemotingConnectionType.Portal || type == RemotingConnectionType.Portal_Without_Login)
            {
                return ConnectionType.CONNECTION_TYPE_PORTAL;
            }

            return type == RemotingConnectionType.Fiori ? ConnectionType.FIORI : ConnectionType.HTTP;
        }
    }
}
