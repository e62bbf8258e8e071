using System;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.runtime.implementation
{
    /// <summary>Where a navigation goes among the connections of the federated runtime.</summary>
    public static class FederatedRuntimeUtil
    {
        /// <summary>Whether the url is one of a portal's (its path runs through the portal runtime, /irj/).</summary>
        public static bool IsPortalUrl(string url) => model.runtime.BaseUrlUtil.IsPortalUrl(url);

        /// <summary>
        /// When the node of the navigation opens a URL of another connection's server (a remote system reached from
        /// this one), hands that connection to <paramref name="onSubConnection"/>.
        /// </summary>
        public static void DetectRemoteNavigation(NavigationContext context, WebUtil.AsyncDelegateSubConnection onSubConnection)
        {
            Node node = context?.Node;
            if (node == null || FederatedRuntime.INSTANCE == null || !Uri.TryCreate(node.Url, UriKind.Absolute, out Uri uri))
            {
                return;
            }

            foreach (Connection connection in FederatedRuntime.INSTANCE.Connections)
            {
                if (connection != node.Connection && Uri.TryCreate(connection.Url, UriKind.Absolute, out Uri server)
                    && uri.Port == server.Port && string.Equals(uri.Host, server.Host, StringComparison.OrdinalIgnoreCase))
                {
                    onSubConnection?.Invoke(connection);
                    return;
                }
            }
        }
    }
}
