using System;
using System.Threading.Tasks;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.runtime.implementation
{
    /// <summary>A recently opened node: enough to open it again, with how often and when it was used.</summary>
    public class Recent
    {
        public string NodeId { get; set; }

        public string DisplayName { get; set; }

        public string Url { get; set; }

        public CanvasAppType AppType { get; set; }

        /// <summary>The GUID of the landscape service of the node's connection; null for none.</summary>
        public string ConnectionGuid { get; set; }

        public string Postbody { get; set; }

        public string FavIconPath { get; set; }

        public string FavIconBase64 { get; set; }

        public int UseCount { get; set; }

        public DateTime LastUsed { get; set; }

        /// <summary>A node that opens the recent again, on its connection when the runtime knows it.</summary>
        public Task<Node> CreateNode()
        {
            Connection connection = FederatedRuntime.INSTANCE?.FindConnectionById(ConnectionGuid);
            return Task.FromResult<Node>(new MutableNode(connection, DisplayName, NodeId, Url, AppType));
        }

        public override string ToString() => DisplayName + " (" + UseCount + ") " + Url;
    }

    /// <summary>A system the user logged on to lately.</summary>
    public interface IRecentSystem
    {
        string ServiceGuid { get; }

        string ServiceName { get; }
    }
}
