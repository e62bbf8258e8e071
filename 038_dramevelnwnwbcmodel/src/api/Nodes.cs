using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.model.api
{
    /// <summary>Nodes that stand for no application.</summary>
    public static class Nodes
    {
        /// <summary>The node of an empty navigation (a tab before its first navigation).</summary>
        public static readonly Node EMPTY = new Node(null, "", "", null, CanvasAppType.None);
    }
}
