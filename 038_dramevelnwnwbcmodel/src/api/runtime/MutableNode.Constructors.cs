using System.Collections.Generic;

namespace dramevel.nw.nwbc.model.api.runtime
{
    public partial class MutableNode
    {
        /// <summary>A node of a connection that is not known by id (its texts and URL are set later).</summary>
        public MutableNode(Connection connection) : this(connection, null)
        {
        }

        /// <summary>A node known by its id only (its texts and URL are set later).</summary>
        public MutableNode(Connection connection, string id) : this(connection, null, id, null, CanvasAppType.None)
        {
        }

        /// <summary>A node placed under <paramref name="parent"/>, whose children are already known (<paramref name="childrenLoaded"/>).</summary>
        public MutableNode(Connection connection, Node parent, string displayName, string id, string url, CanvasAppType canvAppType, bool childrenLoaded)
            : this(connection, displayName, id, url, canvAppType)
        {
            Parent = parent;
            ChildrenLoaded = childrenLoaded;
        }

        /// <summary>As above, with those children (they stay children of their own parent too).</summary>
        public MutableNode(Connection connection, Node parent, string displayName, string id, string url, CanvasAppType canvAppType, bool childrenLoaded,
            IEnumerable<Node> children)
            : this(connection, parent, displayName, id, url, canvAppType, childrenLoaded)
        {
            _children.AddRange(children);
        }
    }
}
