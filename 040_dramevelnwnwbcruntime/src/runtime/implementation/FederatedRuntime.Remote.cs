using System;
using System.Collections.Generic;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.runtime.implementation
{
    public partial class FederatedRuntime
    {
        /// <summary>The connections of remote systems (reached from pages of the active one) whose content the runtime offers, in order.</summary>
        private readonly List<Connection> _remoteProviders = new List<Connection>();

        /// <summary>Adds a remote system's connection to the content providers at that position (once); the content changed.</summary>
        public void AddProvidersByRemoteConnection(int position, Connection remoteConnection)
        {
            if (remoteConnection == null || _remoteProviders.Contains(remoteConnection))
            {
                return;
            }
            _remoteProviders.Insert(Math.Max(0, Math.Min(position, _remoteProviders.Count)), remoteConnection);
            EvContentChanged();
        }
    }
}
