/*
 * Backs a settings page that lists connections and lets the user add, delete and reorder them,
 * then apply, confirm or discard the changes. Edits stay in memory until saved: deletions are
 * queued in DeletedConnections, additions are tracked in NewConnections, and changed properties
 * sit in the dirty config models; together these three decide IsDirty. PersistConfiguration is
 * where queued deletions reach the landscape, the base saves, and both lists are cleared. The
 * nested command classes read this view model's state to decide enablement and call back into it.
 * Up, Down and order persistence act only when the view model is a
 * SearchProviderConnectionsViewModel. Subclasses supply the list through LoadConnections and new
 * entries through AddNewConnection.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Media;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Input;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.ui.controls.speedbar;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.settings;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.runtime.implementation;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels
{
    internal class ConnectionsPageViewModel : OptionsDialogViewModel, INotifyPropertyChanged
    {
        /// <summary>
        /// Button captions. The constructor fills them from translations, and the New, Delete, Up
        /// and Down setters replace them and raise PropertyChanged so bound buttons refresh.
        /// </summary>
        private string NEW;
        private string DELETE;
        private string UP;
        private string DOWN;

        /// <summary>
        /// Goes through the property setters rather than the fields, so each new caption is
        /// announced to bindings; the base call handles the shared texts.
        /// </summary>
        internal override void TranslateTexts()
        {
            base.TranslateTexts();
            New = Translation.Get(NwbcTextID.SH_NEW_BUTTON);
            Delete = Translation.Get(NwbcTextID.SH_DELETE_BUTTON);
            Up = Translation.Get(NwbcTextID.SH_UP_BUTTON);
            Down = Translation.Get(NwbcTextID.SH_DOWN_BUTTON);
        }

        /// <summary>
        /// Created once in the constructor. ActivateCommands and DeactivateCommands switch them
        /// together with the base commands, and each command only enables itself while active.
        /// </summary>
        protected readonly CommandModel _newCommand;
        protected readonly CommandModel _deleteCommand;
        protected readonly CommandModel _upCommand;
        protected readonly CommandModel _downCommand;

        public CommandModel NewCommandModel
        {
            get { return _newCommand; }
        }

        public CommandModel DeleteCommandModel
        {
            get { return _deleteCommand; }
        }

        public CommandModel UpCommandModel
        {
            get { return _upCommand; }
        }

        public CommandModel DownCommandModel
        {
            get { return _downCommand; }
        }

        /// <summary>
        /// Enablement needs at least one writable connection among the selected ones; the
        /// confirmation prompt and the skipping of read-only entries happen in
        /// DeleteSelectedConnections.
        /// </summary>
        protected class DeleteCommand : CommandModel
        {
            private readonly OptionsDialogViewModel _viewModel;

            public DeleteCommand(OptionsDialogViewModel viewModel, string description) : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                ConnectionsPageViewModel myViewModel = _viewModel as ConnectionsPageViewModel;
                // Starts from false and becomes true as soon as any selected connection's
                // landscape service is writable. A read-only page, an inactive command or another
                // view model type keeps it disabled.
                if (IsActive && myViewModel != null && !myViewModel.IsReadOnly)
                {
                    e.CanExecute = false;
                    // hat man auch nur eine ausgewaehlte mit Schreibrechten.
                    foreach (ConnectionEntryView connectionEntryView in myViewModel.SelectedConnections)
                    {
                        if (!connectionEntryView.LandscapeService.IsReadOnly)
                            e.CanExecute = true;
                    }
                }
                else
                {
                    e.CanExecute = false;
                }

                // Handled is set in every branch so the routed query stops here.
                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                ConnectionsPageViewModel myViewModel = _viewModel as ConnectionsPageViewModel;
                if (myViewModel != null)
                {
                    myViewModel.DeleteSelectedConnections();
                }
            }
        }

        /// <summary>
        /// Moves the selected connection one place earlier and renumbers sort priorities. It only
        /// acts on a SearchProviderConnectionsViewModel and stays disabled for any other view
        /// model.
        /// </summary>
        protected class UpCommand : CommandModel
        {
            private readonly OptionsDialogViewModel _viewModel;

            public UpCommand(OptionsDialogViewModel viewModel, string description) : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                e.Handled = true;
                e.CanExecute = false;
                SearchProviderConnectionsViewModel myViewModel = _viewModel as SearchProviderConnectionsViewModel;
                // The count uses IsSelected flags (exactly one must be set), while the position
                // comes from SelectedConnection. For example, with [A, B, C] and B selected, index
                // 1 is not 0, so the command is enabled; with A selected it is not.
                if (IsActive && myViewModel != null && (myViewModel.SelectedConnections.Count == 1))
                {
                    bool firstConnectionIsSelected = myViewModel.Connections.IndexOf(myViewModel.SelectedConnection) == 0;
                    if (!firstConnectionIsSelected)
                    {
                        e.CanExecute = true;
                    }
                }
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                SearchProviderConnectionsViewModel myViewModel = _viewModel as SearchProviderConnectionsViewModel;
                if (myViewModel != null && myViewModel.SelectedConnection != null)
                {
                    int index = myViewModel.Connections.IndexOf(myViewModel.SelectedConnection);
                    // Move shifts the item within the ObservableCollection and raises a move
                    // notification; B at index 1 moves to 0, giving [B, A, C].
                    myViewModel.Connections.Move(index, index - 1);
                }
                // This runs outside the null check; UpdateSortPriorities does nothing unless it
                // gets a SearchProviderConnectionsViewModel, because the is test is false for
                // null.
                UpdateSortPriorities(myViewModel);
            }

            /// <summary>
            /// Sets each SortPriority to the item's current list index, so after the move above B,
            /// A and C get 0, 1 and 2.
            /// </summary>
            internal static void UpdateSortPriorities(SearchProviderConnectionsViewModel viewmodel) {
                if (viewmodel is SearchProviderConnectionsViewModel)
                {
                    foreach (SearchConnectionView conn in viewmodel.Connections)
                    {
                        conn.SortPriority = viewmodel.Connections.IndexOf(conn);
                    }
                }
            }
        }

        /// <summary>
        /// Mirror of UpCommand: it moves the selected connection one place later and reuses
        /// UpCommand.UpdateSortPriorities.
        /// </summary>
        protected class DownCommand : CommandModel
        {
            private readonly OptionsDialogViewModel _viewModel;

            public DownCommand(OptionsDialogViewModel viewModel, string description)
                : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                e.Handled = true;
                e.CanExecute = false;
                SearchProviderConnectionsViewModel myViewModel = _viewModel as SearchProviderConnectionsViewModel;
                if (IsActive && myViewModel != null && (myViewModel.SelectedConnections.Count == 1))
                {
                    // The last index is Count - 1; with three connections, selecting the one at
                    // index 2 disables the command.
                    bool lastConnectionIsSelected = myViewModel.Connections.IndexOf(myViewModel.SelectedConnection) == myViewModel.Connections.Count-1;
                    if (!lastConnectionIsSelected)
                    {
                        e.CanExecute = true;
                    }
                }
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                SearchProviderConnectionsViewModel myViewModel = _viewModel as SearchProviderConnectionsViewModel;
                if (myViewModel != null && myViewModel.SelectedConnection != null)
                {
                    int index = myViewModel.Connections.IndexOf(myViewModel.SelectedConnection);
                    // With [A, B, C] and B selected, index 1 moves to 2, giving [A, C, B] before
                    // priorities are renumbered.
                    myViewModel.Connections.Move(index, index + 1);
                }
                UpCommand.UpdateSortPriorities(myViewModel);
            }
        }

        /// <summary>
        /// Adds a connection through the page's AddNewConnection and is enabled whenever it is
        /// active and the page is not read-only.
        /// </summary>
        protected class NewCommand : CommandModel
        {
            private readonly OptionsDialogViewModel _viewModel;

            public NewCommand(OptionsDialogViewModel viewModel, string description) : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
               ConnectionsPageViewModel myViewModel = _viewModel as ConnectionsPageViewModel;
               if (myViewModel != null)
                {
                    // If the view model is not a ConnectionsPageViewModel, CanExecute is left as
                    // it came in.
                    e.CanExecute = IsActive && !(myViewModel.IsReadOnly);
                }
               e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                ConnectionsPageViewModel myViewModel = _viewModel as ConnectionsPageViewModel;
                if (myViewModel != null)
                {
                    myViewModel.AddNewConnection();
                }
            }
        }

        /// <summary>
        /// Confirms the page. It stores order and enablement and saves valid changes; for invalid
        /// changes it asks whether to go back and fix them, or drop the broken new entries and
        /// close.
        /// </summary>
        protected class OkCommand : CommandModel
        {
            private readonly OptionsDialogViewModel _viewModel;

            public OkCommand(OptionsDialogViewModel viewModel, string description)
                : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                // A null argument is ignored instead of being dereferenced.
                if (e == null)
                    return;

                e.CanExecute = IsActive;
                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                // Order and enablement go to Settings first, whether or not the connection data is
                // dirty or valid.
                PersistOrderAndEnablement(_viewModel);

                // Valid changes are saved here. The next test takes its first branch only when
                // changes are both dirty and invalid; otherwise control reaches the else branch
                // that closes the window.
                if (_viewModel.IsDirty && _viewModel.IsValid)

                    _viewModel.PersistConfiguration();

                if (_viewModel.IsDirty && !_viewModel.IsValid)
                {
                    // ShowWarning returns the text of the chosen button, which is compared with
                    // Cancel. Choosing Cancel keeps the dialog open so the user can correct the
                    // entries.
                    string cancel = _viewModel.ShowWarning(NwbcTextID.SH_INPUT_INVALID_TITLE, _viewModel.Cancel, new string[] { _viewModel.Ok, _viewModel.Cancel });
                    if (cancel.Equals(_viewModel.Cancel))
                    {
                        ConnectionsPageViewModel viewModel = _viewModel as ConnectionsPageViewModel;
                        // Each invalid connection becomes SelectedConnection in turn, and the
                        // previous one is deselected, so the selection ends on the last invalid
                        // connection in list order.
                        foreach (ConnectionEntryView invalidConnection in viewModel.Connections)
                            if (!invalidConnection.IsValid)
                            {
                                if (viewModel.SelectedConnection != null)
                                {
                                    viewModel.SelectedConnection.IsSelected = false;
                                    viewModel.SelectedConnection = null;
                                }
                                viewModel.SelectedConnection = invalidConnection;
                            }
                    }
                    else
                    {
                        ConnectionsPageViewModel viewModel = _viewModel as ConnectionsPageViewModel;
                        // purge all new invalid connections
                        if (viewModel != null)
                        {
                            // Iterates over a copy because DeleteConnection removes entries from
                            // Connections during the loop.
                            List<ConnectionEntryView> invalidConnections = new List<ConnectionEntryView>(viewModel.Connections);
                            foreach (ConnectionEntryView invalidConnection in invalidConnections)
                                if (!invalidConnection.IsValid && !invalidConnection.LandscapeService.IsReadOnly && invalidConnection.IsNew)
                                {
                                    // Only new, writable, invalid connections are dropped. Invalid
                                    // connections that already existed stay in the list, and
                                    // surviving new ones lose their IsNew flag.
                                    viewModel.DeleteConnection(invalidConnection);
                                }
                                else if (invalidConnection.IsNew)
                                {
                                    invalidConnection.IsNew = false;
                                }
                        }
                        // Saving after the purge means PersistConfiguration applies the deletions
                        // that DeleteConnection just queued.
                        _viewModel.PersistConfiguration();
                        // The window is looked up as a visual ancestor of the command source and
                        // is closed only if it is found and still open.
                        CanvasWindow window = UiUtil.VisualAncestor<CanvasWindow>(sender as FrameworkElement);
                        if (window != null && !window.IsClosed)
                        {
                            window.JustClose(true);
                        }
                        return;
                    }
                }
                else
                {
                    // Reached when the page is clean or valid. The window closes with
                    // JustClose(false), unlike the true passed after the purge above.
                    CanvasWindow window = UiUtil.VisualAncestor<CanvasWindow>(sender as FrameworkElement);
                    if (window != null && !window.IsClosed)
                    {
                        window.JustClose(false);
                    }
                }
            }
        }

        /// <summary>
        /// Saves without closing and is enabled only while active and dirty.
        /// </summary>
        protected class ApplyCommand : CommandModel
        {
            private readonly OptionsDialogViewModel _viewModel;

            public ApplyCommand(OptionsDialogViewModel viewModel, string description)
                : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                ConnectionsPageViewModel myViewModel = _viewModel as ConnectionsPageViewModel;

                if (IsActive && myViewModel != null)
                {
                    if (myViewModel.IsDirty)
                    {
                        e.CanExecute = true;
                    }
                    else
                    {
                        e.CanExecute = false;
                    }
                }
                else
                {
                    e.CanExecute = false;
                }

                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                // The warning only informs: order, enablement and configuration are persisted even
                // when the page is invalid, and the invalid entries are highlighted afterwards.
                if (!_viewModel.IsValid)
                {
                    string ok = Translation.Get(NwbcTextID.SH_OK_BUTTON);
                    _viewModel.ShowWarning(NwbcTextID.SH_INPUT_INVALID_TITLE, ok, new string[] { ok });
                }
                PersistOrderAndEnablement(_viewModel);
                _viewModel.PersistConfiguration();
                // Select first invalid
                ConnectionsPageViewModel viewModel = _viewModel as ConnectionsPageViewModel;
                if (viewModel != null)
                {
                    // As in OkCommand, each invalid entry is assigned in turn, so the last invalid
                    // connection in list order ends up selected.
                    foreach (ConnectionEntryView invalidConnection in viewModel.Connections)
                    {
                        if (!invalidConnection.IsValid)
                        {
                            if (viewModel.SelectedConnection != null)
                            {
                                viewModel.SelectedConnection.IsSelected = false;
                                viewModel.SelectedConnection = null;
                            }
                            viewModel.SelectedConnection = invalidConnection;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Discards pending changes and closes the window. OnQueryEnabled does not check IsActive,
        /// so this command stays enabled even while deactivated.
        /// </summary>
        protected class CancelCommand : CommandModel
        {
            private OptionsDialogViewModel _viewModel;

            public CancelCommand(OptionsDialogViewModel viewModel, string description)
                : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                e.CanExecute = true;
                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                if (_viewModel.IsDirty)
                {
                    ConnectionsPageViewModel myViewModel = _viewModel as ConnectionsPageViewModel;

                    if (myViewModel != null)
                    {
                        //Nothing will be persisted therefore the connections to be deleted above  have to remain in connections
                        myViewModel.DeletedConnections.Clear();

                        // discard all new connections
                        List<ConnectionEntryView> newConnections = new List<ConnectionEntryView>(myViewModel.NewConnections);
                        // Each new connection goes through DeleteConnection, which removes it from
                        // the list and unregisters its models. It also queues the connection in
                        // DeletedConnections, so the PersistConfiguration call below deletes its
                        // landscape item by GUID.
                        foreach (ConnectionEntryView newConnection in newConnections)
                        {
                            myViewModel.DeleteConnection(newConnection);
                            myViewModel.NewConnections.Remove(newConnection);
                        }
                        // undo all changes to existing connections
                        List<ConnectionEntryView> connectionViewModels = new List<ConnectionEntryView>(myViewModel.Connections);
                        // Iterates over a copy of Connections and touches only connections that
                        // report IsDirty.
                        foreach (ConnectionEntryView model in connectionViewModels)
                        {
                            if (model.IsDirty)
                            {
                                IList<ConfigurationPropertyDataModel> connectionModels = model.GetMyModels();
                                foreach (ConfigurationPropertyDataModel configModel in connectionModels)
                                {
                                    myViewModel.UnRegisterConfigModel(configModel);
                                }
                            }
                        }
                    }
                }
                // PersistConfiguration runs whether or not anything was dirty. Queued deletions of
                // discarded new entries therefore reach the landscape, and the landscape is saved
                // before the window closes.
                _viewModel.PersistConfiguration();
                CanvasWindow window = UiUtil.VisualAncestor<CanvasWindow>(sender as FrameworkElement);
                if (window != null && !window.IsClosed)
                {
                    window.JustClose(true);
                }
            }
        }

        /// <summary>
        /// The single current connection, set separately from the IsSelected flags that feed
        /// SelectedConnections.
        /// </summary>
        protected ConnectionEntryView _selectedConnection;

        private bool _isReadOnly;

        /// <summary>
        /// Builds a fresh list on each read, so callers can delete from Connections while looping
        /// over the result. An empty list means nothing is selected.
        /// </summary>
        public IList<ConnectionEntryView> SelectedConnections
        {
            get
            {
                return Connections.Where(connectionEntryView => connectionEntryView.IsSelected).ToList();
            }
        }

        /// <summary>
        /// Raises PropertyChanged only when the reference actually changes.
        /// </summary>
        public ConnectionEntryView SelectedConnection
        {
            get { return _selectedConnection; }
            set
            {
                if (value != _selectedConnection)
                {
                    _selectedConnection = value;
                    SendPropertyChanged("SelectedConnection");
                }
            }
        }

        /// <summary>
        /// Raises PropertyChanged only on change. While true, New and Delete stay disabled.
        /// </summary>
        public bool IsReadOnly {
            get { return _isReadOnly; }
            set {
                if (value != _isReadOnly) {
                    _isReadOnly = value;
                    SendPropertyChanged("IsReadOnly");
                }
            }
        }

        /// <summary>
        /// Filled by the subclass's LoadConnections and edited by the commands. Its order is the
        /// order stored as sort priority.
        /// </summary>
        private ObservableCollection<ConnectionEntryView> _connections = new ObservableCollection<ConnectionEntryView>();

        /// <summary>
        /// The connections which will be deleted after "apply" or "ok" was hit.
        /// </summary>
        internal List<ConnectionEntryView> DeletedConnections = new List<ConnectionEntryView>();

        /// <summary>
        /// The connections that have been created by "new".
        /// </summary>
        internal List<ConnectionEntryView> NewConnections = new List<ConnectionEntryView>();

        /// <summary>
        /// Captions are read before LoadConnections runs. Because LoadConnections is virtual, a
        /// subclass override executes before that subclass's own constructor body and must not rely
        /// on fields set there. The commands are created afterwards, and OK, Cancel and Apply use
        /// the base captions.
        /// </summary>
        public ConnectionsPageViewModel()
        {
            NEW = Translation.Get(NwbcTextID.SH_NEW_BUTTON);
            DELETE = Translation.Get(NwbcTextID.SH_DELETE_BUTTON);
            UP = Translation.Get(NwbcTextID.SH_UP_BUTTON);
            DOWN = Translation.Get(NwbcTextID.SH_DOWN_BUTTON);

            LoadConnections();

            _okCommand = new OkCommand(this, Ok);
            _cancelCommand = new CancelCommand(this, Cancel);
            _applyCommand = new ApplyCommand(this, Apply);
            _newCommand = new NewCommand(this, NEW);
            _deleteCommand = new DeleteCommand(this, DELETE);
            _upCommand = new UpCommand(this, UP);
            _downCommand = new DownCommand(this, DOWN);
        }

        /// <summary>
        /// Each command's enablement checks IsActive, except Cancel's, so after deactivation every
        /// command but Cancel shows as disabled.
        /// </summary>
        internal override void ActivateCommands()
        {
            _okCommand.Activate();
            _cancelCommand.Activate();
            _applyCommand.Activate();
            _newCommand.Activate();
            _deleteCommand.Activate();
            _upCommand.Activate();
            _downCommand.Activate();
        }

        internal override void DeactivateCommands()
        {
            _okCommand.Deactivate();
            _cancelCommand.Deactivate();
            _applyCommand.Deactivate();
            _newCommand.Deactivate();
            _deleteCommand.Deactivate();
            _upCommand.Deactivate();
            _downCommand.Deactivate();
        }

        public ObservableCollection<ConnectionEntryView> Connections
        {
            get
            {
                return _connections;
            }
        }

        /// <summary>
        /// Indicates if there have changes been made which have not yet been persisted.
        /// </summary>
        internal override bool IsDirty
        {
            get
            {
                // True when any of the three pending sets is non-empty. For example, one queued
                // deletion with no dirty models already makes the page dirty and enables Apply.
                return _dirtyConfigModels.Count > 0 || DeletedConnections.Count > 0 || NewConnections.Count > 0;
            }
        }

        /// <summary>
        /// Setting a caption always raises PropertyChanged, even if the text is unchanged.
        /// </summary>
        public String New
        {
            get { return NEW; }
            set
            {
                NEW = value;
                SendPropertyChanged("New");
            }
        }

        public String Delete
        {
            get { return DELETE; }
            set
            {
                DELETE = value;
                SendPropertyChanged("Delete");
            }
        }

        public String Up
        {
            get { return UP; }
            set
            {
                UP = value;
                SendPropertyChanged("Up");
            }
        }

        public String Down
        {
            get { return DOWN; }
            set
            {
                DOWN = value;
                SendPropertyChanged("Down");
            }
        }

        /// <summary>
        /// Sub-classes have to implement this method to load connections into the list of connections.
        /// </summary>
        protected virtual void LoadConnections()
        {
        }

        /// <summary>
        /// Sub-classes have to implement this method to add a new connection.
        /// </summary>
        protected virtual void AddNewConnection()
        {
        }

        /// <summary>
        /// Deletes the selected writable connections after the user confirmed it.
        /// </summary>
        protected virtual void DeleteSelectedConnections()
        {
            // An empty selection returns before any prompt is shown.
            if (SelectedConnections.Count == 0)
            {
                return;
            }
            // The prompt returns the chosen button's text, and only the Delete caption goes on to
            // delete.
            string delete = ShowWarning(NwbcTextID.SH_CONFIRM_DELETE_TITLE, DELETE, new string[] { DELETE, Cancel });
            if (delete == DELETE)
            {
                // Read-only connections in the selection are skipped without notice.
                foreach (ConnectionEntryView connectionEntryView in SelectedConnections)
                {
                    if (!connectionEntryView.LandscapeService.IsReadOnly)
                        DeleteConnection(connectionEntryView);
                }
            }
        }

        /// <summary>
        /// Removes the connection from the visible list and unregisters its config models at once.
        /// The landscape entry is deleted only when PersistConfiguration processes
        /// DeletedConnections.
        /// </summary>
        internal void DeleteConnection(ConnectionEntryView connection)
        {
            Connections.Remove(connection);
            IList<ConfigurationPropertyDataModel> connectionModels = connection.GetMyModels();
            foreach (ConfigurationPropertyDataModel configModel in connectionModels)
            {
                UnRegisterConfigModel(configModel);
            }
            DeletedConnections.Add(connection);
        }

        /// <summary>
        /// The default reports the mandatory fields as complete; subclasses can override it.
        /// </summary>
        internal virtual bool CheckMandatoryFields() { return true; }

        /// <summary>
        /// Queued deletions are removed from the landscape by service GUID, then the base persists
        /// property changes, then the landscape is saved and both pending lists are cleared. After
        /// that, only the dirty config models can make IsDirty true.
        /// </summary>
        internal override void PersistConfiguration()
        {
            if (DeletedConnections.Count > 0)
            {
                foreach (ConnectionEntryView connectionView in DeletedConnections)
                {
                    Landscape.Instance.DeleteWorkspaceItemByServiceId(connectionView.LandscapeService.GUID);
                }
            }
            base.PersistConfiguration();
            Landscape.Instance.Save();
            DeletedConnections.Clear();
            NewConnections.Clear();
        }

        /// <summary>
        /// Uses the translated untitled-service text as the base name.
        /// </summary>
        protected static string CreateNewServiceName()
        {
            string bagName = Translation.Get(NwbcTextID.SH_UNTITLED_SERVICE);
            return CreateNewServiceName(bagName);
        }

        /// <summary>
        /// A free base name is returned unchanged. Otherwise " (n)" is appended, starting at 2,
        /// until the name is unused; if "Name" and "Name (2)" exist, the loop tries "Name (2)" and
        /// returns "Name (3)".
        /// </summary>
        protected static string CreateNewServiceName(string bagName)
        {
            if (ServiceExists(bagName))
            {
                int i = 2;
                string rc;
                do
                {
                    rc = bagName + " (" + i++ + ")";
                } while (ServiceExists(rc));
                bagName = rc;
            }
            return bagName;
        }

        /// <summary>
        /// Looks the name up in LandscapeLocal. Any exception counts as "not existing", so a
        /// failing lookup lets the name be used.
        /// </summary>
        internal static bool ServiceExists(string bagName)
        {
            try
            {
                ILandscapeItem result = LandscapeLocal.Instance.GetServiceByName (bagName);
                return result != null;
            }
            catch (Exception)
            {
                return false;
            }
        }

        #region PropertyChanged
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Raises PropertyChanged for the given name only when there are subscribers.
        /// </summary>
        protected void SendPropertyChanged(String propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
        #endregion

        /// <summary>
        /// this method will ensure enablement and order of the connections
        /// is stored in the appropriate settings so that the information is considered on the speedbar
        /// </summary>
        /// <param name="viewModel">The model used to display the connection settings ui</param>
        internal static void PersistOrderAndEnablement(OptionsDialogViewModel viewModel)
        {
            // Without an active primary connection there is no user name to scope the settings, so
            // nothing is stored.
            if (FederatedRuntime.INSTANCE.ActivePrimaryConnection == null) return;

            string user = FederatedRuntime.INSTANCE.ActivePrimaryConnection.Name;

            SearchProviderConnectionsViewModel myViewModel = viewModel as SearchProviderConnectionsViewModel;
            if (myViewModel != null)
            {
                foreach (SearchConnectionView connection in myViewModel.Connections)
                {
                    // The key falls back to the name text when the connection has no landscape
                    // service. For example, name "Web" with GUID "g1" at index 1 stores "1" under
                    // "SP_SortPrio_Web_g1" and its enabled flag under "SP_IsEnabled_Web_g1", both
                    // scoped to the user.
                    string guid = connection.LandscapeService != null ? connection.LandscapeService.GUID : connection.Name.ValueWrapper.Value.ToString();
                    int sortPriority = myViewModel.Connections.IndexOf(connection);
                    Settings.INSTANCE.Store("SP_SortPrio_" + connection.Name.ValueWrapper.Value + "_" + guid, sortPriority.ToString(), user);
                    Settings.INSTANCE.Store("SP_IsEnabled_" + connection.Name.ValueWrapper.Value + "_" + guid, connection.IsEnabled.ValueWrapper.Value.ToString(), user);
                }
                // Settings are persisted once after the loop. The speedbar's search provider UI is
                // then reset so the stored order and enablement take effect there.
                Settings.INSTANCE.Persist();
                SpeedBar.ResetSearchProvidersUi();
            }
        }
    }
}
