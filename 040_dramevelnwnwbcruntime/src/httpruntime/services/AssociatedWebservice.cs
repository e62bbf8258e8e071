using System.Collections.Generic;
using System.Linq;
using dramevel.nw.nwbc.httpruntime.navigation.core;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.runtime;

namespace dramevel.nw.nwbc.httpruntime.services
{
    /// <summary>The applications associated with a navigation target: those its node has for the side panel.</summary>
    public static class AssociatedWebservice
    {
        /// <summary>The side panel applications of the node the search names (empty when it names none or none is found).</summary>
        public static List<Node> GetAssociated(SearchParams query)
        {
            if (query == null || !query.NodeId.IsSet() || RuntimeServices.Nodes == null)
            {
                return new List<Node>();
            }
            Node node = RuntimeServices.Nodes.FindNodeById(query.NodeId).GetAwaiter().GetResult();
            return node?.SidePanelApplications.ToList() ?? new List<Node>();
        }
    }
}
