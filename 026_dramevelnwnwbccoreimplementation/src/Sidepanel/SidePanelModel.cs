using System.Collections.Generic;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
    /// <summary>
    /// One side panel: a panel of the current navigation node (with
    /// its <see cref="Node"/>) or a local panel from the side panel settings (title and URL only).
    /// The canvas container that shows a panel is cached per model, so a panel keeps its page when
    /// it is moved between windows.
    /// </summary>
    internal class SidePanelModel : DataModel, ISortIndex
    {
        private static readonly Dictionary<SidePanelModel, PanelCanvasContainer> CONTAINERS = new Dictionary<SidePanelModel, PanelCanvasContainer>();

        private string _title;
        private string _panelUrl;
        private bool _isVisible = true;
        private bool _isDisconnected;
        private Node _parentNode;
        private Node _node;

        public SidePanelModel()
        {
        }

        /// <summary>A panel of a navigation node: its title, id and URL come from the side panel node.</summary>
        public SidePanelModel(Node node, Node parentNode)
        {
            Node = node;
            _parentNode = parentNode;
            Type = PanelType.NavigationNode;
        }

        /// <summary>A panel of a given kind showing a node (the data context viewer is a local panel with its own node).</summary>
        public SidePanelModel(Node node, PanelType type)
        {
            Node = node;
            Type = type;
        }

        public PanelType Type { get; set; }

        public string Id { get; set; }

        public int SortIndex { get; set; }

        public PanelState PanelState { get; set; }

        /// <summary>Set while the panel was moved in the list and its container has not reported Loaded yet.</summary>
        public bool IsPendingLoadedEvent { get; set; }

        /// <summary>Set when no container uses the panel any more, so it may be dropped.</summary>
        public bool CanBeReleased { get; set; }

        public Node Node
        {
            get => _node;
            set
            {
                _node = value;
                if (_node != null)
                {
                    Id = _node.Id;
                    Title = _node.DisplayName;
                    PanelUrl = _node.Url;
                }

                SendPropertyChanged("Node");
            }
        }

        public void SetParentNode(Node parentNode) => _parentNode = parentNode;

        /// <summary>The app type a local panel is opened with: a web page.</summary>
        public CanvasAppType CanavasAppType => _node?.CanvAppType ?? CanvasAppType.Web;

        public string Title
        {
            get => _title;
            set
            {
                _title = value;
                SendPropertyChanged("Title");
            }
        }

        public string PanelUrl
        {
            get => _panelUrl;
            set
            {
                _panelUrl = value;
                SendPropertyChanged("PanelUrl");
            }
        }

        public bool IsVisible
        {
            get => _isVisible;
            set
            {
                _isVisible = value;
                SendPropertyChanged("IsVisible");
            }
        }

        /// <summary>A disconnected panel stays open when the main canvas navigates elsewhere.</summary>
        public bool IsDisconnected
        {
            get => _isDisconnected;
            set
            {
                _isDisconnected = value;
                SendPropertyChanged("IsDisconnected");
            }
        }

        /// <summary>The key the panel chosen last for a main node is stored under: the connection and id of that node ("LocalSidePanel" without one).</summary>
        public string PersistenceIdentifier => _parentNode == null ? "LocalSidePanel" : _parentNode.Connection + _parentNode.Id;

        internal static void CachePanelContainer(SidePanelModel model, PanelCanvasContainer container)
        {
            if (model != null)
            {
                CONTAINERS[model] = container;
            }
        }

        internal static void RemoveCachedPanelCanvasContainer(SidePanelModel model)
        {
            if (model != null)
            {
                CONTAINERS.Remove(model);
            }
        }

        internal static PanelCanvasContainer GetCachedPanelCanvasContainer(SidePanelModel model) =>
            model != null && CONTAINERS.TryGetValue(model, out PanelCanvasContainer container) ? container : null;

        public override string ToString() => Title;
    }

    /// <summary>The separator between the node panels and the local panels in the panel list.</summary>
    internal class SeparatorDummyData : DataModel, ISortIndex
    {
        private bool _isVisible;

        public int SortIndex { get; set; }

        public bool IsVisible
        {
            get => _isVisible;
            set
            {
                _isVisible = value;
                SendPropertyChanged("IsVisible");
            }
        }
    }
}
