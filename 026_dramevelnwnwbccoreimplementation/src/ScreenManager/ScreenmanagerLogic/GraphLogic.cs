/*
 * Builds and maintains a graph of screen nodes for the shared screen collection: one GraphNode per
 * Screen, attached under its parent's node, plus parent-child connectors. A single lazily created
 * instance holds this state; after EndInit it builds the tree from the current screen and then
 * follows Add and Remove changes of the collection. Creating a node applies its template and wires
 * the click handlers set beforehand onto named buttons, tagging each button with its node; removal
 * and Reset detach them again. CalculateTree lays out the tree from a root node, and
 * GetNodePosition reads positions from that last layout.
 */
using dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerControls;
using dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerData;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenmanagerLogic
{
    internal class GraphLogic : ISupportInitialize
    {
        /// <summary>
        /// Shared instance, created on the first GetInstance call; nothing in this class clears it.
        /// </summary>
        private static GraphLogic _logic;
        /// <summary>
        /// Parent-to-child connectors; only ChildGraphConnector instances are added here, which
        /// RemoveConnectionToParent relies on when its foreach casts each entry.
        /// </summary>
        private readonly List<GraphConnector> _connections = new List<GraphConnector>();
        /// <summary>
        /// Captured once from ScreenManager.AllScreens in the constructor; every lookup and the
        /// change subscription use this collection.
        /// </summary>
        private readonly ScreenCollection _allScreens;
        /// <summary>
        /// One entry per screen that has a node; CreateGraphNode is the only place entries are
        /// added, while Remove changes and Reset take them out.
        /// </summary>
        private readonly Dictionary<Screen, GraphNodeInfo> _screenNodeInfoMap = new Dictionary<Screen, GraphNodeInfo>();
        /// <summary>
        /// Result of the last CalculateTree call; GetNodePosition reads from it, so a layout must
        /// run first.
        /// </summary>
        private TreeWalker _treeCalculator;
        /// <summary>
        /// Filled through the write-only properties below; RegisterHandler attaches only those that
        /// are non-null when a node is created.
        /// </summary>
        private RoutedEventHandler nodeClickHandler;
        private RoutedEventHandler closeClickHandler;
        private RoutedEventHandler zoomInClickHandler;
        private RoutedEventHandler zoomOutClickHandler;
        private RoutedEventHandler historyClickHandler;

        public static GraphLogic GetInstance()
        {
            if (_logic == null)
            {
                _logic = new GraphLogic();
            }
            return _logic;
        }

        private GraphLogic()
        {
            _allScreens = ScreenManager.AllScreens;
        }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
            InitializeLogic();
        }

        private void InitializeLogic()
        {
            // GetRootNode uses the current screen as a dictionary key, so the initial build is
            // skipped when there is none.
            if (_allScreens.CurrentScreen != null)
            {
                BuildGraphNodeTree(GetRootNode());
            }
            // The subscription is made after the initial build, so screens already in the
            // collection are handled only by BuildGraphNodeTree.
            _allScreens.CollectionChanged += OnAllScreensCollectionChanged;
        }

        internal ScreenCollection AllScreens
        {
            get
            {
                return _allScreens;
            }
        }

        internal List<GraphConnector> Connections
        {
            get
            {
                return _connections;
            }
        }

        internal Dictionary<Screen, GraphNodeInfo> ScreenNodeInfoMap
        {
            get
            {
                return _screenNodeInfoMap;
            }
        }

        private void OnAllScreensCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    // The current screen is skipped because it is the root; any other screen
                    // reuses its mapped node or gets a new one, then is appended under its
                    // parent's node and connected. The parent must be non-null and already mapped,
                    // otherwise the dictionary lookup throws.
                    foreach (Screen screen in e.NewItems)
                    {
                        if (screen != _allScreens.CurrentScreen)
                        {
                            GraphNode node;
                            if (_screenNodeInfoMap.ContainsKey(screen))
                            {
                                node = _screenNodeInfoMap[screen].Node;
                            }
                            else
                            {
                                node = CreateGraphNode(screen);
                            }
                            Screen parent = screen.Parent;
                            GraphNode parentNode = _screenNodeInfoMap[parent].Node;
                            parentNode.TreeChildren.Add(node);
                            AddConnectionToParent(screen);
                        }
                    }
                    break;
                case NotifyCollectionChangedAction.Remove:
                    foreach (Screen screen in e.OldItems)
                    {
                        if (screen != _allScreens.CurrentScreen)
                        {
                            // Handlers are detached and the connector removed before the map entry
                            // is dropped, because RemoveConnectionToParent finds the node through
                            // the map and returns early once the entry is gone.
                            GraphNode node = _screenNodeInfoMap[screen].Node;
                            Screen parent = screen.Parent;
                            // Another shell window's screen is a root of its own and hangs under
                            // no node.
                            GraphNode parentNode = parent != null ? _screenNodeInfoMap[parent].Node : null;
                            if (parentNode != null && parentNode.TreeChildren.Contains(node))
                            {
                                parentNode.TreeChildren.Remove(node);
                            }
                            UnRegisterHandler(node); //unregister to avoid memoryleak
                            RemoveConnectionToParent(screen);
                            _screenNodeInfoMap.Remove(screen);
                        }
                    }
                    break;
                // Replace, Move and Reset leave the graph unchanged.
                case NotifyCollectionChangedAction.Replace:
                    break;
                case NotifyCollectionChangedAction.Move:
                    break;
                case NotifyCollectionChangedAction.Reset:
                    break;
            }
        }

        /// <summary>
        /// Detaches every node's button handlers and empties the connectors and the map; the
        /// collection-change subscription stays, and a later GetRootNode or BuildGraphNodeTree
        /// creates fresh nodes.
        /// </summary>
        internal void Reset()
        {
            foreach (GraphNodeInfo info in _screenNodeInfoMap.Values)
            {
                UnRegisterHandler(info.Node);
            }
            _connections.Clear();
            _screenNodeInfoMap.Clear();
        }

        #region ButtonClickHandler

        /// <summary>
        /// Setters only; a handler set after a node was created is not attached to that node, since
        /// RegisterHandler runs once, from CreateGraphNode.
        /// </summary>
        public RoutedEventHandler GraphNodeClickHandler
        {
            set
            {
                nodeClickHandler = value;
            }
        }

        public RoutedEventHandler CloseClickHandler
        {
            set
            {
                closeClickHandler = value;
            }
        }

        public RoutedEventHandler ZoomInClickHandler
        {
            set
            {
                zoomInClickHandler = value;
            }
        }

        public RoutedEventHandler ZoomOutClickHandler
        {
            set
            {
                zoomOutClickHandler = value;
            }
        }

        public RoutedEventHandler HistoryClickHandler
        {
            set
            {
                historyClickHandler = value;
            }
        }
        #endregion

        #region helper
        /// <summary>
        /// Looks up each named button in the node's template and, for each non-null handler, adds
        /// it to Click and stores the node in Tag, so a shared handler can find the node from the
        /// button. A missing button is skipped silently; the template must already be applied,
        /// which CreateGraphNode does first.
        /// </summary>
        private void RegisterHandler(GraphNode node)
        {
            if (closeClickHandler != null)
            {
                Button closeButton = node.Template.FindName("closeButton", node) as Button;
                if (closeButton != null)
                {
                    closeButton.Click += closeClickHandler;
                    closeButton.Tag = node;
                }
            }
            if (zoomInClickHandler != null)
            {
                Button zoomButton = node.Template.FindName("zoomButton", node) as Button;
                if (zoomButton != null)
                {
                    zoomButton.Click += zoomInClickHandler;
                    zoomButton.Tag = node;
                }
            }
            if (zoomOutClickHandler != null)
            {
                Button zoomOutButton = node.Template.FindName("zoomOutButton", node) as Button;
                if (zoomOutButton != null)
                {
                    zoomOutButton.Click += zoomOutClickHandler;
                    zoomOutButton.Tag = node;
                }
            }
            if (historyClickHandler != null)
            {
                Button historyButton = node.Template.FindName("historyButton", node) as Button;
                if (historyButton != null)
                {
                    historyButton.Click += historyClickHandler;
                    historyButton.Tag = node;
                }
            }
            if (nodeClickHandler != null)
            {
                Button nodeButton = node.Template.FindName("nodeButton", node) as Button;
                if (nodeButton != null)
                {
                    nodeButton.Click += nodeClickHandler;
                    nodeButton.Tag = node;
                }
            }
        }

        /// <summary>
        /// Mirrors RegisterHandler, removing the delegates the fields hold at call time; this
        /// matches the registration only while those fields are unchanged.
        /// </summary>
        private void UnRegisterHandler(GraphNode node)
        {
            if (closeClickHandler != null)
            {
                Button closeButton = node.Template.FindName("closeButton", node) as Button;
                if (closeButton != null)
                {
                    closeButton.Click -= closeClickHandler;
                }
            }
            if (zoomInClickHandler != null)
            {
                Button zoomButton = node.Template.FindName("zoomButton", node) as Button;
                if (zoomButton != null)
                {
                    zoomButton.Click -= zoomInClickHandler;
                }
            }
            if (zoomOutClickHandler != null)
            {
                Button zoomOutButton = node.Template.FindName("zoomOutButton", node) as Button;
                if (zoomOutButton != null)
                {
                    zoomOutButton.Click -= zoomOutClickHandler;
                }
            }
            if (historyClickHandler != null)
            {
                Button historyButton = node.Template.FindName("historyButton", node) as Button;
                if (historyButton != null)
                {
                    historyButton.Click -= historyClickHandler;
                }
            }
            if (nodeClickHandler != null)
            {
                Button nodeButton = node.Template.FindName("nodeButton", node) as Button;
                if (nodeButton != null)
                {
                    nodeButton.Click -= nodeClickHandler;
                    nodeButton.Tag = node;
                }
            }
        }

        /// <summary>
        /// Adds a connector only when both parent and child are mapped, otherwise nothing. A null
        /// parent makes ContainsKey throw.
        /// </summary>
        private void AddConnectionToParent(Screen child)
        {
            if (_screenNodeInfoMap.ContainsKey(child.Parent) && _screenNodeInfoMap.ContainsKey(child))
            {
                ChildGraphConnector connection = new ChildGraphConnector(_screenNodeInfoMap[child.Parent], _screenNodeInfoMap[child]);
                _connections.Add(connection);
            }
        }

        private void RemoveConnectionToParent(Screen child)
        {
            if (!_screenNodeInfoMap.ContainsKey(child))
            {
                return;
            }
            // Matches are gathered first and removed in a second pass, because removing from
            // _connections inside its own foreach would throw InvalidOperationException. Every
            // connector whose child is this screen's node is removed, not just the first.
            List<ChildGraphConnector> removeConnections = new List<ChildGraphConnector>();
            foreach (ChildGraphConnector info in _connections)
            {
                if (info.Child == _screenNodeInfoMap[child])
                {
                    removeConnections.Add(info);
                }
            }
            foreach (ChildGraphConnector info in removeConnections)
            {
                _connections.Remove(info);
            }
        }

        /// <summary>
        /// Connects a parent to each of its mapped children; children without a node are skipped,
        /// and an unmapped parent adds nothing.
        /// </summary>
        private void AddConnectionToChildren(Screen parent)
        {
            foreach (Screen child in parent.Children)
            {
                if (_screenNodeInfoMap.ContainsKey(parent) && _screenNodeInfoMap.ContainsKey(child))
                {
                    ChildGraphConnector connection = new ChildGraphConnector(_screenNodeInfoMap[parent], _screenNodeInfoMap[child]);
                    _connections.Add(connection);
                }
            }
        }
        #endregion

        /// <summary>
        /// Each call makes a new TreeWalker, replacing the previous layout. The walker takes
        /// horizontal space, subtree space, then vertical space, unlike this method's parameter
        /// order: CalculateTree(root, 10, 20, 30) passes 10, 30, 20.
        /// </summary>
        internal Size CalculateTree(GraphNode rootNode, double horizontalSpace, double verticalSpace, double horizontalSpaceSubtree)
        {
            _treeCalculator = new TreeWalker(rootNode, horizontalSpace, horizontalSpaceSubtree, verticalSpace, VerticalJustification.top);
            _treeCalculator.LayoutTree();
            return new Size(_treeCalculator.PxOverallWidth, _treeCalculator.PxOverallHeight);
        }

        /// <summary>
        /// Reuses the current screen's node if mapped, else creates and maps one; the current
        /// screen must be non-null.
        /// </summary>
        internal GraphNode GetRootNode()
        {
            return _screenNodeInfoMap.ContainsKey(_allScreens.CurrentScreen) ? _screenNodeInfoMap[_allScreens.CurrentScreen].Node : CreateGraphNode(_allScreens.CurrentScreen);
        }

        internal GraphNode CreateGraphNode(Screen screen)
        {
            GraphNode rootNode = new GraphNode(true)
            {
                Screen = screen
            };

            // Add throws if the screen already has a node, so callers check ContainsKey first.
            _screenNodeInfoMap.Add(screen, new GraphNodeInfo(rootNode));
            // The template is applied before RegisterHandler, since FindName looks for the buttons
            // in the applied template.
            rootNode.ApplyTemplate();
            RegisterHandler(rootNode);
            return rootNode;
        }

        /// <summary>
        /// Returns a new list, so callers can change it without touching the map; its order follows
        /// dictionary enumeration, not the tree.
        /// </summary>
        internal List<GraphNode> GetTreeNodes()
        {
            List<GraphNode> nodes = new List<GraphNode>();
            foreach (GraphNodeInfo node in _screenNodeInfoMap.Values)
            {
                nodes.Add(node.Node);
            }
            return nodes;
        }

        /// <summary>
        /// Walks every screen in collection order, skipping the root's screen, and attaches each to
        /// its parent's node. A parent must be mapped before its child is reached, which holds when
        /// parents come earlier in the collection or already have nodes; otherwise the lookup
        /// throws KeyNotFoundException.
        /// </summary>
        internal void BuildGraphNodeTree(GraphNode rootNode)
        {
            foreach (Screen screen in _allScreens)
            {
                if (screen != rootNode.Screen)
                {
                    GraphNode node;

                    // then look in the node map for an existing node
                    if (_screenNodeInfoMap.ContainsKey(screen))
                    {
                        node = _screenNodeInfoMap[screen].Node;
                    }
                    else
                    {
                        // no node found for this control; create one
                        node = CreateGraphNode(screen);
                    }
                    Screen parent = screen.Parent;
                    // Another shell window's screen is a root of its own: it gets a node but
                    // hangs under none.
                    if (parent != null)
                    {
                        GraphNode parentNode = _screenNodeInfoMap[parent].Node;
                        parentNode.TreeChildren.Add(node);
                        AddConnectionToParent(screen);
                    }
                }
            }
        }

        /// <summary>
        /// Requires a prior CalculateTree, since _treeCalculator is null until then.
        /// </summary>
        internal Point GetNodePosition(GraphNode node)
        {
            return new Point(_treeCalculator.X(node), _treeCalculator.Y(node));
        }

        internal void UpdateScreenBitmaps(bool force)
        {
            foreach (Screen screen in AllScreens)
            {
                screen.UpdateExistent(true);
            }
        }
    }
}
