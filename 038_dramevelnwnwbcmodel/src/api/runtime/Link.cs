using System.Collections.Generic;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.httpruntime.core
{
    /// <summary>An entry of the tree of links associated with a tab's application (related applications of the back end).</summary>
    public class Link
    {
        public Link(string id, string displayName, string url, CanvasAppType type, Node node, Link parent)
        {
            Id = id;
            DisplayName = displayName;
            Url = url;
            Type = type;
            Node = node;
            Parent = parent;
        }

        public string Id { get; }

        public string DisplayName { get; }

        public string Url { get; }

        public CanvasAppType Type { get; }

        /// <summary>The node the link opens.</summary>
        public Node Node { get; }

        public Link Parent { get; }

        public List<Link> Children { get; } = new List<Link>();

        public bool IsDisabled => Node != null && Node.IsDisabled;

        public override string ToString() => DisplayName + " (" + Url + ")";
    }
}
