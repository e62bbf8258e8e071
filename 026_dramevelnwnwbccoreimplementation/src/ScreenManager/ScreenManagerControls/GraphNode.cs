using System.Windows;
using System.Windows.Controls;
using dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerData;
using dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenmanagerLogic;

namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerControls
{
    /// <summary>
    /// One window of the window manager's graph: a button with the window's thumbnail and title
    /// (from its template: nodeButton, closeButton, zoomButton, historyButton, thumbnail), placed by
    /// the tree layout with its child windows above it.
    /// </summary>
    internal class GraphNode : Control, ITreeNode
    {
        private readonly TreeNodeGroup _children = new TreeNodeGroup();

        private static readonly ControlTemplate TEMPLATE = CreateTemplate();

        public GraphNode(bool isVisible)
        {
            Visibility = isVisible ? Visibility.Visible : Visibility.Hidden;
            RenderTransform = new System.Windows.Media.TranslateTransform();
            Template = TEMPLATE;
        }

        /// <summary>The node's look: the thumbnail on a button with the title below, a close button at its corner.</summary>
        private static ControlTemplate CreateTemplate()
        {
            var thumbnail = new FrameworkElementFactory(typeof(Thumbnail), "thumbnail");
            thumbnail.SetValue(WidthProperty, 160.0);
            thumbnail.SetValue(HeightProperty, 100.0);
            var title = new FrameworkElementFactory(typeof(TextBlock));
            title.SetBinding(TextBlock.TextProperty, new System.Windows.Data.Binding("Title"));
            var content = new FrameworkElementFactory(typeof(StackPanel));
            content.AppendChild(thumbnail);
            content.AppendChild(title);
            var nodeButton = new FrameworkElementFactory(typeof(Button), "nodeButton");
            nodeButton.AppendChild(content);
            var closeButton = new FrameworkElementFactory(typeof(Button), "closeButton");
            closeButton.SetValue(ContentControl.ContentProperty, "X");
            closeButton.SetValue(HorizontalAlignmentProperty, HorizontalAlignment.Right);
            closeButton.SetValue(VerticalAlignmentProperty, VerticalAlignment.Top);
            var root = new FrameworkElementFactory(typeof(Grid));
            root.AppendChild(nodeButton);
            root.AppendChild(closeButton);
            return new ControlTemplate(typeof(GraphNode)) { VisualTree = root };
        }

        public Screen Screen
        {
            get => DataContext as Screen;
            set => DataContext = value;
        }

        /// <summary>The place the node was arranged at last.</summary>
        public Point Offset { get; set; }

        /// <summary>Set once the line to the node's children was drawn in the current render pass.</summary>
        public bool OutPlugDrawn { get; set; }

        public object PrivateNodeInfo { get; set; }

        public TreeNodeGroup TreeChildren => _children;

        public double TreeWidth => DesiredSize.Width;

        public double TreeHeight => DesiredSize.Height;

        public bool Collapsed => false;

        /// <summary>Lets go of the window's thumbnail when the node leaves the graph.</summary>
        internal void UnloadNode()
        {
            (Template?.FindName("thumbnail", this) as Thumbnail)?.Release();
            DataContext = null;
        }
    }

    /// <summary>A node of the graph with the points its connector lines start and end at.</summary>
    internal class GraphNodeInfo
    {
        public GraphNodeInfo(GraphNode node)
        {
            Node = node;
            node.PrivateNodeInfo = this;
        }

        public GraphNode Node { get; }

        public Point TopCenter => new Point(Node.Offset.X + Node.DesiredSize.Width / 2, Node.Offset.Y);

        public Point BottomCenter => new Point(Node.Offset.X + Node.DesiredSize.Width / 2, Node.Offset.Y + Node.DesiredSize.Height);
    }
}
