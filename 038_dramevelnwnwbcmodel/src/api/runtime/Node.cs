using System;
using System.Collections.Generic;
using System.Linq;
using dramevel.nw.nwbc.runtime.implementation;

namespace dramevel.nw.nwbc.model.api.runtime
{
    /// <summary>
    /// A navigation node of a connection: an entry of its menus, favourites or history that opens an
    /// application (its URL, shown by the canvas its <see cref="CanvAppType"/> names).
    /// </summary>
    public partial class Node
    {
        protected readonly List<Node> _children = new List<Node>();

        public Node(Connection connection, string displayName, string id, string url, CanvasAppType canvAppType)
        {
            Connection = connection;
            DisplayName = displayName;
            Id = id;
            Url = url;
            CanvAppType = canvAppType;
        }

        public Connection Connection { get; protected set; }

        public string Id { get; protected set; }

        public string DisplayName { get; protected set; }

        public string Description { get; protected set; }

        public string Url { get; protected set; }

        public CanvasAppType CanvAppType { get; protected set; }

        public LsapiNavMode NavigationMode { get; protected set; }

        public Node Parent { get; protected set; }

        /// <summary>The menus this node belongs to (favourites, work centres, invisible server nodes ...).</summary>
        public FilterFlags Flags { get; set; }

        public bool IsDisabled { get; set; }

        public bool IsEmphasized { get; set; }

        public bool IsFavorite => (Flags & (FilterFlags.OnlyFavorites | FilterFlags.ShowFavorites)) != 0;

        public bool IsServiceMap => CanvAppType == CanvasAppType.SERVICE_MAP;

        public NodeIconUris IconUris { get; } = new NodeIconUris();

        /// <summary>Applications shown in the side panel next to this node's application.</summary>
        public List<Node> SidePanelApplications { get; protected set; } = new List<Node>();

        public IList<Node> Children => _children;

        public bool ChildrenLoaded { get; set; }

        public bool HasChildren => _children.Count > 0;

        public void AddChild(Node child)
        {
            child.Parent = this;
            _children.Add(child);
        }

        /// <summary>The children in one of the given menus (all of them for <see cref="FilterFlags.All"/>).</summary>
        public IList<Node> FilterChildren(FilterFlags flags) =>
            flags == FilterFlags.All ? _children.ToList() : _children.Where(c => (c.Flags & flags) != 0).ToList();

        /// <summary>Nodes are equal when they have the same id on the same connection.</summary>
        public override bool Equals(object obj) => obj is Node other && other.Id == Id && Equals(other.Connection, Connection);

        public override int GetHashCode() => (Id ?? "").GetHashCode();

        public override string ToString() => DisplayName + " [" + Id + "] " + Url;
    }

    /// <summary>A node the program makes or changes itself (for a start URL, a side panel, a copy of another node).</summary>
    public partial class MutableNode : Node
    {
        public MutableNode(Connection connection, string displayName, string id, string url, CanvasAppType canvAppType)
            : base(connection, displayName, id, url, canvAppType)
        {
            Change = new NodeChange(this);
        }

        /// <summary>A copy of a node (not of its children).</summary>
        public MutableNode(Node node) : this(node.Connection, node.DisplayName, node.Id, node.Url, node.CanvAppType)
        {
            Description = node.Description;
            NavigationMode = node.NavigationMode;
            Parent = node.Parent;
            Flags = node.Flags;
            SidePanelApplications = node.SidePanelApplications.ToList();
            foreach (NodeIconUri iconUri in node.IconUris.Values)
            {
                IconUris.AddOrReplaceIconUri(iconUri);
            }
        }

        /// <summary>The setters of the node's properties.</summary>
        public NodeChange Change { get; }

        /// <summary>True when the display name is still to be taken from the page the node opens.</summary>
        public bool DetermineDisplayNameLater { get; set; }

        public bool IsNavigationNode => Parent != null;

        public new Node Parent
        {
            get => base.Parent;
            set => base.Parent = value;
        }

        public new string Url
        {
            get => base.Url;
            set => base.Url = value;
        }

        public void UpdateDisplayName(string displayName)
        {
            DisplayName = displayName;
            DetermineDisplayNameLater = false;
        }

        public class NodeChange
        {
            private readonly MutableNode _node;

            internal NodeChange(MutableNode node)
            {
                _node = node;
            }

            public string DisplayName { get => _node.DisplayName; set => _node.DisplayName = value; }

            public string Description { get => _node.Description; set => _node.Description = value; }

            public string Url { get => _node.Url; set => _node.Url = value; }

            public CanvasAppType CanvAppType { get => _node.CanvAppType; set => _node.CanvAppType = value; }

            public LsapiNavMode NavigationMode { get => _node.NavigationMode; set => _node.NavigationMode = value; }

            public List<Node> SidePanelApplications { get => _node.SidePanelApplications; set => _node.SidePanelApplications = value; }
        }
    }

    /// <summary>An icon of a node: a URI (or icon name) of one kind.</summary>
    public class NodeIconUri
    {
        public NodeIconUri(string uri, NodeIconType type)
        {
            Uri = System.Uri.TryCreate(uri, UriKind.RelativeOrAbsolute, out Uri parsed) ? parsed : null;
            Type = type;
        }

        /// <summary>The icon's URI (an icon name is a relative one); null for none.</summary>
        public Uri Uri { get; }

        public NodeIconType Type { get; }

        /// <summary>The name of the icon: the last part of its URI.</summary>
        public string IconName => Uri?.OriginalString.Substring(Uri.OriginalString.LastIndexOfAny(new[] { '/', '\\' }) + 1);

        /// <summary>False once loading the icon failed.</summary>
        public bool IsValid { get; internal set; } = true;

        public override string ToString() => Type + ": " + Uri;
    }

    /// <summary>The icons of a node, one per kind; the best one is the valid one of the most preferred kind.</summary>
    public class NodeIconUris : Dictionary<NodeIconType, NodeIconUri>
    {
        public void AddOrReplaceIconUri(NodeIconUri iconUri) => this[iconUri.Type] = iconUri;

        public NodeIconUri GetIconUriByType(NodeIconType type) => TryGetValue(type, out NodeIconUri iconUri) ? iconUri : null;

        public bool ContainsIconUrisThisUrl(NodeIconType type, string url) => GetIconUriByType(type)?.Uri?.OriginalString == url;

        public void InvalidateIconUri(NodeIconType type)
        {
            if (TryGetValue(type, out NodeIconUri iconUri))
            {
                iconUri.IsValid = false;
            }
        }

        /// <summary>Marks the icons of that URL as failed to load.</summary>
        public void InvalidateIconUri(string url)
        {
            foreach (NodeIconUri iconUri in Values.Where(i => i.Uri != null && (i.Uri.OriginalString == url || (i.Uri.IsAbsoluteUri && i.Uri.AbsoluteUri == url))))
            {
                iconUri.IsValid = false;
            }
        }

        public NodeIconUri BestValidIconUri => Values.OrderBy(i => i.Type).FirstOrDefault(i => i.IsValid && !string.IsNullOrEmpty(i.Uri?.OriginalString));

        public string BestValidIconUrl => BestValidIconUri?.Uri?.OriginalString;
    }
}
