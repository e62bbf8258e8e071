using System;
using System.Linq;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.sapgui_com.api;

namespace dramevel.nw.nwbc.httpruntime.util
{
    public static partial class HttpRuntimeUtil
    {
        /// <summary>
        /// Client and language of the system a node's RFC destination names: the connection's own when it names the
        /// connection's system (same user), else those of the landscape's connection to that system; null when no
        /// connection reaches it.
        /// </summary>
        public static RfcDestinationDetails GetRfcDestinationDetails(HttpConnection connection, string systemName)
        {
            if (connection == null || string.IsNullOrEmpty(systemName))
            {
                return null;
            }
            if (string.Equals(connection.SystemId, systemName, StringComparison.OrdinalIgnoreCase))
            {
                return new RfcDestinationDetails { Client = connection.Client, Language = connection.Language, SameUser = true };
            }
            Connection target = FederatedRuntime.INSTANCE?.Connections.FirstOrDefault(c =>
                string.Equals(c.SystemId, systemName, StringComparison.OrdinalIgnoreCase) ||
                string.Equals(c.Name, systemName, StringComparison.OrdinalIgnoreCase));
            return target == null ? null : new RfcDestinationDetails { Client = target.Client, Language = target.Language, SameUser = false };
        }
    }
}
