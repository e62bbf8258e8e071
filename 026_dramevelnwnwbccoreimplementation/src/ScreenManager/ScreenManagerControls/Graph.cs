/*
 * Hosts the graph nodes supplied by the GraphLogic instance as visual children, positions them
 * with the root at the bottom, animates horizontal moves and draws the connectors. Changes to the
 * screen collection or the current screen go through BuildGraphTree to UpdateGraphTree, which
 * brings _nodes in line with GraphLogic.GetTreeNodes and then invalidates layout. MeasureOverride
 * gets the total size from GraphLogic.CalculateTree and sets _needrearrange. ArrangeOverride then
 * places each child, flipping Y and sliding moved nodes into place. Node button clicks reach this
 * class through handlers registered on GraphLogic.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;
using dramevel.nw.nwbc.util.trace;
using static dramevel.nw.nwbc.core.implementation.Ambits;
using dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenmanagerLogic;
using dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerData;
using System.Windows.Threading;
using Size = System.Windows.Size;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using Visibility = System.Windows.Visibility;

namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerControls
{
    /// <summary>
    /// Control which draws all nodes and creates graph connector
    /// </summary>
    internal class Graph : FrameworkElement
    {
        #region fields

        /// <summary>
        /// All graph nodes of currently rendered graph are added here
        /// </summary>
        private readonly List<GraphNode> _nodes = new List<GraphNode>();

        /// <summary>
        /// Source of tree nodes, root, node positions and connectors; set once in the constructor
        /// and shared by layout, rendering and event handling.
        /// </summary>
        private readonly GraphLogic _graphlogic;

        private DispatcherTimer _animationTimer = new DispatcherTimer();

        /// <summary>
        /// Size returned by both measure and arrange. When a root exists it is replaced by the
        /// CalculateTree result; otherwise it only grows, because each max starts from the previous
        /// value.
        /// </summary>
        private Size _totalSize = new Size(0, 0);

        private double scale = 1.0;

        ///<summary>
        /// Horizontal space between nodes
        /// </summary>
        private const double HorizontalSpace = 40;
        
        ///<summary>
        /// Horizontal space between sub-graphs
        /// </summary>
        private const double HorizontalSpaceSubtree = 35;

        ///<summary>
        /// Vertical space between nodes
        /// </summary>
        private const double VerticalSpace = 80;

        private const double BottomSpace = 50;

        /// <summary>
        /// Indicates whether the tree is being rebuilt (for multiple rebuilding situations at the same time)
        /// </summary>
        private bool isBuildingTree;

        /// <summary>
        /// True if the graph requires to be rearranged ( <c>ArrangeOverride</c> )
        /// </summary>
        private bool _needrearrange = true;

        /// <summary>
        /// Taken from GraphLogic.GetRootNode on each tree update and null until a current screen
        /// exists. Its X offset from the last arrange is the reference point for the slide
        /// animations.
        /// </summary>
        private GraphNode _rootNode;

        #endregion

        #region Properties

        /// <summary>
        /// A LayoutTransform rather than a RenderTransform, so measuring and arranging the parent
        /// account for the scaled size; setting the current value again creates no new transform.
        /// </summary>
        public double Scale
        {
            get
            {
                return scale;
            }
            set
            {
                if (scale != value)
                {
                    scale = value;
                    LayoutTransform = new ScaleTransform(scale, scale);
                }
            }
        }

        #endregion

        /// <summary>
        /// Screen events are subscribed only if AllScreens exists at construction; otherwise this
        /// instance never rebuilds on screen changes. Click handlers are assigned between BeginInit
        /// and EndInit and replace any handlers set before.
        /// </summary>
        public Graph()
        {
            _graphlogic = GraphLogic.GetInstance();
            _graphlogic.BeginInit();

            if (_graphlogic.AllScreens != null)
            {
                _graphlogic.AllScreens.ScreenCollectionChanged += OnScreenCollectionChanged;
                _graphlogic.AllScreens.CurrentScreenChanged += OnCurrentScreenChanged;
            }
            _graphlogic.GraphNodeClickHandler = OnGraphNodeClicked;
            _graphlogic.CloseClickHandler = OnGraphNodeCloseClicked;
            _graphlogic.HistoryClickHandler = OnGraphNodeHistoryClicked;
            _graphlogic.ZoomInClickHandler = OnGraphNodeZoomClicked;

            _graphlogic.EndInit();
        }

        /// <summary>
        /// Builds the node list before base raises Initialized, so the first measure pass already
        /// has children.
        /// </summary>
        protected override void OnInitialized(EventArgs e)
        {
            UpdateGraphTree();
            base.OnInitialized(e);
        }

        /// <summary>
        /// The visual children are exactly _nodes, so every AddVisualChild or RemoveVisualChild
        /// must be paired with the matching list change.
        /// </summary>
        protected override int VisualChildrenCount => _nodes.Count;

        protected override Visual GetVisualChild(int index)
        {
            return _nodes[index];
        }

        /// <summary>
        /// Each child is measured with infinite size to get its natural size. For example, children
        /// of 200x150 and 180x160 give 200x160 when there is no root.
        /// </summary>
        protected override Size MeasureOverride(Size availableSize)
        {
            Size infiniteSize = new Size(Double.PositiveInfinity, Double.PositiveInfinity);
            foreach (GraphNode child in _nodes)
            {
                child.Measure(infiniteSize);
                _totalSize = new Size(Math.Max(_totalSize.Width, child.DesiredSize.Width),
                    Math.Max(_totalSize.Height, child.DesiredSize.Height));
            }
            if (_rootNode != null)
            {
                // The tree layout uses 40 between sibling nodes, 80 between levels and 35 between
                // sub-trees, and the resulting size overrides the child maximum above.
                _totalSize = _graphlogic.CalculateTree(_rootNode, HorizontalSpace, VerticalSpace, HorizontalSpaceSubtree);
            }

            // Every measure forces the next arrange to reposition all children.
            _needrearrange = true;

            return _totalSize;
        }

        internal Point GetRootNodeBeforeArrangeOffset()
        {
            return this._rootNode.Offset;
        }

        /// <summary>
        /// Forces a measure, then converts the GraphLogic position to element coordinates with Y
        /// flipped. With total height 500, root height 100 and logic Y 0, the result Y is 400, so
        /// the root sits at the bottom.
        /// </summary>
        internal Point GetRootNodeArrangedPoint()
        {
            this.Measure(new Size(Double.PositiveInfinity, Double.PositiveInfinity));
            Point point = _graphlogic.GetNodePosition(_rootNode);
            point = new Point(point.X, this._totalSize.Height - this._rootNode.DesiredSize.Height - point.Y);
            return point;
        }

        protected override Size ArrangeOverride(Size finalSize)
        {
            if (_needrearrange)
            {
                #region Animation Calculations

                // Root X from the previous arrange, or 0 without a root; used to shift old child
                // positions by the root's own movement.
                double prevoffsetx = this._rootNode != null ? this._rootNode.Offset.X : 0;

                double xOffset = 0;
                foreach (GraphNode child in _nodes)
                {
                    Point beforeArrangeOffset = child.Offset;
                    Point offset = _graphlogic.GetNodePosition(child);

                    if (child == this._rootNode)
                    {
                        // Only children enumerated after the root see its new X. Children before
                        // it use 0, and the root is added first when it is new.
                        xOffset = offset.X;
                    }
                    // GraphLogic Y grows upward from the root, so it is mirrored against the total
                    // height.
                    offset = new Point(offset.X, this._totalSize.Height - child.DesiredSize.Height - offset.Y);

                    if (child != this._rootNode)
                    {
                        double offsetdiffwidth = this.DesiredSize.Width - ActualWidth;
                        double offsetdiffheight = this.DesiredSize.Height - ActualHeight;

                        // Old X is moved by the root's shift. For example, a root moving from 100
                        // to 160 takes a child at 300 to 360; if the new X is 340, the slide
                        // starts at +20 and ends at 0.
                        double newoffsetx = beforeArrangeOffset.X - prevoffsetx + xOffset;
                        beforeArrangeOffset = new Point(newoffsetx, beforeArrangeOffset.Y + (offsetdiffheight / 2));

                        // Only nodes whose X actually changes are animated; the root itself is
                        // never animated.
                        if ((beforeArrangeOffset.X - offset.X) != 0)
                        {
                            TranslateTransform translateTransform = new TranslateTransform();
                            child.RenderTransform = translateTransform;

                            // The thumbnail is set to hide false and close overlay false while
                            // sliding; the animation's Completed handler sets both back to true.
                            Thumbnail thumbnail = child.Template.FindName("thumbnail", child) as Thumbnail;
                            if (thumbnail != null)
                            {
                                thumbnail.OnThumbnailShowHideThumbnails(hide: false, showCloseOverlay: false);
                            }

                            translateTransform.BeginAnimation(
                                TranslateTransform.XProperty,
                                CreateAnimation(beforeArrangeOffset.X - offset.X, child));
                        }
                    }
                    #endregion

                    // Arrange always uses the final position; the slide is only a render offset.
                    // Offset is saved as the next pass's starting point, and OutPlugDrawn is
                    // cleared so each node's outgoing plug is drawn once in the next render.
                    child.Arrange(new Rect(offset, child.DesiredSize));
                    child.Offset = offset;
                    child.OutPlugDrawn = false;
                }
            }

            // Arrange passes without a new measure leave the children where they are.
            _needrearrange = false;
            return this._totalSize;
        }

        /// <summary>
        /// Animates from start to 0 over 300 ms, accelerating during the first 20%. On completion,
        /// removing the animation returns X to its base value 0. Setting node to null afterwards
        /// makes any later Completed call return early.
        /// </summary>
        private static DoubleAnimation CreateAnimation(double start, GraphNode node)
        {
            DoubleAnimation animation = new DoubleAnimation(start, 0, new Duration(TimeSpan.FromMilliseconds(300)));
            animation.AccelerationRatio = 0.2;
            animation.Completed += (a, b) =>
            {
                if (node == null)
                {
                    return;
                }
                //When switching to node in history, node is already animating
                //so its template is empty
                if (node.Template == null)
                {
                    node.ApplyTemplate();
                }
                if (node.Template != null)
                {
                    Thumbnail thumbnail = node.Template.FindName("thumbnail", node) as Thumbnail;
                    node.RenderTransform.BeginAnimation(TranslateTransform.XProperty, null);

                    if (thumbnail != null)
                    {
                        thumbnail.UpdateDWMLayout();
                        thumbnail.OnThumbnailShowHideThumbnails(true, true);
                    }
                }
                node = null;
            };
            return animation;
        }
        /// <summary>
        /// Content drawn here sits beneath the visual children, so connector lines pass under the
        /// node visuals.
        /// </summary>
        protected override void OnRender(DrawingContext drawingContext)
        {
            foreach (GraphConnector connector in _graphlogic.Connections)
            {
                connector.Draw(drawingContext);
            }
        }

        /// <summary>
        /// Wrapper for the real <c>UpdateGraphTree</c> method that is called whenever a rebuilding is triggered
        /// It forbids further calls to this instance until the current rebuild is finished
        /// </summary>
        private void BuildGraphTree()
        {
            // A rebuild requested while one is running, for example by a GraphBuild subscriber, is
            // dropped, not queued.
            if (isBuildingTree)
            {
                return;
            }
            isBuildingTree = true;
            this.UpdateGraphTree();
            this.InvalidateVisual();
            this.InvalidateArrange();
            this.InvalidateMeasure();
            this.OnGraphBuild();
            isBuildingTree = false;
            Log<WindowManager>.Debug("Window graph tree rebuilt!");
        }

        #region PrivateMethods

        /// <summary>
        /// Reevaluates the entire graph tree and rearranges if needed.
        /// </summary>
        private void UpdateGraphTree()
        {
            // Without screens or a current screen, the existing nodes are left unchanged.
            if (_graphlogic.AllScreens == null)
            {
                return;
            }
            if (_graphlogic.AllScreens.CurrentScreen == null)
            {
                return;
            }

            List<GraphNode> nodes = _graphlogic.GetTreeNodes();
            _rootNode = _graphlogic.GetRootNode();

            // The root is added before the other nodes, so it comes first in _nodes when newly
            // added.
            if (!_nodes.Contains(_rootNode))
            {
                AddNode(_rootNode);
            }
            if (nodes != null)
            {
                // Removals are collected first because removing from _nodes while enumerating it
                // would throw.
                List<GraphNode> toremove = new List<GraphNode>();
                foreach (GraphNode child in _nodes)
                {
                    //get removed nodes
                    if (!nodes.Contains(child))
                    {
                        toremove.Add(child);
                    }
                }

                foreach (GraphNode child in toremove)
                {
                    //remove removed nodes
                    RemoveNode(child);
                }

                foreach (GraphNode node in nodes)
                {
                    //add new nodes or update ones already there
                    if (node != _rootNode && !_nodes.Contains(node))
                    {
                        AddNode(node);
                    }

                }
            }
            else
            {
                // A null node list clears the graph and unloads every node.
                foreach (GraphNode child in _nodes)
                {
                    //remove removed nodes
                    this.RemoveVisualChild(child);
                    child.UnloadNode();
                }
                _nodes.Clear();
            }
            this.OnGraphUpdated();
        }

        /// <summary>
        /// Detaches and unloads all node visuals before GraphLogic resets its own state.
        /// </summary>
        private void ResetGraph()
        {
            _nodes.ForEach(n =>
            {
                RemoveVisualChild(n);
                n.UnloadNode();
            });
            _nodes.Clear();
            _graphlogic.Reset();
        }

        private void AddNode(GraphNode node)
        {
            if (node == null)
            {
                return;
            }
            AddVisualChild(node);
            _nodes.Add(node);
        }

        private void RemoveNode(GraphNode node)
        {
            if (node == null)
            {
                return;
            }
            RemoveVisualChild(node);
            node.UnloadNode();
            _nodes.Remove(node);
        }

        /// <summary>
        /// Index 0 makes the node the first visual child, so it renders beneath the others and
        /// comes first in arrange.
        /// </summary>
        private void InsertNode(GraphNode node)
        {
            if (node == null)
            {
                return;
            }
            AddVisualChild(node);
            _nodes.Insert(0, node);
        }

        #endregion

        #region EventHandlers

        private void OnCurrentScreenChanged(object sender, EventArgs e)
        {
            BuildGraphTree();
        }

        private void OnScreenCollectionChanged(object sender, ScreenCollectionChangedEventArgs e)
        {
            BuildGraphTree();
        }

        private void OnGraphNodeZoomClicked(object sender, RoutedEventArgs e)
        {
        }

        private void OnGraphNodeHistoryClicked(object sender, RoutedEventArgs e)
        {
        }

        private void OnGraphNodeCloseClicked(object sender, RoutedEventArgs e)
        {
            // The node travels in the Tag of the clicked button.
            GraphNode node = (sender as Button).Tag as GraphNode;
            if (node == null)
            {
                return;
            }
            // The overlay is hidden through the thumbnail registered under the screen handle
            // before the window is asked to close.
            IScreenshotWindow window = node.Screen.CorrespondingWindow;

            //Hide Overlay
            if (Thumbnail.ALL_OPEN_THUMBNAILS.ContainsKey(node.Screen.Handle))
            {
                Thumbnail thumbnail = Thumbnail.ALL_OPEN_THUMBNAILS[node.Screen.Handle];
                thumbnail.OnThumbnailShowHideThumbnails(hide: false, showCloseOverlay: false);
            }
            if (window != null)
            {
                if (window is CanvasWindow)
                {
                    window.CloseWindow();
                }
                else
                {
                    window.CloseWindow();
                }
            }
        }

        /// <summary>
        /// Brings the node's screen window to the front; nodes without a window are ignored.
        /// </summary>
        private void OnGraphNodeClicked(object sender, RoutedEventArgs e)
        {
            GraphNode node = (sender as Button).Tag as GraphNode;
            if (node == null)
            {
                return;
            }

            IScreenshotWindow window = node.Screen.CorrespondingWindow;

            if (window == null)
            {
                return;
            }

            window.ActivateWindow();

        }
        #endregion

        #region Events
        public event System.EventHandler GraphUpdated;
        /// <summary>
        /// Raised at the end of every tree update that passes the screen checks, including the one
        /// in OnInitialized.
        /// </summary>
        private void OnGraphUpdated()
        {
            if (GraphUpdated != null)
            {
                GraphUpdated(this, EventArgs.Empty);
            }
        }
        public event EventHandler GraphBuild;
        /// <summary>
        /// Raised after the invalidations but before the rebuild guard clears, so a rebuild
        /// requested from a subscriber is ignored.
        /// </summary>
        private void OnGraphBuild()
        {
            if (GraphBuild != null)
            {
                GraphBuild(this, EventArgs.Empty);
            }
        }
        #endregion

        internal void UpdateScreenBitmaps()
        {
            // Forwards to GraphLogic with the flag set to true.
            _graphlogic.UpdateScreenBitmaps(true);
        }
    }
}
