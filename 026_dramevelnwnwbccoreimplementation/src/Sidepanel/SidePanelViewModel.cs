using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Threading;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.DataStructures;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
    internal class SidePanelViewModel : ViewModel, INotifyPropertyChanged
    {
        private Node _currentNavigatioNode;
        private CommandModel _switchPanelCommand;
        private CommandModel _refreshCommand;
        private CommandModel _connectDisconnectCommand;
        private bool _isActive = false;

        // notify viewcontroller
        internal event EventHandler DemandReload;

        // notify viewcontroller
        internal event EventHandler DemandCloseSidePanel;

        internal event EventHandler ConnectDisconnect;

        internal event EventHandler DemandUiContainerInit;

        internal void InvokeDemandUiContainerInit(EventArgs e)
        {
            // The handler is copied to a local, so an unsubscribe between the null check and the
            // call cannot leave a null delegate being invoked.
            EventHandler handler = DemandUiContainerInit;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        public CommandModel SwitchPanel {
            get { return _switchPanelCommand; }
        }

        public CommandModel RefreshCommandModel
        {
            get { return _refreshCommand; }
            private set { _refreshCommand = value; }
        }
        public CommandModel ConnectDisconnectCommandModel
        {
            get { return _connectDisconnectCommand; }
            private set { _connectDisconnectCommand = value; }
        }

        /// <summary>
        /// These are read once, when the type is first used, in the language active at that time.
        /// </summary>
        public static readonly string REFRESH = Translation.Get(NwbcTextID.SH_SIDEPANEL_REFRESH);
        public static readonly string CONNECT = Translation.Get(NwbcTextID.SH_SIDEPANEL_CONNECT);
        public static readonly string DISCONNECT = Translation.Get(NwbcTextID.SH_SIDEPANEL_DISCONNECT);
        public static readonly string OPENSIDEPANEL = Translation.Get(NwbcTextID.SH_SIDEPANEL_EXPAND);
        public static readonly string CLOSESIDEPANEL = Translation.Get(NwbcTextID.SH_SIDEPANEL_COLLAPSE);


        /// <summary>
        /// this class contains the logic for the Commands ran from the SidePanel UI.
        /// This method assumes that the SwitchPanelCommand has been initialized
        /// in InitializeCommands() within SidePanelViewModel
        /// </summary>
        private class SwitchPanelCommand : CommandModel
        {
            private SidePanelViewModel _viewModel;

            public SwitchPanelCommand(SidePanelViewModel viewModel)
                : base("SwitchPanelCommand")
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                var customParameter = EventCommandParameter<object, SelectionChangedEventArgs>.Cast(e.Parameter);

                // The is test already rejects null. Only a SidePanelModel parameter can enable
                // switching.
                if (customParameter.CustomParameter != null && customParameter.CustomParameter is SidePanelModel)
                {
                    //test if the command is currently enabled
                    if (IsActive)
                    {
                        // if so enable the control
                        e.CanExecute = true;
                        e.Handled = true;
                        return;
                    }
                }
                e.CanExecute = false;
                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                var customParameter = EventCommandParameter<object, SelectionChangedEventArgs>.Cast(e.Parameter);
               
                // A parameter that is not a SidePanelModel is ignored, but the event is still
                // marked handled.
                if (customParameter.CustomParameter != null && customParameter.CustomParameter is SidePanelModel)
                {
                    // switch the panel
                    _viewModel.CurrentPanel = customParameter.CustomParameter as SidePanelModel;
                }
                e.Handled = true;
            }
        }

        internal class SidePanelCommand : ICommand
        {
            public bool CanExecute(object parameter)
            {
                return true;
            }

            public event EventHandler CanExecuteChanged;

            public void Execute(object parameter)
            {
            }
        }

        internal class RefreshCommand : CommandModel
        {
            private readonly SidePanelViewModel _viewModel;

            public RefreshCommand(SidePanelViewModel viewModel, string description)
                : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                // Enabled state follows only the command's own active flag, not whether a panel is
                // current.
                e.CanExecute = IsActive;
                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                _viewModel.FireDemandReload();
            }

        } // RefreshCommand

        internal class ConnectDisconnectCommand : CommandModel
        {
            private readonly SidePanelViewModel _viewModel;

            public ConnectDisconnectCommand(SidePanelViewModel viewModel, string description)
                : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                e.CanExecute = IsActive;
                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                _viewModel.FireConnectDisconnect();
            }
        }

        /// <summary>
        /// This class is used for comparing the index of two SidePanelModels.
        /// It is used for sorting them.
        /// </summary>
        internal class SortComparer : IComparer<SidePanelModel>
        {
            public int Compare(SidePanelModel x, SidePanelModel y)
            {
                // The result is negative when x has the lower SortIndex, so x comes first.
                return x.SortIndex - y.SortIndex;
            }
        }


        private readonly SidepanelCollection _sidePanels = new SidepanelCollection();
        private readonly List<SidePanelModel> _navNodePanels = new List<SidePanelModel>();
        private readonly List<SidePanelModel> _localPanels = new List<SidePanelModel>();
        private readonly SeparatorDummyData _separator = new SeparatorDummyData();
        private readonly CollectionViewSource _view = new CollectionViewSource();
        private readonly MultiMap<CanvasContainerBase, SidePanelModel> _containerSidePanelModelMap = new MultiMap<CanvasContainerBase, SidePanelModel>();
        // Settings key of SidePanelSettings
        public static string SidepanelSettingsScope = "SidePanelSettings";

        public SidePanelViewModel()
        {
            // The view must have its source before panels are added, so it sees every later insert
            // and move.
            _view.Source = _sidePanels;

            // This has to come before Activate. ActivateCommands dereferences all three commands,
            // and AddPanel checks the switch command while local panels load.
            InitializeCommands();

            Activate();

            // Add listener, re-intialize the UI Captions if another language is
            // selected
            Translation.Refilled += (Translation_Refilled);
        }

        /// <summary>
        /// This method will reinitialize the UI Captions
        /// </summary>
        private void Translation_Refilled()
        {
            ((RoutedUICommand)_refreshCommand.Command).Text = Translation.Get(NwbcTextID.SH_SIDEPANEL_REFRESH);
            ((RoutedUICommand)_connectDisconnectCommand.Command).Text = CONNECT + "/" + DISCONNECT + " Side Panel";
        }

        internal void Activate()
        {
            // Local panels load only on the first call, or after IsActive has been reset. IsActive
            // is set only after loading and command activation have finished.
            if (!IsActive)
            {
                //load local sidepanels from config
                LoadLocalSidepanels();
                ActivateCommands();
                IsActive = true;
            }
        }

        internal void FireDemandReload()
        {
            if (DemandReload != null)
            {
                DemandReload(this, EventArgs.Empty);
            }
        }

        private void FireDemandCloseSidePanel()
        {
            if (DemandCloseSidePanel != null)
            {
                DemandCloseSidePanel(this, EventArgs.Empty);
            }
        }

        internal void FireConnectDisconnect()
        {
            // call the event from the main view-controller to disconnect the
            // side panel service-provider from the back-end

            if (CurrentPanel.IsDisconnected == false && !BelongsToCurrentNode(CurrentPanel))
            {
                // The  current panel will be disconnected but its corresponding node is currently not loaded in the main panel
                // give an info message, and remove the panel without communicating with the backend
                string btn = Translation.Get(NwbcTextID.SH_OK_BUTTON);
                string header = Translation.Get(NwbcTextID.SH_SIDEPANEL_CLOSED_HEADER);
                string info = String.Format(Translation.Get(NwbcTextID.SH_SIDEPANEL_CLOSED_INFO), CurrentPanel.Title);
                MessageDialog.Form msgForm = new MessageDialog.Form(header, info, MessageDialogCanvas.Icon.Information, btn, new string[] { btn });
                MessageDialog.Show(msgForm);
                // RemovePanel already picks a replacement, and the next line overrides it with the
                // first entry. When nothing is left, the view controller is asked to close the
                // side panel instead.
                RemovePanel(CurrentPanel);
                if (HasPanels)
                {
                    CurrentPanel = Panels[0] as SidePanelModel;
                }
                else
                {
                    FireDemandCloseSidePanel();
                }
                return;
            }
            if (ConnectDisconnect != null)
            {
                ConnectDisconnect(this, EventArgs.Empty);
            }
        }

        private void InitializeCommands()
        {
            _switchPanelCommand = new SwitchPanelCommand(this);
            _refreshCommand = new RefreshCommand(this, REFRESH);
            // The caption is built the same way in Translation_Refilled, so the two must stay in
            // step.
            _connectDisconnectCommand = new ConnectDisconnectCommand(this, CONNECT+"/"+ DISCONNECT + " Side Panel");
        }

        private bool BelongsToCurrentNode(SidePanelModel model)
        {
            // Local panels always pass, so connect and disconnect on them always goes to the
            // event.
            if (model.Type == PanelType.Local)
            {
                //1. Local sidepanels don't have a parent node
                return true;
            }
            else
            {
                //2.3 node panels must have a node property and it must have more then 0 items in it's SidePanelApplications list
                return (CurrentNavigatioNode.SidePanelApplications != null &&
                        CurrentNavigatioNode.SidePanelApplications.Count > 0 &&
                        CurrentNavigatioNode.SidePanelApplications.Any(node => model.Node.Id.Equals(node.Id)));
            }
        }

        /// <summary>
        /// This method updates the collectionview to show the right ones for the main panel to be displayed
        /// </summary>
        /// <param name="container"></param>
        internal void UpdatePanelsVisibility(CanvasContainerBase container)
        {
            bool hasVisibleNavPanels = false;
            // are there any sidepanels associated with this container?
            if (_containerSidePanelModelMap.ContainsKey(container))
            {
                IList<SidePanelModel> nodes = _containerSidePanelModelMap[container];
                // Only navigation panels are touched. Local panels keep their own visibility.
                // Disconnected navigation panels are shown for every container.
                foreach (SidePanelModel panel in _navNodePanels)
                {
                    // if the panel is connected, set it visible if its node is in the list of nodes
                    if (nodes.Contains(panel) || panel.IsDisconnected)
                    {
                        panel.IsVisible = true;
                        hasVisibleNavPanels = true;
                    }
                    else
                    {
                        panel.IsVisible = false;
                    }
                }
            }
            else
            {
                // no side panel represented by nodes for this containerId; set all connected panels invisible
                foreach (SidePanelModel panel in _navNodePanels)
                {
                    if (!panel.IsDisconnected)
                    {
                        panel.IsVisible = false;
                    }
                    else
                    {
                        panel.IsVisible = true;
                        hasVisibleNavPanels = true;
                    }
                }
            }
            // set the visibility of the separator
            if (HasLocalPanels && hasVisibleNavPanels == true)
            {
                _separator.IsVisible = true;
            }
            else
            {
                _separator.IsVisible = false;
            }
            // This is raised after every visibility pass so bindings on the count update.
            OnPropertyChanged("CountVisiblePanels");
        }

        /// <summary>
        /// Add node panels to the side panel main.
        /// Node panels are typically related to a navigation node (nav node/tab) in the workset.
        /// </summary>
        /// <param name="newNodepanels">the array of new side panels to be dispalyed</param>
        /// <param name="parentNode"> the related navigation node (tab) to these side panels</param>
        /// <param name="container">a tab represented as a canvas</param>
        public void AddNodePanels(IList<Node> newNodepanels, Node parentNode, CanvasContainerBase container)
        {
            // This must be set before any matching, because BelongsToCurrentNode reads it later
            // when connecting or disconnecting.
            CurrentNavigatioNode = parentNode;

            Dictionary<Node, SidePanelModel> map = new Dictionary<Node, SidePanelModel>();
            List<string> list = new List<string>();

            IList<SidePanelModel> oldPanels = new List<SidePanelModel>();
            // find the side panels for this navigation node, which were created earlier
            if (_containerSidePanelModelMap.ContainsKey(container))
            {
                // these are the side panels added for the previous navigation node
                oldPanels = _containerSidePanelModelMap[container];
                // The entry is rebuilt below from the panels that match again, plus new ones.
                _containerSidePanelModelMap.Remove(container);
                // remove all disconnected panels from the list of side panels to delete. they should not be removed
                foreach (SidePanelModel panel in _navNodePanels)
                {
                    if (panel.IsDisconnected && !oldPanels.Contains(panel))
                    {
                        oldPanels.Add(panel);
                    }
                }
                // mark all disconnected panels to be able to be released, to allow loading the next node when the last 
                // connected panel is removed
                foreach (SidePanelModel panel in oldPanels)
                {
                    // This container's entry was removed above, so ContainsValue only sees other
                    // containers. A panel shared with another tab stays unreleasable.
                    if (!_containerSidePanelModelMap.ContainsValue(panel))
                    {
                        // we need to allow panels to be relesed only if they are not mapped to anyother visible container
                        panel.CanBeReleased = true;
                    }
                }

            }

            // The view refreshes once when the block ends, not after every insert, move or
            // visibility change.
            using (_view.DeferRefresh())
            {
                foreach (SidePanelModel oldPanel in oldPanels)
                {
                    bool found = false;
                    foreach (Node node in newNodepanels)
                    {
                        // A new node reuses an old panel only when URL and display name both
                        // match. Each node, each old panel and each URL is bound at most once, so
                        // when two new nodes share a URL only the first reuses a panel.
                        if (oldPanel.Node != null && oldPanel.Node.Url == node.Url &&
                            oldPanel.Node.DisplayName == node.DisplayName &&
                            !map.ContainsKey(node) && !map.ContainsValue(oldPanel) && !list.Contains(node.Url))
                        {
                            // re-map the side panel model; update the URL and node (show the new request)
                            map.Add(node, oldPanel);
                            list.Add(node.Url);
                            oldPanel.Node = node;
                            oldPanel.SetParentNode(parentNode);
                            found = true;
                            // now the node is bound to a panel and must not be removed
                            oldPanel.CanBeReleased = false;
                            // re-add the updated panel
                            _containerSidePanelModelMap.Add(container, oldPanel);
                        }
                    }
                    // Disconnected panels and panels still mapped to another container survive
                    // even when no new node matched them.
                    if (!found && !oldPanel.IsDisconnected && oldPanel.CanBeReleased)
                    {
                        // if no URL could be re-mapped to the side panel model, it is unused and can be removed
                        RemovePanel(oldPanel);
                    }
                }

                foreach (Node node in newNodepanels)
                {
                    // IndexOf gives the position in the new node list. That position becomes the
                    // panel's target slot for UpdateSortOrder. A node object listed twice gets the
                    // first position both times.
                    int index = newNodepanels.IndexOf(node);
                    if (map.ContainsKey(node))
                    {
                        SidePanelModel spmExists = map[node];
                        spmExists.SortIndex = index;
                    }
                    else
                    {
                        SidePanelModel spmNew = new SidePanelModel(node, parentNode) { SortIndex = index };
                        // add a new panel
                        AddPanel(spmNew, container);
                    }
                }

                // update the sorting of the local panels, which is not changed in the map
                if (_localPanels.Count > 0)
                {
                    // Local panels are numbered right after the separator. Example: separator at 3
                    // gives local panels 4, 5, and so on. Without a separator IndexOf is -1, so
                    // numbering starts at 0.
                    int index = _sidePanels.IndexOf(_separator);
                    _separator.SortIndex = index;
                    foreach (SidePanelModel localSpm in _localPanels)
                    {
                        index++;
                        localSpm.SortIndex = index;
                    }
                }

                UpdateSortOrder();
                UpdatePanelsVisibility(container);
            }
        }

        public void AddPanel(string url)
        {
        }

        /// <summary>
        /// Quick way to add a panel and set it as the current, selected one.
        /// Only used for tests at the moment but might be useful in the future, as well.
        /// </summary>
        /// <param name="panel"></param>
        /// <param name="setAsCurrentPanel"></param>
        public void AddPanel(SidePanelModel panel, bool setAsCurrentPanel)
        {
            AddPanel(panel);

            if (setAsCurrentPanel)
            {
                 // This sets the collection's current panel directly, so no CurrentPanel change
                 // notification is raised.
                 _sidePanels.CurrentPanel = panel;
            }
        }

        internal void UpdateSortOrder()
        {
            // Sorting (when the collectionview is bound to a panel as a source) will only work properly
            // if there are no side panels added. The method seems to work if there is one local tab added at the beginning.
            // As a workaroud, the sorting of the collection view (model) must be disabled, and the model's move method called
            // to order the collection nodes in the back-end AFTER all panels are added.
            // Usually, this method is called after all tabs added, and AddPanel is called from UI-thread.
            // However, this method is called from HandleSidePanelData() method, which is in the SAP-thread, and
            // all pending UI actions are exectued from the app.Current.. 

            List<SidePanelModel> list = new List<SidePanelModel>();
            //make a list of all navnodes
            list.AddRange(_navNodePanels);

            // Each navigation panel is moved to its SortIndex one at a time, in list order. The
            // collection's own Move keeps the order, not a sort on the view. Only moved panels get
            // IsPendingLoadedEvent set.
            foreach (SidePanelModel nodeSpm in list)
            {
                int idx = _sidePanels.IndexOf(nodeSpm);
                if (idx != nodeSpm.SortIndex)
                {
                    nodeSpm.IsPendingLoadedEvent = true;
                    _sidePanels.Move(idx, nodeSpm.SortIndex);
                }
            }
        }

        /// <summary>
        /// Adds a panel for a specific MainCanvas to the internal list
        /// </summary>
        /// <param name="panel"></param>
        /// <param name="container"></param>
        public void AddPanel(SidePanelModel panel, CanvasContainerBase container)
        {
            AddPanel(panel);

            // A panel is mapped to a container at most once, but it is added to the collection in
            // any case.
            if (_containerSidePanelModelMap.ContainsKey(container) && _containerSidePanelModelMap[container].Contains(panel))
            {
                return;
            }

            _containerSidePanelModelMap.Add(container, panel);
        }

        public void AddPanel(SidePanelModel panel)
        {
            if (!_sidePanels.Contains(panel))
            {
                // Add the panel.
                if (_localPanels.Count > 0 && panel.Type != PanelType.Local)
                {
                    if (!_sidePanels.Contains(_separator))
                    {
                        _sidePanels.Insert(0, _separator);
                    }
                    // The node panel goes in just before the separator, so navigation panels stay
                    // ahead of it and local panels stay behind it. When the separator was missing
                    // it is first put at index 0, and the panel then lands at 0 ahead of it.
                    _sidePanels.Insert(_sidePanels.IndexOf(_separator), panel);
                }
                else if (_localPanels.Count == 0 && panel.Type == PanelType.Local)
                {
                    if (_sidePanels.Count > 0)
                    {
                        if (!_sidePanels.Contains(_separator))
                        {
                            _sidePanels.Add(_separator);
                        }
                        _sidePanels.Add(panel);
                    }
                    else
                    {
                        _sidePanels.Add(panel);
                    }
                }
                else
                {
                    _sidePanels.Add(panel);
                }
                if (panel.Type == PanelType.NavigationNode)
                {
                    _navNodePanels.Add(panel);
                }
                else if (panel.Type == PanelType.Local)
                {
                    _localPanels.Add(panel);
                }

            }
            // Count includes the separator. This also runs when the panel was already in the
            // collection, so a lone entry is made current and the container init is requested
            // again.
            if (_sidePanels.Count == 1)
            {
                _sidePanels.CurrentPanel = panel;
                //Fire the event to load pane
                InvokeDemandUiContainerInit(EventArgs.Empty);
            }

            // Switching needs at least two entries, and the separator counts as one.
            if (_switchPanelCommand != null &&
                 (!_switchPanelCommand.IsActive) && _sidePanels.Count > 1)
            {
                // enable the control
                _switchPanelCommand.Activate();
            }
            OnPropertyChanged("CountVisiblePanels");
        }

        //get the first local sidepanel in the list with specific ID, null if not exists
        public SidePanelModel GetLocalPanelById(string id)
        {
            // The first match in load order is returned, or null.
            return _localPanels.FirstOrDefault(sidePanelModel => sidePanelModel.Id.Equals(id));
        }

        // the method is needed only to dynamically release the sidepanel added by a tab on closing
        public SidePanelModel GetPanelById(string id, CanvasContainerBase mainAppContainer)
        {
            // just get all panels from the canvas
            if (!_containerSidePanelModelMap.ContainsKey(mainAppContainer))
            {
                return null;
            }

            IList<SidePanelModel> modelList = _containerSidePanelModelMap[mainAppContainer];
            foreach (SidePanelModel model in modelList)
            {
                if (model.Id.Equals(id))
                {
                    return model;
                }
            }
            return null;
        }

        public SidePanelModel GetPanelByIdAndType(string ID, PanelType type)
        {
            // OfType skips the separator and null entries. Id is compared by string value.
            return (from panel in _sidePanels.OfType<SidePanelModel>()
                    where panel != null
                    where ((panel.Type == type) && (panel.Id == ID))
                    select panel).FirstOrDefault();
        }

        /// <summary>
        /// Method returns reference to the siee panel with the  given title
        /// </summary>
        /// <param name="title"></param>
        /// <param name="type"></param>
        /// <returns></returns>
        public SidePanelModel GetPanelByTitleAndType(string title, PanelType type)
        {
            return (from panel in _sidePanels.OfType<SidePanelModel>()
                    where panel != null
                    where ((panel.Type == type) && (panel.Title.Equals(title)))
                    select panel).FirstOrDefault();
        }

        /// <summary>
        /// This method removes a panel if it exists within the list
        /// </summary>
        /// <param name="panel"></param>
        public void RemovePanel(SidePanelModel panel)
        {
            // Value of the Current Panel
            SidePanelModel currentPanel = CurrentPanel;

            if (_sidePanels.Contains(panel))
            {
                _sidePanels.Remove(panel);
                // Remove the  panel from the list of node panels or local ones.
                if (panel.Type == PanelType.Local)
                {
                    _localPanels.Remove(panel);
                }
                else if (panel.Type == PanelType.NavigationNode)
                {
                    _navNodePanels.Remove(panel);
                }
            }

            // Let's consider that we removed all the local panels. 
            // At this point, the Panels list doesn't contain the local panels and local nav nodes.
            if (_localPanels.Count == 0 || _localPanels.Count + 1 == _sidePanels.Count)
            {
                // If the local panels lit referenced all the panels (local panels and local navigation nodes)
                // the separator must be removed.
                if (_sidePanels.Contains(_separator))
                {
                    // Remove the Separator because it separates local panels form local nav nodes on one hand
                    // and from nav nodes on the other hand.
                    _sidePanels.Remove(_separator);
                }
            }

            // The replacement is picked only when the removed panel was the current one. Otherwise
            // the current panel stays as it was.
            if (panel == currentPanel && _sidePanels.Count > 0)
            {
                bool foundPanelsStarted = false;
                // There is no break, so the last started panel in collection order becomes
                // current. The first entry is used only when none is started.
                foreach (var obj in _sidePanels)
                {
                    SidePanelModel model = obj as SidePanelModel;
                    if (model != null && model.PanelState == PanelState.STARTED)
                    {
                        CurrentPanel = model;
                        foundPanelsStarted = true;
                    }
                }

                if (!foundPanelsStarted)
                {
                    CurrentPanel = _sidePanels[0] as SidePanelModel;
                }
            }
            // Current Panel might be null if the Panels list is now empty
            else if (_sidePanels.Count == 0)
            {
                CurrentPanel = null;
            }

            if (_switchPanelCommand != null &&
                    _sidePanels.Count < 2 && _switchPanelCommand.IsActive)
            {
                // disable the control
                _switchPanelCommand.Deactivate();
            }
            // This runs even when the panel was not in the collection.
            SidePanelModel.RemoveCachedPanelCanvasContainer(panel);
        }

        /// <summary>
        /// Removes all Node type panels
        /// </summary>
        internal void RemoveNodePanels()
        {
            List<SidePanelModel> list = new List<SidePanelModel>();
            // The copy is needed because RemovePanel removes from _navNodePanels, and changing a
            // List inside its own foreach throws InvalidOperationException.
            list.AddRange(_navNodePanels);
            foreach (SidePanelModel panel in list)
            {
                if (panel.IsDisconnected == false && panel.CanBeReleased)
                {
                    RemovePanel(panel);
                }
            }
        }

        // for docking layout
        // only the side panels related to nodes (workset tabs) can be removed using this method
        internal void RemoveNodePanelsOnTabClosing(CanvasContainerBase container)
        {
            // Panels still mapped to another tab are kept. All others become releasable.
            if (_containerSidePanelModelMap.ContainsKey(container))
            {
                IList<SidePanelModel> nodes = _containerSidePanelModelMap[container];
                _containerSidePanelModelMap.Remove(container);
                foreach (SidePanelModel panel in nodes)
                {
                    if (_containerSidePanelModelMap.ContainsValue(panel))
                    {
                        // if this node is mapped to a visible panel but it (the panel) is not disconnected (it will be released after disconnect)
                        // and deleted later, it cannot be released right now
                        panel.CanBeReleased = false;
                    }
                    else
                    {
                        panel.CanBeReleased = true;
                    }
                }
                // remove the node-related panels
                RemoveNodePanels();
            }
        }

        public void RemovePanels()
        {
            if (_switchPanelCommand != null)
            {
                _switchPanelCommand.Deactivate();
            }
            foreach (var sidePanelCollection in _sidePanels)
            {
                if (sidePanelCollection is SidePanelModel)
                {
                    SidePanelModel.RemoveCachedPanelCanvasContainer(sidePanelCollection as SidePanelModel);
                }
            }
            _sidePanels.Clear();
            _localPanels.Clear();
            _navNodePanels.Clear();
            _containerSidePanelModelMap.Clear();
        }

        /// <summary>
        /// Any entry that is not a navigation panel makes this true, the separator included.
        /// </summary>
        internal bool HasLocalPanels
        {
            get { return (_sidePanels.Count > _navNodePanels.Count); }
        }

        internal bool HasPanels
        {
            get { return (_sidePanels.Count > 0); }
        }

        internal bool HasVisiblePanels
        {
            get
            {
                // An empty collection counts as having no visible panels.
                if (_sidePanels.Count == 0)
                {
                    return false;
                }

                int visibiltyFalsePanels = _sidePanels.OfType<SidePanelModel>().Count(sidepanel => sidepanel.IsVisible == false);

                if (visibiltyFalsePanels == _sidePanels.Count)
                {
                    return false;
                }
                return true;
            }
        }

        internal IEnumerable<SidePanelModel> VisibleSidepanelModels
        {
            get
            {
                // This is a snapshot list, so later visibility changes do not show up in it.
                return SidePanelModels
                        .Where(sidePanel => sidePanel is SidePanelModel && (sidePanel as SidePanelModel).IsVisible == true)
                        .Select(sidePanel => sidePanel as SidePanelModel).ToList();
            }
        }

        public int CountVisiblePanels
        {
            get
            {
                return _sidePanels.OfType<SidePanelModel>().Count(sidepanel => sidepanel.IsVisible == true);
            }
        }

        internal SidePanelModel CurrentPanel
        {
            get { return _sidePanels.CurrentPanel; }
            set
            {
                // The change is raised only on a real change, so setting the same panel again does
                // not notify.
                if (_sidePanels.CurrentPanel != value)
                {
                    _sidePanels.CurrentPanel = value;

                    // signal that the CurrentPanel property has changed
                    OnPropertyChanged("CurrentPanel");
                }
            }
        }

        public SidepanelCollection Panels
        {
            get { return _sidePanels; }
        }

        public CollectionViewSource SidepanelsView
        {
            get { return _view; }
        }

        /// <summary>
        /// Return reference to list of all sidepanels
        /// </summary>
        public SidepanelCollection SidePanelModels
        {
            get { return _sidePanels; }
        }

        public List<SidePanelModel> LocalPanels
        {
            get { return _localPanels; }
        }

        internal Node CurrentNavigatioNode
        {
            get
            {
                return _currentNavigatioNode;
            }
            set
            {
                _currentNavigatioNode = value;
            }
        }

        public bool IsActive
        {
            get { return _isActive; }
            set { _isActive = value; }
        }

        public bool IsInDragDropState { get; set; }

        /// <summary>
        /// Loads local sidepanels by adding them to SidepanelCollection - Panels.
        /// Called by Activate()
        /// </summary>
        private void LoadLocalSidepanels()
        {
            // There must be a fixed order on the screen.
            // If weRemovePanels() when activating sidepanel the fixed order will be lost, while 
            // the CurrentPanel might remain the same

            List<LandscapeServiceSidePanel> landscapeServices = ((LandscapeAccessor)Landscape.Instance).GetServices<LandscapeServiceSidePanel>();

            // Existing local panels are replaced only when the landscape lists side panel
            // services. With none, the current local panels are left as they are.
            if (landscapeServices.Count > 0)
            {
                if (_localPanels.Count > 0)
                {
                    // The copy is iterated for the same reason: RemovePanel removes from
                    // _localPanels.
                    foreach (SidePanelModel localPanel in new List<SidePanelModel>(_localPanels))
                    {
                        RemovePanel(localPanel);
                    }
                }
                _localPanels.Clear();
                foreach (LandscapeServiceSidePanel service in landscapeServices)
                {
                    SidePanelModel spMain = new SidePanelModel() { Type = PanelType.Local };
                    spMain.Title = (string)service.GetPropertyValue(CfgEnums.NameKey, false);
                    spMain.Id = service.GUID;
                    spMain.PanelUrl = (string)service.GetPropertyValue(CfgEnums.UrlKey, false);
                    AddPanel(spMain);

                }

                // A reload keeps an existing current panel and picks the first entry only when
                // none is set.
                if (CurrentPanel == null && _sidePanels.Count > 0)
                {
                    CurrentPanel = _sidePanels[0] as SidePanelModel;
                }
            }
        }

        /// <summary>
        /// INotifyPropertyChanged interface
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(ChangedPropertyEventArgs args)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, args);
            }
        }

        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }


        #region ViewModel implementation

        internal override void DeactivateCommands()
        {
            // All three commands must already exist, which the constructor ensures.
            if (_switchPanelCommand.IsActive)
            {
                _switchPanelCommand.Deactivate();
            }
            if (_refreshCommand.IsActive)
            {
                _refreshCommand.Deactivate();
            }
            if (_connectDisconnectCommand.IsActive)
            {
                _connectDisconnectCommand.Deactivate();
            }

        }

        internal override void ActivateCommands()
        {
            // With no panels, the commands stay inactive here. AddPanel later activates only the
            // switch command.
            if (HasPanels)
            {
                if (!_switchPanelCommand.IsActive)
                {
                    _switchPanelCommand.Activate();
                }
                if (!_refreshCommand.IsActive)
                {
                    _refreshCommand.Activate();
                }
                if (!_connectDisconnectCommand.IsActive)
                {
                    _connectDisconnectCommand.Activate();
                }
            }
        }

        #endregion

        #region Sidepanel handling

        /// <summary>
        /// return reference to all disconnected panels
        /// </summary>
        /// <returns></returns>
        private List<SidePanelModel> GetDisconnectedpanels()
        {
            // Disconnected panels come from the whole collection, whatever container they belong
            // to.
            return (from panel in Panels where panel is SidePanelModel && (panel as SidePanelModel).IsDisconnected select panel as SidePanelModel).ToList();
        }
        /// <summary>
        /// return reference to all sidepanels and local panels
        /// </summary>
        public IList<SidePanelModel> GetAllSidePanels()
        {
            // Local panels come first, then navigation panels. The separator is never included,
            // and each call builds a new list.
            List<SidePanelModel> sidePanels = new List<SidePanelModel>();
            if (_localPanels.Count > 0)
            {
                sidePanels.AddRange(_localPanels);
            }
            if (_navNodePanels.Count > 0)
            {
                sidePanels.AddRange(_navNodePanels);
            }
            return sidePanels;
        }

        /// <summary>
        /// return reference to all sidepanels linked to the given main canvas container
        /// panels may be shared between canvases
        /// </summary>
        /// <param name="canvasContainer"></param>
        /// <returns></returns>
        public IList<SidePanelModel> GetSidePanelsForCanvas(MainCanvasContainer canvasContainer, bool inlcudeLocalPanes)
        {
            List<SidePanelModel> sidePanels = new List<SidePanelModel>();
            if (_containerSidePanelModelMap.ContainsKey(canvasContainer))
            {
                sidePanels.AddRange(_containerSidePanelModelMap[canvasContainer]);
            }

            if (inlcudeLocalPanes && _localPanels.Count > 0)
            {
                sidePanels.AddRange(_localPanels);
            }

            //include all disconnected panels to the canvas, if not included
            List<SidePanelModel> disconnected = GetDisconnectedpanels();
            if (disconnected.Count > 0)
            {
                foreach (SidePanelModel panel in disconnected)
                {
                    if (!sidePanels.Contains(panel))
                    {
                        sidePanels.Add(panel);
                    }
                }
            }

            // This returns null, not an empty list, when the canvas has nothing.
            if (sidePanels.Count == 0)
            {
                return null;
            }
            return sidePanels;
        }

        /// <summary>
        /// return reference to sidepanels which are linked ONLY to the given main canvas container
        /// </summary>
        /// <param name="canvasContainer"></param>
        /// <param name="ignoreDisconnected">
        /// specifies if disconnected sidepanels must be returned
        /// </param>
        /// <returns></returns>
        public IList<SidePanelModel> GetUniqSidePanelsForCanvas(MainCanvasContainer canvasContainer, bool ignoreDisconnected)
        {
            List<SidePanelModel> result = new List<SidePanelModel>();
            if (_containerSidePanelModelMap.ContainsKey(canvasContainer))
            {
                IList<SidePanelModel> sidePanels = _containerSidePanelModelMap[canvasContainer];
                ICollection<CanvasContainerBase> canvases = _containerSidePanelModelMap.Keys;

                foreach (SidePanelModel panel in sidePanels)
                {
                    // With ignoreDisconnected false, disconnected panels are checked like the
                    // rest.
                    if (!panel.IsDisconnected || !ignoreDisconnected)
                    {
                        bool association = false;
                        //find panel association to other canvases
                        foreach (CanvasContainerBase cnvs in canvases)
                        {
                            if (cnvs != canvasContainer)
                            {
                                IList<SidePanelModel> otherCanvasPanels = _containerSidePanelModelMap[cnvs];
                                // A panel is left out as soon as any other container maps it too.
                                // An unmapped canvas gives an empty list, not null.
                                if (otherCanvasPanels.Contains(panel))
                                {
                                    association = true;
                                }
                            }
                        }
                        if (!association)
                        {
                            result.Add(panel);
                        }
                    }

                }
            }
            return result;

        }

        #endregion Sidepanel handling
    }
}
