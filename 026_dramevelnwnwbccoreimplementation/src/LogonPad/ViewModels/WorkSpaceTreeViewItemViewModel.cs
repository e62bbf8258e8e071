/*
 * Shows each workspace folder of the connection landscape as a node in a WPF tree view. Each
 * instance wraps one WorkspaceNode, builds child view models for its sub-nodes, and writes its
 * expansion state back into the node, saving the landscape when that state changes. Children load
 * lazily: a child builds its own children only when its node starts expanded or when its parent is
 * expanded. Each instance creates its own set of routed command models, all tied to the shared
 * screen view model, and every handler finds its tree item through the DataContext of the sending
 * FrameworkElement. The add-folder, rename and delete handlers change the WorkspaceNode model
 * first, then refresh or re-sort the view models, and then save through LandscapeAccessor.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.config;
using System.Windows.Input;
using dramevel.nw.nwbc.uiutil.BasicWpfExtensions;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using System.Windows;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.ViewModels
{
    /// <summary>
    /// Tree node view model for one WorkspaceNode. A root workspace passes a null parent to the
    /// base, and DeleteCommandModel and LoadServicesCommandModel check Parent for null to tell a
    /// root from a subfolder.
    /// </summary>
    internal class WorkSpaceTreeViewItemViewModel : TreeViewItemViewModel
    {
        /// <summary>
        /// The model node this item shows. Both constructors set it once, and Title, Description,
        /// IsReadOnly and the command handlers read it.
        /// </summary>
        private readonly WorkspaceNode _workSpaceNode;

        /// <summary>
        /// Typed as the base CommandModel but holds a LoadServicesCommandModel. Unlike the other
        /// commands, it is not added to AllCommands.
        /// </summary>
        private CommandModel _loadServicesCommand;

        private AddSubfolderCommandModel _addSubfolderCommand;
        private AddNewEntryCommandModel _addNewEntryCommand;
        private CreateNewNwbcConnectionCommandModel _addNewNwbcConnectionEntryCommand;
        private CreateNewSapLogonConnectionCommandModel _addNewSapLogonConnectionEntryCommand;
        private CreateNewSapLogonShortcutCommandModel _addNewSapShortcutEntryCommand;
        /// <summary>
        /// Typed as the base create-connection model but assigned the subclass whose OnExecute
        /// override passes a different ConnectionType.
        /// </summary>
        private CreateNewNwbcConnectionCommandModel _addNewFioriConnectionEntryCommand;
        private DeleteCommandModel _deleteCommand;
        private RenameCommandModel _renameCommand;
        private CopyCommandModel _copyCommand;
        private PasteCommandModel _pasteCommand;

        /// <summary>
        /// Filled from configuration by PermittedConnectionTypes on first read and null before
        /// that.
        /// </summary>
        private List<LandscapeServiceType> _permittedConnectionTypes;

        /// <summary>
        /// Holds every command built by CreateAndActivateCommands except the load-services one, in
        /// creation order.
        /// </summary>
        private List<CommandModel> _allCommands = new List<CommandModel>();

        /// <summary>
        /// Screen view model shared by the whole tree. It is handed to every child and every
        /// command, so all of them act on the same screen state.
        /// </summary>
        private SystemselectionScreenViewModel _systemSelectorView;

        /// <summary>
        /// Builds one command model per action, adds a keyboard gesture to each routed command,
        /// activates it and records it in AllCommands. OnQueryEnabled reports CanExecute only while
        /// IsActive, so activation is what enables a command. Both constructors call this, so every
        /// tree item gets its own command instances rather than sharing one set.
        /// </summary>
        private void CreateAndActivateCommands(SystemselectionScreenViewModel view)
        {
            // Activated but kept out of AllCommands, so code that iterates AllCommands skips it
            // and reaches it only through LoadConnectionsCommand.
            _loadServicesCommand = new LoadServicesCommandModel("LoadServices", view);
            _loadServicesCommand.Activate();

            // The cast requires Command to be a RoutedUICommand. For any other ICommand the
            // as-cast gives null and the InputGestures access throws NullReferenceException.
            _deleteCommand = new DeleteCommandModel(Translation.Get(NwbcTextID.SH_DELETE_BUTTON), view);
            (_deleteCommand.Command as RoutedUICommand).InputGestures.Add(new KeyGesture(Key.Delete));
            _deleteCommand.Activate();
            this.AllCommands.Add(_deleteCommand);

            // Ctrl+N is registered here for the generic new-entry command, whose OnExecute creates
            // a connection of ConnectionType.HTTP through the screen view model.
            this._addNewEntryCommand = new AddNewEntryCommandModel(Translation.Get(NwbcTextID.SH_NEW_ENTRY), view);
            (_addNewEntryCommand.Command as RoutedUICommand).InputGestures.Add(new KeyGesture(Key.N, ModifierKeys.Control));
            this.AllCommands.Add(_addNewEntryCommand);
            _addNewEntryCommand.Activate();

            this._addNewNwbcConnectionEntryCommand = new CreateNewNwbcConnectionCommandModel(Translation.Get(NwbcTextID.SH_NWBC_CONNECTION), view);
            (_addNewNwbcConnectionEntryCommand.Command as RoutedUICommand).InputGestures.Add(new KeyGesture(Key.N, ModifierKeys.Control));
            _addNewNwbcConnectionEntryCommand.Activate();
            this.AllCommands.Add(_addNewNwbcConnectionEntryCommand);

            // Adding Alt to Ctrl+N gives this command a gesture distinct from the plain Ctrl+N
            // gestures above.
            this._addNewSapLogonConnectionEntryCommand = new CreateNewSapLogonConnectionCommandModel(Translation.Get(NwbcTextID.SH_SAPGUI_CONNECTION), view);
            (_addNewSapLogonConnectionEntryCommand.Command as RoutedUICommand).InputGestures.Add(new KeyGesture(Key.N, ModifierKeys.Control | ModifierKeys.Alt));
            _addNewSapLogonConnectionEntryCommand.Activate();
            this.AllCommands.Add(_addNewSapLogonConnectionEntryCommand);

            this._addNewSapShortcutEntryCommand = new CreateNewSapLogonShortcutCommandModel(Translation.Get(NwbcTextID.SH_SAPGUI_SHORTCUT), view);
            (_addNewSapShortcutEntryCommand.Command as RoutedUICommand).InputGestures.Add(new KeyGesture(Key.S, ModifierKeys.Control));
            this.AllCommands.Add(_addNewSapShortcutEntryCommand);
            _addNewSapShortcutEntryCommand.Activate();

            // The field is typed as the base create-connection model, so WPF calls the subclass's
            // OnExecute override. Ctrl+Alt+F is its gesture.
            this._addNewFioriConnectionEntryCommand = new CreateNewFioriConnectionCommandModel(Translation.Get(NwbcTextID.SH_FIORI_CONNECTION), view);
            (_addNewFioriConnectionEntryCommand.Command as RoutedUICommand).InputGestures.Add(new KeyGesture(Key.F, ModifierKeys.Control | ModifierKeys.Alt));
            _addNewFioriConnectionEntryCommand.Activate();
            this.AllCommands.Add(_addNewFioriConnectionEntryCommand);

            // Ctrl+Shift+N opens the folder-name popup implemented in AddSubfolderCommandModel.
            this._addSubfolderCommand = new AddSubfolderCommandModel(Translation.Get(NwbcTextID.SH_NEW_SUBFOLDER), view);
            (_addSubfolderCommand.Command as RoutedUICommand).InputGestures.Add(new KeyGesture(Key.N, ModifierKeys.Control | ModifierKeys.Shift));
            _addSubfolderCommand.Activate();
            this.AllCommands.Add(_addSubfolderCommand);

            this._renameCommand = new RenameCommandModel(Translation.Get(NwbcTextID.SH_RENAME), view);
            (_renameCommand.Command as RoutedUICommand).InputGestures.Add(new KeyGesture(Key.R, ModifierKeys.Control));
            _renameCommand.Activate();
            this.AllCommands.Add(_renameCommand);

            this._copyCommand = new CopyCommandModel(Translation.Get(NwbcTextID.SH_COPY), view);
            (_copyCommand.Command as RoutedUICommand).InputGestures.Add(new KeyGesture(Key.C, ModifierKeys.Control));
            _copyCommand.Activate();
            this.AllCommands.Add(_copyCommand);

            this._pasteCommand = new PasteCommandModel(Translation.Get(NwbcTextID.SH_PASTE), view);
            (_pasteCommand.Command as RoutedUICommand).InputGestures.Add(new KeyGesture(Key.V, ModifierKeys.Control));
            _pasteCommand.Activate();
            this.AllCommands.Add(_pasteCommand);
        }

        /// <summary>
        /// Returns the live list rather than a copy, so a caller that adds or removes entries
        /// changes this item's command list directly.
        /// </summary>
        public List<CommandModel> AllCommands
        {
            get { return _allCommands; }       
        }

        /// <summary>
        /// Skips a child that is already present, as judged by Contains. Otherwise it adds the
        /// child and re-sorts Children with BasicWpfExtensions.Sort, so a newly added folder takes
        /// its place among its siblings instead of staying at the end.
        /// </summary>
        internal override void AddChild(TreeViewItemViewModel child)
        {
            if (!Children.Contains(child))
            {
                base.AddChild(child);
                BasicWpfExtensions.Sort<TreeViewItemViewModel>(Children);
            }
        }

        /// <summary>
        /// Reads the configured types once and caches them, so a configuration change made later is
        /// not seen by this instance.
        /// </summary>
        public List<LandscapeServiceType> PermittedConnectionTypes
        {
            get
            {   if (_permittedConnectionTypes == null)
                {
                    // The config value must be a LandscapeServiceType array, or the cast throws.
                    // Wrapping it in a new List lets the Add below run without touching the
                    // configured array.
                    _permittedConnectionTypes = new List<LandscapeServiceType>((LandscapeServiceType[])NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.PERMITTED_CONNECTION_TYPES, false));

                    // add NWBCNativeHttp access for all NWBCWebGUIHttp items
                    if (_permittedConnectionTypes.Contains(LandscapeServiceType.NWBCWebGUIHttp) && !_permittedConnectionTypes.Contains(LandscapeServiceType.NWBCNativeHttp))
                    {
                        // The Contains check above keeps NWBCNativeHttp from appearing twice when
                        // the configuration already lists it.
                        _permittedConnectionTypes.Add(LandscapeServiceType.NWBCNativeHttp);
                    }
                }
                
                return _permittedConnectionTypes;
            }
        }

        /// <summary>
        /// Root constructor. It passes a null parent to the base and always loads its immediate
        /// child folders, whereas the child constructor loads them only when the node is marked
        /// expanded.
        /// </summary>
        public WorkSpaceTreeViewItemViewModel(WorkspaceNode workspaceNode, SystemselectionScreenViewModel view)
            : base(null)
        {
            _workSpaceNode = workspaceNode;

            this.IsEnabled = true;
            _systemSelectorView = view;
            // Children must exist before IsExpanded is set, because the setter walks Children to
            // preload the next level.
            LoadMyChildren(false);

            // The item expands only when the stored flag is set and at least one sub-node exists.
            // For example, Expanded true with zero Nodes stays collapsed.
            this.IsExpanded = workspaceNode.Expanded && workspaceNode.Nodes.Any();

            // Restores the selection the screen view model remembers, matched by node GUID.
            if (workspaceNode.GUID == _systemSelectorView.LasSelectedWorkspaceNodeGuid)
            {
                this.IsSelected = true;
            }

            // Subscribed after IsExpanded and IsSelected are applied. Any change notification
            // raised while the stored state is applied therefore never reaches the handler that
            // writes Expanded back and saves.
            PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(WorkSpaceTreeViewItemViewModelPropertyChanged);
            CreateAndActivateCommands(view);

            // Keeps HaseWorkspaceItems current. Each add or remove on the node's item collection
            // raises its change notification, and the delete command's enablement depends on that
            // value.
            workspaceNode.ItemsInternal.CollectionChanged += ItemsInternal_CollectionChanged;
        }

        /// <summary>
        /// Only the notification is raised here; HaseWorkspaceItems recomputes its value from the
        /// model when it is read.
        /// </summary>
        private void ItemsInternal_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            SendPropertyChanged("HaseWorkspaceItems");
        }

        /// <summary>
        /// True when the node holds at least one WorkspaceItem. It reads Items, while the change
        /// event is hooked on ItemsInternal.
        /// </summary>
        public bool HaseWorkspaceItems
        {
            get
            {
                return _workSpaceNode.Items.IsAny<WorkspaceItem>();
            }
        }

        /// <summary>
        /// Overrides the base to preload one level ahead. When this item opens, each child builds
        /// its own children, so that level is ready before the user expands a child.
        /// </summary>
        public override bool IsExpanded
        {
            get
            {
                return _isExpanded;
            }
            set
            {
                // Assigning the current value does nothing: no notification is raised and no
                // children are loaded.
                if (value != _isExpanded)
                {
                    _isExpanded = value;
                    OnIsExpandedChanged();

                    // Runs only on opening, not on collapsing. LoadChildren never clears, so
                    // reopening leaves already built children untouched.
                    if (this.HasChildren && _isExpanded)
                    {
                        foreach (var child in Children)
                        {
                            (child as WorkSpaceTreeViewItemViewModel).LoadChildren();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Child constructor. It builds its own children only when the stored node is marked
        /// expanded. Otherwise they are built later, either by the parent's IsExpanded setter or
        /// through LoadChildren.
        /// </summary>
        public WorkSpaceTreeViewItemViewModel(WorkspaceNode workspaceNode, WorkSpaceTreeViewItemViewModel parent, SystemselectionScreenViewModel view)
            : base(parent)
        {
            _systemSelectorView = view;
            _workSpaceNode = workspaceNode;

            this.IsEnabled = true;

            // Children are loaded before IsExpanded is set below, for the same reason as in the
            // root constructor.
            if (workspaceNode.Expanded)
            {
                LoadMyChildren(false);
            }

            // Follows the same rule as the root: expanded only when the flag is set and there are
            // sub-nodes.
            this.IsExpanded = workspaceNode.Expanded && workspaceNode.Nodes.Any();

            if (workspaceNode.GUID == _systemSelectorView.LasSelectedWorkspaceNodeGuid)
            {
                this.IsSelected = true;
            }

            // Subscribed after the stored state is applied, so constructing a child never triggers
            // a save.
            PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(WorkSpaceTreeViewItemViewModelPropertyChanged);
            CreateAndActivateCommands(view);

            workspaceNode.ItemsInternal.CollectionChanged += ItemsInternal_CollectionChanged;
        }

        /// <summary>
        /// Writes the expansion state to the model and saves the whole landscape. It does so only
        /// when the values differ, so a notification that leaves the state unchanged causes no
        /// save.
        /// </summary>
        void WorkSpaceTreeViewItemViewModelPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName.Equals("IsExpanded"))
            {
                if (_workSpaceNode.Expanded != this.IsExpanded)
                {
                    _workSpaceNode.Expanded = this.IsExpanded;

                    (Landscape.Instance as LandscapeAccessor).Save();
                }
            }
        }

        /// <summary>
        /// Base hook for lazy loading. Because it passes reload false, an item that already has
        /// children keeps them.
        /// </summary>
        protected override void LoadChildren()
        {
            LoadMyChildren(false);
        }

        /// <summary>
        /// Forces a rebuild from the model. The delete handler calls it on the parent after
        /// removing a child node, so the view models match the model again.
        /// </summary>
        internal void ReloadChildren()
        {

            LoadMyChildren(true);
        }

        /// <summary>
        /// With reload false, it builds children only when none exist. With reload true, it clears
        /// them and rebuilds. New children are created in Name order from the model's Nodes, each
        /// pointing back to this item as parent.
        /// </summary>
        private void LoadMyChildren(bool reload)
        {
            if (reload && (HasChildren))
            {
                Children.Clear();
            }

            // The non-short-circuit | evaluates both operands; neither has side effects, so the
            // result is the same as with ||.
            if (!HasChildren | reload)
            {
                // A null node or an empty Nodes collection leaves Children as it is, which is
                // empty after a reload.
                if (_workSpaceNode != null)
                {
                    if (_workSpaceNode.Nodes.IsAny())
                    {
                        // Ordered by Name with the default comparer. Each new child may build its
                        // own children in its constructor when its node is expanded, so loading
                        // can recurse through every expanded level.
                        var workspaces = _workSpaceNode.Nodes.OrderBy(o => o.Name).ToList();

                        foreach (WorkspaceNode node in workspaces)
                        {
                            // Constructing the child also hooks the child node's ItemsInternal
                            // collection and creates a fresh command set for it.
                            WorkSpaceTreeViewItemViewModel tree = new WorkSpaceTreeViewItemViewModel(node, this, _systemSelectorView);
                            Children.Add(tree);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Read live from the model. After a rename, only a Title change notification is needed to
        /// refresh the display.
        /// </summary>
        public String Title
        {
            get {
                return _workSpaceNode.Name;
            }
        }

        /// <summary>
        /// Returns Title, so the item shows by name wherever WPF falls back to ToString.
        /// </summary>
        public override String ToString()
        {
            return this.Title;
        }

        /// <summary>
        /// DeleteCommandModel reads this to refuse deleting a read-only folder.
        /// </summary>
        public bool IsReadOnly
        {
            get
            {
                return _workSpaceNode.IsReadOnly;
            }
        }

        public String Description
        {
            get
            {
                return _workSpaceNode.Description;
            }
        }

        /// <summary>
        /// Exposed for the command handlers, which change the model through it.
        /// </summary>
        public WorkspaceNode WorkspaceNode
        {
            get {
                return _workSpaceNode;
            }
        }

        /// <summary>
        /// The only public access to the load-services command, since that command is not in
        /// AllCommands.
        /// </summary>
        public CommandModel LoadConnectionsCommand
        {
            get { return _loadServicesCommand; }
        }

        #region Compare

        /// <summary>
        /// Orders siblings by Title with an ordinal, case-insensitive comparison. For example,
        /// "alpha" sorts before "Beta" because A and B are compared after case folding. The cast
        /// requires every sibling to be a WorkSpaceTreeViewItemViewModel; any other type throws
        /// InvalidCastException.
        /// </summary>
        public override int CompareTo(TreeViewItemViewModel other) {
            return String.Compare(Title, ((WorkSpaceTreeViewItemViewModel)other).Title, StringComparison.OrdinalIgnoreCase);
        }

        #endregion Compare

        #region CommandModels

        /// <summary>
        /// These getters expose each command as a CommandModel. All of them are set once, during
        /// construction, by CreateAndActivateCommands.
        /// </summary>
        public CommandModel PasteCommand
        {
            get { return _pasteCommand; }
        }

        public CommandModel CopyCommand
        {
            get { return _copyCommand; }
        }

        public CommandModel RenameCommand
        {
            get { return _renameCommand; }
        }

        public CommandModel DeleteCommand
        {
            get { return _deleteCommand; }
        }

        public CommandModel AddNewEntryCommand
        {
            get { return this._addNewEntryCommand; }
        }

        public CommandModel AddNewNwbcConnectionEntryCommand
        {
            get { return _addNewNwbcConnectionEntryCommand; }
        }

        public CommandModel AddNewSapLogonConnectionEntryCommand
        {
            get { return _addNewSapLogonConnectionEntryCommand; }
        }

        public CommandModel AddNewSapLogonShortcutEntryCommand
        {
            get { return _addNewSapShortcutEntryCommand; }
        }

        public CommandModel AddNewFioriConnectionEntryCommand
        {
            get { return _addNewFioriConnectionEntryCommand; }
        }

        public CommandModel AddSubfolderCommand
        {
            get { return _addSubfolderCommand; }
        }

        #endregion CommandModels

        #region CommandModelImplementations

        /// <summary>
        /// Loads the services of the invoked folder into the screen view model, then asks the
        /// screen view model to select a connection.
        /// </summary>
        private class LoadServicesCommandModel : CommandModel
        {
            private SystemselectionScreenViewModel _viewModel;

            public LoadServicesCommandModel(String description, SystemselectionScreenViewModel viewModel)
                : base(description)
            {
                _viewModel = viewModel;
            }

            /// <summary>
            /// Enabled exactly while active. Setting Handled stops the CanExecute query from
            /// routing further up the element tree.
            /// </summary>
            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                if (IsActive)
                {
                    e.CanExecute = true;
                }
                else
                {
                    e.CanExecute = false;
                }

                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                // The sender must be a FrameworkElement, because its DataContext identifies the
                // tree item. If the DataContext is another type, the item is null and nothing
                // happens.
                WorkSpaceTreeViewItemViewModel viewTreeItemModel = (sender as FrameworkElement).DataContext as WorkSpaceTreeViewItemViewModel;

                if (viewTreeItemModel != null)
                {
                    WorkSpaceTreeViewItemViewModel root = this.GetRoot(viewTreeItemModel);
                    // Services are loaded before SelectConnection runs, so the selection is made
                    // from the freshly loaded set.
                    _viewModel.LoadServicesForWorkspaceNode(viewTreeItemModel.WorkspaceNode);
                    _viewModel.SelectConnection();
                }
            }

            /// <summary>
            /// Walks Parent links recursively to the item whose Parent is null. For example, from a
            /// folder two levels down it recurses twice and returns the root workspace.
            /// </summary>
            private WorkSpaceTreeViewItemViewModel GetRoot(WorkSpaceTreeViewItemViewModel item)
            {
                if (item.Parent == null)
                {
                    return item;
                }

                return this.GetRoot(item.Parent as WorkSpaceTreeViewItemViewModel);
            }
        }

        /// <summary>
        /// Creates a connection of ConnectionType.HTTP through the screen view model. The tree item
        /// is only checked for presence and is not passed on.
        /// </summary>
        private class AddNewEntryCommandModel : CommandModel
        {
            private SystemselectionScreenViewModel _viewModel;

            public AddNewEntryCommandModel(String description, SystemselectionScreenViewModel viewModel)
                : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                if (IsActive)
                {
                    e.CanExecute = true;
                }
                else
                {
                    e.CanExecute = false;
                }

                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                WorkSpaceTreeViewItemViewModel viewTreeItemModel = (sender as FrameworkElement).DataContext as WorkSpaceTreeViewItemViewModel;

                if (viewTreeItemModel != null)
                {
                    _viewModel.CreateNewNwbcConnection(nwbc.model.api.runtime.ConnectionType.HTTP);
                }
            }
        }

        /// <summary>
        /// Prompts for a folder name in a modal popup. On OK with a non-empty name, it adds a child
        /// node to the model, shows the new node selected under its expanded parent, loads its
        /// services and saves.
        /// </summary>
        private class AddSubfolderCommandModel : CommandModel
        {
            private SystemselectionScreenViewModel _viewModel;

            public AddSubfolderCommandModel(String description, SystemselectionScreenViewModel viewModel)
                : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                if (IsActive)
                {
                    e.CanExecute = true;
                }
                else
                {
                    e.CanExecute = false;
                }

                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                WorkSpaceTreeViewItemViewModel viewTreeItemModel = (sender as FrameworkElement).DataContext as WorkSpaceTreeViewItemViewModel;

                if (viewTreeItemModel != null)
                {
                    WorkspaceNode worksspaceNode = viewTreeItemModel.WorkspaceNode;

                    PopupWindow window = new PopupWindow();
                    EditFolderCanvas canvas = new EditFolderCanvas();

                    // Collapses the popup's own container and hosts the name editor in _canvas
                    // instead. The window width follows the editor's width.
                    window._canvasContainer.Visibility = Visibility.Collapsed;
                    window._canvas.Children.Add(canvas);

                    window.SetTitle(Translation.Get(NwbcTextID.SH_FOLDER_NAME));
                    window.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                    // Setting Owner together with CenterOwner centres the dialog over the active
                    // canvas window.
                    window.Owner = CanvasWindow.ActiveWindow;
                    window.Width = canvas.Width;

                    String ok = Translation.Get(NwbcTextID.SH_OK_BUTTON);
                    String cancel = Translation.Get(NwbcTextID.SH_CANCEL_BUTTON);

                    // The callback receives the clicked button's label, so OK is recognised by
                    // comparing it with the translated OK text. The name is captured first, then
                    // the window is closed whichever button was pressed.
                    window.InitButtons((String buttonName) =>
                    {
                        String newName = canvas._name.Text;
                        window.JustClose(true);
                        if (buttonName == ok)
                        {
                            // Only the empty string is rejected. A name of spaces, or one equal to
                            // a sibling's name, is accepted.
                            if (!(newName.Equals(String.Empty)))
                            {
                                // The model is changed first. AddChildNode returns the new node,
                                // and the view model built for it joins the tree through AddChild,
                                // which re-sorts the siblings.
                                WorkspaceNode workspaceNode = worksspaceNode.AddChildNode(newName);
                                WorkSpaceTreeViewItemViewModel tree = new WorkSpaceTreeViewItemViewModel(workspaceNode, viewTreeItemModel, _viewModel);

                                viewTreeItemModel.AddChild(tree);
                                // Expanding the parent makes the new folder visible. Selecting it
                                // and loading its services then switches the screen to the new
                                // folder.
                                viewTreeItemModel.IsExpanded = true;
                                tree.IsSelected = true;

                                _viewModel.LoadServicesForWorkspaceNode(workspaceNode);

                                (Landscape.Instance as LandscapeAccessor).Save();
                            }
                        }
                    }, ok, ok, cancel);
                    // ShowDialog blocks until the button callback closes the window.
                    window.ShowDialog();
                }
            }
        }

        /// <summary>
        /// Delegates to the screen view model's shortcut creation. The tree item is only checked
        /// for presence.
        /// </summary>
        private class CreateNewSapLogonShortcutCommandModel : CommandModel
        {
            private SystemselectionScreenViewModel _viewModel;

            public CreateNewSapLogonShortcutCommandModel(String description, SystemselectionScreenViewModel viewModel)
                : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                if (IsActive)
                {
                    e.CanExecute = true;
                }
                else
                {
                    e.CanExecute = false;
                }

                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                WorkSpaceTreeViewItemViewModel viewTreeItemModel = (sender as FrameworkElement).DataContext as WorkSpaceTreeViewItemViewModel;

                if (viewTreeItemModel != null)
                {
                    _viewModel.CreateNewSapLogonShortcut();
                }
            }
        }

        /// <summary>
        /// Delegates connection creation to the screen view model. Like the other create commands,
        /// it only requires a tree item behind the sender.
        /// </summary>
        private class CreateNewSapLogonConnectionCommandModel : CommandModel
        {
            private SystemselectionScreenViewModel _viewModel;

            public CreateNewSapLogonConnectionCommandModel(String description, SystemselectionScreenViewModel viewModel)
                : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                if (IsActive)
                {
                    e.CanExecute = true;
                }
                else
                {
                    e.CanExecute = false;
                }

                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                WorkSpaceTreeViewItemViewModel viewTreeItemModel = (sender as FrameworkElement).DataContext as WorkSpaceTreeViewItemViewModel;

                if (viewTreeItemModel != null)
                {
                    _viewModel.CreateNewSapLogonConnection();
                }
            }
        }

        /// <summary>
        /// Base for the connection-create commands. _viewModel is protected so the subclass below
        /// can reach it with a different connection type.
        /// </summary>
        private class CreateNewNwbcConnectionCommandModel : CommandModel
        {
            protected SystemselectionScreenViewModel _viewModel;

            public CreateNewNwbcConnectionCommandModel(String description, SystemselectionScreenViewModel viewModel)
                : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                if (IsActive)
                {
                    e.CanExecute = true;
                }
                else
                {
                    e.CanExecute = false;
                }

                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                WorkSpaceTreeViewItemViewModel viewTreeItemModel = (sender as FrameworkElement).DataContext as WorkSpaceTreeViewItemViewModel;

                if (viewTreeItemModel != null)
                {
                    _viewModel.CreateNewNwbcConnection(nwbc.model.api.runtime.ConnectionType.HTTP);
                }
            }
        }

        /// <summary>
        /// Keeps the base's enablement and overrides only OnExecute, to pass a different
        /// ConnectionType.
        /// </summary>
        private class CreateNewFioriConnectionCommandModel : CreateNewNwbcConnectionCommandModel
        {
            public CreateNewFioriConnectionCommandModel(String description, SystemselectionScreenViewModel viewModel)
                : base(description, viewModel)
            {
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                WorkSpaceTreeViewItemViewModel viewTreeItemModel = (sender as FrameworkElement).DataContext as WorkSpaceTreeViewItemViewModel;

                if (viewTreeItemModel != null)
                {
                    _viewModel.CreateNewNwbcConnection(nwbc.model.api.runtime.ConnectionType.FIORI);
                }
            }
        }

        /// <summary>
        /// Enables deletion only for an empty, writable folder, and for a root workspace only while
        /// more than two workspaces exist. On confirmation, it removes a subfolder from its parent
        /// node, or hands a root workspace to the screen view model.
        /// </summary>
        private class DeleteCommandModel : CommandModel
        {
            private SystemselectionScreenViewModel _viewModel;

            public DeleteCommandModel(String description, SystemselectionScreenViewModel viewModel)
                : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                bool canExecute = false;

                if (IsActive)
                {
                    WorkSpaceTreeViewItemViewModel viewTreeItemModel = (sender as FrameworkElement).DataContext as WorkSpaceTreeViewItemViewModel;

                    if (viewTreeItemModel != null)
                    {
                        // A subfolder always passes this test. A root workspace passes only when
                        // Workspaces.Count is greater than 2: with 3 workspaces one can be
                        // deleted, with 2 none can.
                        if (!(viewTreeItemModel.WorkspaceNode is Workspace) || _viewModel.Workspaces.Count > 2)
                        {
                            if (!viewTreeItemModel.IsReadOnly)
                            {
                                // A folder with loaded child folders, or with items, fails here,
                                // so only empty folders reach canExecute true.
                                if (!viewTreeItemModel.HasChildren)
                                {
                                    if (!viewTreeItemModel.HaseWorkspaceItems)
                                    {
                                        canExecute = true;
                                    }
                                }
                            }
                        }
                    }
                }

                // The default of false covers an inactive command, a missing tree item and every
                // failed test.
                e.CanExecute = canExecute;
                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                WorkSpaceTreeViewItemViewModel viewTreeItemModel = (sender as FrameworkElement).DataContext as WorkSpaceTreeViewItemViewModel;

                if (viewTreeItemModel != null)
                {
                    String yes = Translation.Get(NwbcTextID.SH_DELETE_BUTTON);
                    String no = Translation.Get(NwbcTextID.SH_CANCEL_BUTTON);
                    // Root workspaces and subfolders get different confirmation texts, each filled
                    // in with the item's Title.
                    NwbcTextID textId = viewTreeItemModel.WorkspaceNode is Workspace ? NwbcTextID.SH_CONFIRM_DELETE_WORKSPACE_QUESTION : NwbcTextID.SH_CONFIRM_DELETE_SUBFOLDER_QUESTION;
                    String text = Translation.Get(textId, viewTreeItemModel.Title);
                    String caption = Translation.Get(NwbcTextID.SH_CONFIRM_DELETE_TITLE);
                    // MessageDialog.Show returns the label of the clicked button, so the answer is
                    // compared with the translated delete label.
                    String answer = MessageDialog.Show(new MessageDialog.Form(caption, text, MessageDialogCanvas.Icon.Warning, yes, yes, no));

                    if (answer == yes)
                    {
                        // For a subfolder, the node is removed from the parent's model node, the
                        // parent's child view models are rebuilt from the model, and the landscape
                        // is saved.
                        if (viewTreeItemModel.Parent != null)
                        {
                            (viewTreeItemModel.Parent as WorkSpaceTreeViewItemViewModel).WorkspaceNode.RemoveChildNode(viewTreeItemModel.WorkspaceNode);
                            (viewTreeItemModel.Parent as WorkSpaceTreeViewItemViewModel).ReloadChildren();

                            (Landscape.Instance as LandscapeAccessor).Save();
                        }
                        else
                        {
                            // A root item goes to RemoveWorkSpace only if its node is a Workspace;
                            // the screen view model handles the rest of that removal.
                            if (viewTreeItemModel.WorkspaceNode is Workspace)
                            {
                                _viewModel.RemoveWorkSpace(viewTreeItemModel);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Edits the folder name in the same popup used for adding, prefilled with the current
        /// Title. On OK with a changed, non-empty name, it renames the model node, refreshes Title,
        /// re-sorts and saves.
        /// </summary>
        private class RenameCommandModel : CommandModel
        {
            private SystemselectionScreenViewModel _viewModel;

            public RenameCommandModel(String description, SystemselectionScreenViewModel viewModel)
                : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                if (IsActive)
                {
                    e.CanExecute = true;
                }
                else
                {
                    e.CanExecute = false;
                }

                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                // A sender that is not a FrameworkElement leaves the item null, so the command
                // does nothing instead of throwing.
                var frameworkElement = sender as FrameworkElement;
                WorkSpaceTreeViewItemViewModel viewTreeItemModel = null;

                if (frameworkElement != null)
                {
                    viewTreeItemModel = frameworkElement.DataContext as WorkSpaceTreeViewItemViewModel;
                }

                if (viewTreeItemModel != null)
                {
                    WorkspaceNode worksspaceNode = viewTreeItemModel.WorkspaceNode;

                    PopupWindow window = new PopupWindow();
                    EditFolderCanvas canvas = new EditFolderCanvas();

                    window._canvasContainer.Visibility = Visibility.Collapsed;
                    window._canvas.Children.Add(canvas);

                    canvas._name.Text = viewTreeItemModel.Title;
                    window.SetTitle(Translation.Get(NwbcTextID.SH_FOLDER_NAME));
                    window.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                    window.Owner = CanvasWindow.ActiveWindow;
                    window.Width = canvas.Width;

                    String ok = Translation.Get(NwbcTextID.SH_OK_BUTTON);
                    String cancel = Translation.Get(NwbcTextID.SH_CANCEL_BUTTON);

                    window.InitButtons((String buttonName) =>
                    {
                        String newName = canvas._name.Text;
                        window.JustClose(true);
                        if (buttonName == ok)
                        {
                            // An unchanged name skips every step, including the save. For example,
                            // clicking OK without editing writes nothing.
                            if (!(worksspaceNode.Name.Equals(canvas._name.Text)))
                            {
                                if (!(canvas._name.Text.Equals(String.Empty)))
                                {
                                    worksspaceNode.Name = canvas._name.Text;
                                    // Title reads the model live, so raising the notification is
                                    // enough to update the tree text.
                                    viewTreeItemModel.SendPropertyChanged("Title");
                                    // A root workspace also appears in the screen's workspace
                                    // combo box, so that entry must be refreshed as well as the
                                    // tree.
                                    if (worksspaceNode is Workspace)
                                    {
                                        // Iterates a copy of AvailableWorkspaces, so
                                        // SortWorkSpaces can reorder the original collection
                                        // during the loop without breaking the enumeration.
                                        List<ComboBoxItem> helper = new List<ComboBoxItem>();
                                        helper.AddRange(_viewModel.AvailableWorkspaces);

                                        foreach (ComboBoxItem item in helper)
                                        {
                                            if (item.Content == worksspaceNode)
                                            {
                                                // Setting Content to the same object would not count
                                                // as a change. Clearing it first makes the combo box
                                                // item redisplay the renamed workspace.
                                                item.Content = null;
                                                item.Content = worksspaceNode;
                                                _viewModel.SortWorkSpaces();
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // A subfolder only needs its siblings re-sorted, so the
                                        // renamed entry moves to its new place in the order.
                                        if (viewTreeItemModel.Parent != null)
                                        {
                                            viewTreeItemModel.Parent.Children.Sort();
                                        }
                                    }

                                    (Landscape.Instance as LandscapeAccessor).Save();

                                }
                            }
                        }
                    }, ok, ok, cancel);
                    window.ShowDialog();
                }
            }
        }

        /// <summary>
        /// Bound to Ctrl+C in CreateAndActivateCommands. As with the other simple commands,
        /// enablement follows IsActive alone.
        /// </summary>
        private class CopyCommandModel : CommandModel
        {
            private SystemselectionScreenViewModel _viewModel;

            public CopyCommandModel(String description, SystemselectionScreenViewModel viewModel)
                : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                if (IsActive)
                {
                    e.CanExecute = true;
                }
                else
                {
                    e.CanExecute = false;
                }

                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                WorkSpaceTreeViewItemViewModel viewTreeItemModel = (sender as FrameworkElement).DataContext as WorkSpaceTreeViewItemViewModel;
            }
        }

        /// <summary>
        /// Bound to Ctrl+V in CreateAndActivateCommands. Enablement follows IsActive, and the query
        /// is marked handled so it stops routing at this binding.
        /// </summary>
        private class PasteCommandModel : CommandModel
        {
            private SystemselectionScreenViewModel _viewModel;

            public PasteCommandModel(String description, SystemselectionScreenViewModel viewModel)
                : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                if (IsActive)
                {
                    e.CanExecute = true;
                }
                else
                {
                    e.CanExecute = false;
                }

                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                WorkSpaceTreeViewItemViewModel viewTreeItemModel = (sender as FrameworkElement).DataContext as WorkSpaceTreeViewItemViewModel;
            }
        }

        #endregion CommandModelImplementations
    }
}
