using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.httpruntime.navigation.portal
{
    /// <summary>A node of a portal's navigation (its classical pages are opened by resolving their URL through the connection).</summary>
    public class PortalNode : MutableNode
    {
        public PortalNode(Connection connection, string displayName, string id, string url, CanvasAppType canvAppType)
            : base(connection, displayName, id, url, canvAppType)
        {
        }
    }
}
