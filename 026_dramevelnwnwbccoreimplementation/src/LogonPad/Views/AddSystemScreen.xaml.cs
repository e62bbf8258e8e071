/*
 * Shows a two-step popup wizard for adding a system connection. Step one shows the message-server
 * list of an AddSystemViewModel in _contentView1, with a text filter, column headers that show the
 * sort state, and column widths bound to the view model. Moving forward (the view model's
 * NextAction, a double-click or Space on an item) either runs a SAP GUI logon command at once or
 * shows an HTTP or Fiori connection view model in _contentView2, whose back action returns to step
 * one. Escape, the X button and the view model's close request all lead to closing, and OnClosing
 * saves window settings, column widths and sort criteria and then drops both view models.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media.Effects;

using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.LogonPad.ViewModels;
using System.Windows.Controls;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels;
using dramevel.nw.nwbc.core.implementation.FocusHandling;
using UIHelper = dramevel.nw.nwbc.uiutil.implementation.UiUtil;
using dramevel.nw.nwbc.core.implementation.ui.controls;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util.win32;
using System.Windows.Interop;
using dramevel.nw.nwbc.core.implementation.LogonPad.Models;
using dramevel.nw.nwbc.core.implementation.canvas;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.Views
{
    /// <summary>
    /// Interaction logic for AddSystemScreen.xaml
    /// </summary>
    public partial class AddSystemScreen: PopupBase, INotifyPropertyChanged
    {
        /// <summary>
        /// Step-one view model, created in the constructor and set to null in OnClosing; GoToView2,
        /// OnSortingChanged and TranslateTexts use it without a null check, so they expect the
        /// window to be open.
        /// </summary>
        private AddSystemViewModel _viewModel1 = null;
        /// <summary>
        /// Step-two view model, created on the first GoToView2 for non-GUI connection types and
        /// reused on later visits with only its SystemId updated.
        /// </summary>
        private NwbcConnectionViewModel _viewModel2 = null;

        private WorkspaceNode _conetxtNode = null;
        private SystemselectionScreenViewModel _systemselectionScreenViewModel;

        /// <summary>
        /// Decides what step two does: Netweaver_SapGui skips step two, FIORI gets a
        /// FioriConnectionViewModel, and any other value gets an HttpConnectionViewModel.
        /// </summary>
        private ConnectionType _connectionType;

        /// <summary>
        /// Events
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Raises PropertyChanged for bindings on the window's own properties, such as
        /// TxtWindowClose.
        /// </summary>
        protected void SendPropertyChanged(string propName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propName));
            }
        }

        private string _txtWindowClose;
        private MVVM.ViewModel _currentView;
        private readonly CloseWindowCommandModel _closeCommand;

        internal AddSystemScreen(WorkspaceNode conetxtNode, SystemselectionScreenViewModel sssvm, ConnectionType connectionType)
        {
            InitializeComponent();
            // The connection form of the second step is the settings dialog's, with the wizard's buttons.
            Resources.MergedDictionaries.Add(new SettingsDialog.ViewDataTemplates.SettingsPages());
            // The template is looked up after the merge, so its key can come from the window's own
            // resources or from the settings pages.
            _contentView2.ContentTemplate = (DataTemplate)Resources["AddSystemConnectionForm"];
            this._systemselectionScreenViewModel = sssvm;
            _conetxtNode = conetxtNode;
            _connectionType = connectionType;
            _viewModel1 = new AddSystemViewModel(conetxtNode);

            this._contentView1.Content = _viewModel1;
            // The handlers are attached before ActivateCommands, so commands that fire right away
            // already reach this window.
            _viewModel1.NextAction += OnViewModel1NextAction;
            _viewModel1.SortingChanged += OnSortingChanged;
            _viewModel1.DemandCloseDialog += OnDemandCloseDialog;
            _viewModel1.ActivateCommands();
            CurrentView = _viewModel1;
            CanvasWindow lastUsed = CanvasWindow.LastUsedCanvasWindow;
            // WPF does not allow a window to be its own owner, so Owner is set only when the last
            // used canvas window is another window; CenterOwner below then centres on it.
            if (lastUsed != this)
            {
                Owner = lastUsed;
            }

            // Restores size and position saved under this key; OnClosing stores them again under
            // PersistenceIdentifier.
            RestoreWindowState("AddSystemScreen");
            this.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;

            // Escape is handled like a click on the title bar close button.
            this.KeyDown += (sender, e) => { 
                if (e.Key == Key.Escape)
                {
                    OnCloseClicked(this, null);
                }
            };
            WinCloseClicked += AddSystemScreen_WinCloseClicked;
            // The text is set before the close command is built, because the command takes it as
            // an argument.
            TxtWindowClose = Translation.Get(NwbcTextID.SH_WINDOW_CLOSE);

            // The X button closes the window through its close command, joined as the options dialog joins its own.
            _closeCommand = new CloseWindowCommandModel(this, TxtWindowClose);
            // The command is bound to the window and activated before the X button uses it, and it
            // is deactivated only after the window has closed.
            CreateCommandBinding.SetCommand(this, _closeCommand);
            _closeCommand.Activate();
            _closeButton.Command = _closeCommand.Command;
            Closed += (sender, e) => _closeCommand.Deactivate();
            // Translation.Refilled is a static event, so the handler is removed on Closing;
            // otherwise a closed window would still get refills and call into a step-one view
            // model that OnClosing has already set to null.
            Translation.Refilled += TranslateTexts;
            Closing += (a, b) => { Translation.Refilled -= TranslateTexts; };
        }

        /// <summary>
        /// Closes the window unless it is already closed, and in both cases refreshes the selection
        /// screen so that it selects the active connection.
        /// </summary>
        private void OnDemandCloseDialog(object sender, EventArgs e)
        {
            if (!IsClosed)
            {
                JustClose(true);
            }
            _systemselectionScreenViewModel.RefreshAndSelectActiveConnection();
        }

        private void TranslateTexts()
        {
            using (Footprint foot = new Footprint())
            {
                // The title, the close text and the step-one texts all change WPF-bound state, so
                // they are set through UI.Thread.
                UI.Thread.RunOrBeginRun(new Task((TaskState state, object[] input) =>
                {
                    SetTitle(Translation.Get(NwbcTextID.SH_CONNECTION_SELECTION_DIALOG_TITLE));
                    TxtWindowClose = Translation.Get(NwbcTextID.SH_WINDOW_CLOSE);
                    _viewModel1.TranslateTexts();
                }));
            }
        }

        public String TxtWindowClose
        {
            get {
                return _txtWindowClose;
            }
            set {
                _txtWindowClose = value;
                SendPropertyChanged("TxtWindowClose");
            }
        }

        private void OnViewModel1NextAction(object sender, EventArgs e)
        {
            GoToView2();
        }

        /// <summary>
        /// Plain property without change notification; the constructor sets it to step one.
        /// </summary>
        public MVVM.ViewModel CurrentView
        {
            get { return _currentView; }
            set { _currentView = value; }
        }

        /// <summary>
        /// The order matters: window settings are stored and persisted first, then column widths
        /// and sort criteria are read from step one before it is dropped, the content presenters
        /// are cleared and base closing runs last.
        /// </summary>
        protected override void OnClosing(CancelEventArgs e)
        {
            if (null != PersistenceIdentifier)
            {
                App.SETTINGS.StoreWindowSettings(this, PersistenceIdentifier);
                App.SETTINGS.Persist();
            }

            if (_viewModel1 != null)
            {
                _viewModel1.DeactivateCommands();
                _viewModel1.PersistColumnWidths();
                _viewModel1.PersistSortCriteria();
                _viewModel1.NextAction -= OnViewModel1NextAction;
                _viewModel1 = null;
                _contentView1.Content = null;
            }
            if (_viewModel2 != null)
            {
                _viewModel2.DeactivateCommands();
                _viewModel2 = null;
                _contentView2.Content = null;
            }

            base.OnClosing(e);
        }

        /// <summary>
        /// Runs step two's cancel command only when CurrentView is step two, then closes the window
        /// if it is not already closed.
        /// </summary>
        private void AddSystemScreen_WinCloseClicked(object sender, EventArgs e)
        {
            if (_viewModel2 != null && CurrentView == _viewModel2)
            {
                _viewModel2.CancelCommandModel.ExecuteWithoutUiElement(sender);
            }

            if (!IsClosed)
                JustClose(true);
        }

        /// <summary>
        /// If this window for the container is hosting a web container, then the web browser instance should be returned here.
        /// </summary>
        public override ICanvasContainer CanvasContainer
        {
            // This popup hosts no canvas container, so there is none to return.
            get { return null; }
        }

        override internal System.Windows.Controls.Grid _documentRoot
        {
            get
            {
                return this.DocumentRoot;
            }
        }

        /// <summary>
        /// Returns the grid where the browser control is parented.
        /// </summary>
        override public Grid CanvasGrid
        {
            get
            {
                return this._canvas;
            }
        }

        /// <summary>
        /// This method is called to set the title of the dialog.
        /// </summary>
        public override void SetTitle(string title)
        {
            // A null title becomes empty and is trimmed, then set on both the custom title label
            // and Window.Title; for example "  Add System " becomes "Add System".
            using (Footprint foot = new Footprint(null, "title=", title))
            {
                if (title == null)
                    title = ""; //$NON-NLS-1$
                title = title.Trim();
                this._title.Content = title;

                this.Title = title;
            }
        }

        /// <summary>
        /// When not maximized, the window shape is the union of a rounded rectangle over the whole
        /// window and a plain rectangle starting offsetTop pixels down. The plain part covers the
        /// bottom corners, so only the top corners stay rounded. For example, with a width of 400,
        /// a height of 300 and 5 device pixels of offset, the rectangle spans 5..300 and squares
        /// the lower corners. Maximized windows use the base shape.
        /// </summary>
        override internal void SetWindowRegions(HwndSource hwndSource, Int32 width, Int32 height, Boolean maximized)
        {
            Int32 radiusCorner = UIHelper.ToDevicePixels(2);
            Int32 radiusRect = UIHelper.ToDevicePixels(2);
            Int32 offsetTop = UIHelper.ToDevicePixels(5);
            using (Footprint foot = new Footprint())
            {
                if (maximized)
                {
                    base.SetWindowRegions(hwndSource, width, height, maximized);
                    return;
                }

                IntPtr roundedRgn = Native.CreateRoundedRectangleRegion(0, 0, width, height, radiusCorner, radiusCorner);
                IntPtr rgn = Native.CreateRectangleRegion(0, offsetTop, width, height);

                Native.CombineRegion(roundedRgn, rgn, roundedRgn, Native.RGN.RGN_OR);
                // Only roundedRgn is handed to the window, so the temporary rectangle is deleted
                // after it has been merged in.
                Native.DeleteObject(rgn);

                Native.SetWindowRegion(hwndSource.Handle, roundedRgn, 1);
            }
        }

        override protected void ClearButtons()
        {
            //Nothing to do
        }

        override protected void AddButton(Button button)
        {
            // Currently nothing to do
        }

        private void _layoutRoot_OnLoaded(Object sender, RoutedEventArgs e)
        {
        }

        #region ListView

        /// <summary>
        /// Items of type CustomMessgeServer always pass the filter, so they stay listed whatever is
        /// typed. Other records pass when the filter is empty, or else when
        /// MessageServerRecord.Contains accepts the text.
        /// </summary>
        private Boolean Filter(object item)
        {
            // CR 1974964  Allow empty text field to work 
            MessageServerRecord record = item as MessageServerRecord;
            if (item is CustomMessgeServer)
            {
                return true;
            }

            return String.IsNullOrEmpty(_filter) || record.Contains(_filter);
        }

        private String _filter;
        private ListView _lb;

        /// <summary>
        /// Refreshes the default view that ConnectionList_OnLoaded gave the Filter predicate. If
        /// the text is exactly 3 characters long, or the filtered list holds 2 items, it looks for
        /// a non-custom record whose name matches the text ignoring case; typing "abc" selects a
        /// record named "ABC", and with no match it selects index 1. Any other text selects index 0
        /// right away.
        /// </summary>
        private void _tbFilter_TextChanged(Object sender, TextChangedEventArgs e)
        {
            _filter = (sender as TextBox).Text;
            if (null != _lb)
            {
                ICollectionView view = CollectionViewSource.GetDefaultView(_lb.ItemsSource);
                view.Refresh();
                MessageServerRecord itemToSelect = null;
                if (_filter.Length == 3 || _lb.Items.Count == 2)
                {

                    foreach (Object o in _lb.Items)
                    {
                        MessageServerRecord test = o as MessageServerRecord;
                        if (null == test) continue;
                        if (test is CustomMessgeServer) continue;
                        if (test.Name.ToLower().Equals(_filter.ToLower()))
                        {
                            itemToSelect = test;
                            break;
                        }
                    }
                    // The selection and scrolling happen 20 ms later through UI.Thread, not during
                    // the refresh itself.
                    UI.Thread.BeginRun(new Task((TaskState a, object[] b) => {
                        if (itemToSelect == null)
                        {
                            ContentPresenter item = _lb.ItemContainerGenerator.ContainerFromIndex(1) as ContentPresenter;
                            _lb.SelectedIndex = 1;
                        }
                        else
                        {
                            _lb.SelectedItem = itemToSelect;
                        }
                        _lb.ScrollIntoView(_lb.SelectedItem);
                    }), 20, "Delay set Focus on selected Item");
                }
                else
                {
                    _lb.SelectedIndex = 0;
                }
            }
        }

        /// <summary>
        /// Keeps the list for the filter and header handlers, then selects the first entry. It
        /// binds the widths of the first two grid columns two-way to Column0Width and Column1Width
        /// of step one, so dragging a column updates the view model, which saves the widths when
        /// the window closes. The GridView must have at least two columns.
        /// </summary>
        private void ConnectionList_OnLoaded(Object sender, RoutedEventArgs e)
        {
            ListView lb = (ListView)sender;
            _lb = lb;
            SelectConnectionRecord(_lb);

            ListView md = (sender as ListView);
            GridView gv = (md.View as GridView);
            GridViewColumn c0 = gv.Columns[0];
            GridViewColumn c1 = gv.Columns[1];


            Binding bc0 = new Binding("Column0Width");
            bc0.Mode = BindingMode.TwoWay;
            bc0.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
            bc0.Source = this._viewModel1;
            BindingOperations.SetBinding(c0, GridViewColumn.WidthProperty, bc0);

            Binding bc1 = new Binding("Column1Width");
            bc1.Mode = BindingMode.TwoWay;
            bc1.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
            bc1.Source = this._viewModel1;
            BindingOperations.SetBinding(c1, GridViewColumn.WidthProperty, bc1);

            ICollectionView view = CollectionViewSource.GetDefaultView(md.ItemsSource);

            // Installs the predicate on the same default view that _tbFilter_TextChanged
            // refreshes.
            view.Filter = Filter;
            if (_lb != null)
            {
                // Only non-null selections are recorded, so a selection cleared by filtering does
                // not overwrite _lastSelectedItem.
                _lb.SelectionChanged += (a, b) => {
                    if (_lb.SelectedItem != null)
                    {
                        _lastSelectedItem = _lb.SelectedItem;
                    }
                };
            }
        }
        /// <summary>
        /// Selects index 0 at once. After 20 ms it moves keyboard focus to the first item
        /// container, if one has been generated by then, and scrolls the selection into view.
        /// </summary>
        private void SelectConnectionRecord(ListView lb) {
            lb.SelectedIndex = 0;
            UI.Thread.BeginRun(new Task((TaskState a, object[] b) =>
            {
                FrameworkElement item = lb.ItemContainerGenerator.ContainerFromIndex(0) as FrameworkElement;
                if (null != item)
                {
                    NWBCFocusManager.KeyboardFocus(item);
                }
                lb.ScrollIntoView(lb.SelectedItem);

                            }), 20, "Delay set Focus on selected Item");
        }
        #endregion

        #region CR 2008433  Persist ConnectionSelection column widths and active sort attributes
        private GridViewColumnHeader _lastHeaderClicked = null;
        /// <summary>
        /// Sort state last shown on the headers: direction, header and field name.
        /// </summary>
        private ListSortDirection _lastDirection;
        List<GridViewColumnHeader> _columnHeaders = new List<GridViewColumnHeader>();        

        private String _lastSortedBy = "Name";

        /// <summary>
        /// Reads SortedBy and SortDirection from step one and looks for the header whose
        /// CommandParameter string equals that field. It sets that header's arrow, clears the arrow
        /// of a different header marked before, and remembers the new one. Every header's
        /// CommandParameter must be a string, or the cast fails.
        /// </summary>
        private void OnSortingChanged(Object sender, EventArgs e)
        {
            AddSystemViewModel vm = _viewModel1;
            String sortColumnField = vm.SortedBy;
            ListSortDirection direction = vm.SortDirection;
            foreach (GridViewColumnHeader gvch in _columnHeaders)
            {
                if (((String)gvch.CommandParameter).Equals(sortColumnField))
                {
                    if (direction == ListSortDirection.Ascending)
                    {
                        gvch.SetColumSortDirection(SortDirection.Ascending);
                    }
                    else
                    {
                        gvch.SetColumSortDirection(SortDirection.Descending);
                    }
                    if (null != _lastHeaderClicked && _lastHeaderClicked != gvch)
                        _lastHeaderClicked.SetColumSortDirection(SortDirection.Unsorted);

                    _lastDirection = direction;
                    _lastHeaderClicked = gvch;
                    _lastSortedBy = sortColumnField;
                }
            }
        }

        /// <summary>
        ///     Occurs on loading of each of the gridview column headers.
        ///     Once all headers are known, the column header sort state is displayed.
        /// </summary>
        private void GridViewColumnHeader_OnLoaded(Object sender, RoutedEventArgs e)
        {
            // The Contains check counts each header only once if Loaded fires again.
            if (!_columnHeaders.Contains(sender as GridViewColumnHeader))
            {
                _columnHeaders.Add(sender as GridViewColumnHeader);
            }
            // Reads the column count through _lb, which ConnectionList_OnLoaded sets, so the list
            // must have loaded before its headers.
            GridView gv = (_lb.View as GridView);
            // With two columns, the initial sort arrow is drawn once the second distinct header
            // has loaded.
            if (_columnHeaders.Count == gv.Columns.Count)
            {
                OnSortingChanged(null, null);
            }
        }
        #endregion

        /// <summary>
        /// Most recent non-null selection of the connection list.
        /// </summary>
        private object _lastSelectedItem = null;

        private void OnLvPreviewGotKeyboardFocus(Object sender, KeyboardFocusChangedEventArgs e)
        {
            
        }

        #region HTTP connection

        void ListViewItem_KeyDown(object sender, KeyEventArgs e)
        {
            // Space moves to step two for the view model's SelectedMessageServer, not for the item
            // that received the key.
            if (e.Key == Key.Space)
            {
                var item = sender as ListViewItem;
                GoToView2();
            }
        }

        void ListViewItem_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            GoToView2();
        }               

        private void GoToView2()
        {
            // A GUI connection is made in the GUI's own entry dialog for the chosen message server.
            if (_connectionType == ConnectionType.Netweaver_SapGui)
            {
                _viewModel1.SelectedMessageServer.NewSapLogonConnectionCommand.ExecuteWithoutUiElement(this);
                return;
            }

            // Step one is hidden, not removed, so the back action can show it again with its
            // filter and selection unchanged.
            _contentView1.Visibility = Visibility.Hidden;

            // Step two is built once; its type depends on _connectionType, which is fixed at
            // construction, so reusing it later stays consistent.
            if (_viewModel2 == null)
            {
                if (_connectionType == ConnectionType.FIORI)
                {
                    _viewModel2 = new FioriConnectionViewModel(_conetxtNode, null, null, this._systemselectionScreenViewModel)
                    {
                        SystemId = _viewModel1.SelectedMessageServer.Name
                    };
                }
                else
                {
                    _viewModel2 = new HttpConnectionViewModel(_conetxtNode, null, null, this._systemselectionScreenViewModel)
                    {
                        SystemId = _viewModel1.SelectedMessageServer.Name
                    };
                }
                
                // Commands are activated and the back handler is attached once, when the view
                // model is created, so later visits do not add duplicate handlers.
                _viewModel2.ActivateCommands();
                this._contentView2.Content = _viewModel2;
                _viewModel2.BackAction += _OnViewModel2BackAction;
            }
            else
            {
                // On later visits only SystemId changes; a null name becomes an empty string, and
                // values already entered in step two are kept.
                _viewModel2.SystemId = _viewModel1.SelectedMessageServer.Name ?? "";
            }

            this._contentView2.Visibility = Visibility.Visible;
            // After 100 ms, command states are requeried so the buttons of the now visible step
            // two update their enabled state.
            UI.Thread.BeginRun(new Task((TaskState a, object[] b) =>
            {
                CommandManager.InvalidateRequerySuggested();
            }), 100, "Delay Set Focus");
        }

        /// <summary>
        /// Going back only swaps visibility; _viewModel2 stays alive, so moving forward again
        /// reuses it.
        /// </summary>
        private void _OnViewModel2BackAction(Object sender, EventArgs e)
        {
            _contentView1.Visibility = Visibility.Visible;
            _contentView2.Visibility = Visibility.Hidden;
        }
        #endregion
    }
}
