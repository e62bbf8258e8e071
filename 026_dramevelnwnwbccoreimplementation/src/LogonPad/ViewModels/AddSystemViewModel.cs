/*
 * Lists the message servers of the global landscape and lets the user start a new connection entry
 * from one of them. The constructor restores the stored sort criteria before it builds the record
 * list, so the first comparer on the ListCollectionView already uses them. It then restores the
 * column widths, creates the five command models and registers with SapGuiController as a
 * listener. The list starts with a CustomMessgeServer entry, followed by one record per landscape
 * message server. Sort column, sort direction and column widths are stored under the
 * "AddSystemDialog" settings section. The Next command raises NextAction, and an Ok result from
 * the connection UI saves the landscape and raises DemandCloseDialog.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;

using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.core.implementation.LogonPad.Models;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.uiutil.implementation;

using dramevel.nw.nwbc.core.implementation.sapgui;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.config;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.ViewModels
{
    /// <summary>
    /// Implements ISapGuiUiListener only to react to the connection-created callback; the modified
    /// and shortcut callbacks are empty.
    /// </summary>
    internal class AddSystemViewModel : ViewModel, ISapGuiUiListener
    {
        /// <summary>
        /// Backing fields for the captions. The constructor sets them directly; later changes go
        /// through the matching properties, most of which raise PropertyChanged.
        /// </summary>
        private string FILTER;
        private string DESCRIPTION;
        private string SID;
        private string SYSTEMLISTCAPTION;
        private string CANCEL;
        private string NEXT;
        private string BACK;
        private string FINISH;
        private string SELECTSYSTEM;
        /// <summary>
        /// Holds the custom entry plus one record per message server. _recordsView wraps this
        /// collection, so clearing it empties the list that is shown.
        /// </summary>
        private readonly ObservableCollection<MessageServerRecord> _records;
        /// <summary>
        /// Built-in widths, kept unless RestoreColumnWidths finds a nonzero stored value.
        /// </summary>
        private double _column0Width = 70;
        private double _column1Width = 100;

        /// <summary>
        /// Created in LoadConnections; SortView replaces its CustomSort on every re-sort.
        /// </summary>
        private ListCollectionView _recordsView;
        private FinishCommandModel _finishCommand;
        private CancelCommandModel _cancelCommand;
        private BackCommandModel _backCommand;
        private NextCommandModel _nextCommand;
        private SortViewCommandModel _sortViewCommand;
        private MessageServerRecord _selectedMessageServer;
        /// <summary>
        /// Node whose GUID becomes the target of a new connection entry; when it is null,
        /// CreateNewSapLogonConnection does nothing.
        /// </summary>
        private dramevel.nw.nwbc.config.ServiceLandscape.WorkspaceNode _contextNode;
        /// <summary>
        /// Read by MessageSeverComparer: "Name" sorts by name, and any other value sorts by
        /// description.
        /// </summary>
        private string _sortedBy;
        private ListSortDirection _sortDirection;

        public AddSystemViewModel(WorkspaceNode contextNode)
        {
            _contextNode = contextNode;
            _records = new ObservableCollection<MessageServerRecord>();
            // Must run before LoadConnections, which builds the comparer from SortedBy and
            // SortDirection; in the other order the first sort would not use the stored criteria.
            RestoreStoreCriteria();
            LoadConnections();

            // The fields are set directly because nothing is bound yet; TranslateTexts later
            // assigns the same texts through the properties.
            FILTER = Translation.Get(NwbcTextID.SH_FILTER_BUTTON);
            DESCRIPTION = Translation.Get(NwbcTextID.SH_CONNECTION_SELECTION_DIALOG_DESCRIPTION);
            // The SID caption is a fixed literal and is not looked up in the translations.
            SID = "SID";
            CANCEL = Translation.Get(NwbcTextID.SH_CANCEL_BUTTON);
            NEXT = Translation.Get(NwbcTextID.SH_NEXT_BUTTON);
            BACK = Translation.Get(NwbcTextID.SH_BACK_BUTTON);
            FINISH = Translation.Get(NwbcTextID.SH_FINISH_BUTTON);
            SELECTSYSTEM = Translation.Get(NwbcTextID.SH_SELECT_ONE_SYSTEM);
            SystemListCaption = Translation.Get(NwbcTextID.SH_SYSTEMLIST_CAPTION);
            // Only touches the width fields, so no width change notification is raised during
            // construction.
            RestoreColumnWidths();
            _finishCommand =
                    new FinishCommandModel(this, FINISH);
            _cancelCommand =
                    new CancelCommandModel(this, CANCEL);
            _backCommand =
                new BackCommandModel(this, BACK);
            _nextCommand =
                new NextCommandModel(this, NEXT);
            _sortViewCommand =
                new SortViewCommandModel(this, "Sort");

            // OnConnectionEntryCreated unregisters this listener, and CreateNewSapLogonConnection
            // registers it again before each request.
            SapGuiController.INSTANCE.RegisterUiListener(this);

        }

        /// <summary>
        /// Re-reads each caption from Translation and assigns it through its property, so bound
        /// controls that listen for PropertyChanged show the current texts.
        /// </summary>
        public void TranslateTexts()
        {
            Filter = Translation.Get(NwbcTextID.SH_FILTER_BUTTON);
            Description = Translation.Get(NwbcTextID.SH_CONNECTION_SELECTION_DIALOG_DESCRIPTION);
            SystemListCaption = Translation.Get(NwbcTextID.SH_SYSTEMLIST_CAPTION);
            Sid = "SID";
            Cancel = Translation.Get(NwbcTextID.SH_CANCEL_BUTTON);
            Next = Translation.Get(NwbcTextID.SH_NEXT_BUTTON);
            Back = Translation.Get(NwbcTextID.SH_BACK_BUTTON);
            Finish = Translation.Get(NwbcTextID.SH_FINISH_BUTTON);
            Selectsystem = Translation.Get(NwbcTextID.SH_SELECT_ONE_SYSTEM);
        }

        /// <summary>
        /// Unlike the width properties, this setter raises PropertyChanged even when the value is
        /// unchanged.
        /// </summary>
        public string SystemListCaption
        {
            get
            {
                return SYSTEMLISTCAPTION;
            }
            set
            {
                SYSTEMLISTCAPTION = value;
                this.SendPropertyChanged("SystemListCaption");
            }
        }

        /// <summary>
        /// Raises PropertyChanged only when the width really changes. It does not store the width;
        /// PersistColumnWidths does that.
        /// </summary>
        public double Column0Width
        {
            get
            {
                return _column0Width;
            }
            set
            {
                if (this._column0Width != value)
                {
                    this._column0Width = value;
                    this.SendPropertyChanged("Column0Width");
                }
            }
        }

        public double Column1Width
        {
            get
            {
                return _column1Width;
            }
            set
            {
                if (this._column1Width != value)
                {
                    this._column1Width = value;
                    this.SendPropertyChanged("Column1Width");
                }
            }
        }

        /// <summary>
        /// Writes the width as text under the "AddSystemDialog" section and persists at once, so
        /// each call writes the settings out.
        /// </summary>
        private static void PersistColumnWidth(string p, double value)
        {
            App.SETTINGS.Store(p, value.ToString(), "AddSystemDialog");
            App.SETTINGS.Persist();
        }

        /// <summary>
        /// Writes both current widths under the keys that RestoreColumnWidths reads back.
        /// </summary>
        internal void PersistColumnWidths()
        {
            PersistColumnWidth("Column0Width", _column0Width);
            PersistColumnWidth("Column1Width", _column1Width);
        }

        /// <summary>
        /// Raised by GoToNextView with null event args; subscribers decide what the next view is.
        /// </summary>
        internal event EventHandler NextAction;

        /// <summary>
        /// Raised only from OnConnectionEntryCreated, after an Ok result.
        /// </summary>
        internal event EventHandler DemandCloseDialog;

        /// <summary>
        /// Raised by SortView once the view has been re-sorted.
        /// </summary>
        internal event EventHandler SortingChanged;

        internal void GoToNextView()
        {
            if (NextAction != null)
            {
                NextAction(this, null);
            }
        }

        private void RestoreColumnWidths()
        {
            string storeValue = App.SETTINGS.Fetch("Column0Width", "0", "AddSystemDialog");
            if (storeValue != string.Empty)
            {
                double width = Convert.ToDouble(storeValue);
                if (width != 0)
                {
                    _column0Width = width;
                }
            }

            storeValue = App.SETTINGS.Fetch("Column1Width", "0", "AddSystemDialog");
            if (storeValue != string.Empty)
            {
                double width = Convert.ToDouble(storeValue);
                if (width != 0)
                {
                    _column1Width = width;
                }
            }
        }

        /// <summary>
        /// Builds a new comparer from the current SortedBy and SortDirection, because
        /// MessageSeverComparer copies both values when it is constructed. Refresh then reorders
        /// the view before SortingChanged fires.
        /// </summary>
        internal void SortView()
        {
            this._recordsView.CustomSort = new MessageSeverComparer(SortedBy, SortDirection);
            this._recordsView.Refresh();
            if (this.SortingChanged != null)
            {
                SortingChanged(this, new EventArgs());
            }
        }

        /// <summary>
        /// Adds the custom entry first, then one record per landscape message server, activating
        /// each record's commands. The view is created only after the collection is filled, and it
        /// gets the restored sort.
        /// </summary>
        private void LoadConnections()
        {
            // Its type alone marks the custom entry, and MessageSeverComparer keeps it at the top
            // in either direction.
            CustomMessgeServer customEntry = new CustomMessgeServer(this);
            customEntry.Description = Translation.Get(NwbcTextID.SH_ADD_CUSTOM_SYSTEM);
            customEntry.ActivateCommands();
            _records.Add(customEntry);

            foreach (MessageServer ls in LandscapeGlobal.Instance.MessageServers)
            {
                MessageServerRecord rec = new MessageServerRecord(ls, this);
                rec.ActivateCommands();
                _records.Add(rec);
            }
            _recordsView = new ListCollectionView(_records);
            _recordsView.CustomSort = new MessageSeverComparer(SortedBy, SortDirection);
        }

        /// <summary>
        /// PropertyChanged fires only when a different record is set.
        /// </summary>
        public MessageServerRecord SelectedMessageServer
        {
            get
            {
                return _selectedMessageServer;
            }
            set
            {
                if (value != _selectedMessageServer)
                {
                    _selectedMessageServer = value;
                    SendPropertyChanged("SelectedMessageServer");
                }
            }
        }

        public ListCollectionView MessageServersView
        {
            get
            {
                return _recordsView;
            }
        }

        /// <summary>
        /// Deactivates the five commands and each record's commands, then empties _records. Only
        /// the constructor fills the list, so calling ActivateCommands afterwards restores the five
        /// commands but no rows and no record commands.
        /// </summary>
        internal override void DeactivateCommands()
        {
            _finishCommand.Deactivate();
            _nextCommand.Deactivate();
            _cancelCommand.Deactivate();
            _backCommand.Deactivate();
            _sortViewCommand.Deactivate();
            foreach (MessageServerRecord rec in _records)
            {
                rec.DeactivateCommands();
            }
            _records.Clear();
        }

        /// <summary>
        /// Activates only the view-level commands; each record's commands are activated in
        /// LoadConnections.
        /// </summary>
        internal override void ActivateCommands()
        {
            _finishCommand.Activate();
            _nextCommand.Activate();
            _cancelCommand.Activate();
            _backCommand.Activate();
            _sortViewCommand.Activate();
        }

        public CommandModel FinishCommand
        {
            get
            {
                return _finishCommand;
            }
        }

        public CommandModel NextCommand
        {
            get
            {
                return _nextCommand;
            }
        }

        public CommandModel BackCommand
        {
            get
            {
                return _backCommand;
            }
        }

        public CommandModel CancelCommand
        {
            get
            {
                return _cancelCommand;
            }
        }

        public CommandModel SortViewCommand
        {
            get
            {
                return _sortViewCommand;
            }
        }

        /// <summary>
        /// Setting SortedBy or SortDirection only raises PropertyChanged; the view is re-sorted
        /// only when SortView runs.
        /// </summary>
        public string SortedBy
        {
            get
            {
                return _sortedBy;
            }
            set
            {
                if (_sortedBy != value)
                {
                    _sortedBy = value;
                    SendPropertyChanged("SortedBy");
                }
            }
        }

        public ListSortDirection SortDirection
        {
            get
            {
                return _sortDirection;
            }
            set
            {
                if (_sortDirection != value)
                {
                    _sortDirection = value;
                    SendPropertyChanged("SortDirection");
                }
            }
        }

        public string Filter
        {
            get
            {
                return FILTER;
            }
            set
            {
                FILTER = value;
                SendPropertyChanged("Filter");
            }
        }

        public string Description
        {
            get
            {
                return DESCRIPTION;
            }
            set
            {
                DESCRIPTION = value;
                SendPropertyChanged("Description");
            }
        }

        public string Sid
        {
            get
            {
                return SID;
            }
            set
            {
                SID = value;
                SendPropertyChanged("Sid");
            }
        }

        public string Cancel
        {
            get
            {
                return CANCEL;
            }
            set
            {
                CANCEL = value;
                SendPropertyChanged("Cancel");
            }
        }

        public string Next
        {
            get
            {
                return NEXT;
            }
            set
            {
                NEXT = value;
                SendPropertyChanged("Next");
            }
        }

        public string Back
        {
            get
            {
                return BACK;
            }
            set
            {
                BACK = value;
                SendPropertyChanged("Back");
            }
        }

        public string Finish
        {
            get
            {
                return FINISH;
            }
            set
            {
                FINISH = value;
                SendPropertyChanged("Finish");
            }
        }

        public string Selectsystem
        {
            get
            {
                return SELECTSYSTEM;
            }
            set
            {
                SELECTSYSTEM = value;
            }
        }

        /// <summary>
        /// Stores the direction by its enum name so that RestoreStoreCriteria can parse it back
        /// with FetchEnum.
        /// </summary>
        internal void PersistSortCriteria()
        {
            App.SETTINGS.Store("SortedBy", SortedBy, "AddSystemDialog");
            App.SETTINGS.Store("SortDirection", SortDirection.ToString(), "AddSystemDialog");
            App.SETTINGS.Persist();
        }

        /// <summary>
        /// Falls back to sorting by "Name" in ascending order when nothing is stored. The fields
        /// are set directly, so no PropertyChanged is raised.
        /// </summary>
        internal void RestoreStoreCriteria()
        {
            _sortedBy = App.SETTINGS.Fetch("SortedBy", "Name", "AddSystemDialog");
            _sortDirection = App.SETTINGS.FetchEnum<ListSortDirection>("SortDirection", ListSortDirection.Ascending, "AddSystemDialog");
        }

        /// <summary>
        /// Asks SapGuiController to open its connection-entry UI for the context node's GUID, owned
        /// by the active CanvasWindow's handle and prefilled with the record's name, host, port and
        /// router id. The result comes back through OnConnectionEntryCreated.
        /// </summary>
        internal void CreateNewSapLogonConnection(MessageServerRecord msgServer)
        {
            if (_contextNode != null)
            {
                SapGuiController.INSTANCE.RegisterUiListener(this);
                SapGuiController.CreateConnectionEntry(CanvasWindow.ActiveWindow.HWND, _contextNode.GUID, CoreUiUtil.CurrentLanguage, true, false, msgServer.Name, msgServer.Host, msgServer.Port, msgServer.Routerid);
            }
        }

        #region ISapGuiUiListener members
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Only Ok saves the landscape (the controller has already taken the service into the
        /// folder the GUI listed it in) and asks the dialog to close. The listener is unregistered
        /// on every result, including cancel.
        /// </summary>
        public void OnConnectionEntryCreated(GuiDialogResult dialogResult, bool landscapeModified, LandscapeServiceSapGui service)
        {
            if (dialogResult == GuiDialogResult.Ok)
            {
                Landscape.Instance.Save();
                if (DemandCloseDialog != null)
                {
                    DemandCloseDialog(this, new EventArgs());
                }
            }
            SapGuiController.INSTANCE.UnregisterUiListener();
        }

        /// <summary>
        /// The remaining listener callbacks have no effect in this view model.
        /// </summary>
        public void OnConnectionEntryModified(GuiDialogResult dialogResult, bool landscapeModified, string uuid, LandscapeServiceSapGui service)
        {
        }

        public void OnShortcutEntryCreated(GuiDialogResult dialogResult, bool landscapeModified, LandscapeServiceShortcut service)
        {
        }

        public void OnShortcutEntryModified(GuiDialogResult dialogResult, bool landscapeModified, string uuid, LandscapeServiceShortcut service)
        {
        }
        #endregion ISapGuiUiListener members

        /// <summary>
        /// Orders the rows of the list. A CustomMessgeServer sorts before y when it is x and after
        /// x when it is y, so the custom entry stays first in both directions. Otherwise, "Name"
        /// compares names and any other criterion compares descriptions, with the operands swapped
        /// for Descending.
        /// </summary>
        private class MessageSeverComparer : IComparer
        {
            private ListSortDirection _direction;
            string sortBy = "Name";
            public MessageSeverComparer(string p, ListSortDirection direction)
            {
                sortBy = p;
                this._direction = direction;
            }

            public int Compare(object x, object y)
            {
                MessageServerRecord a = x as MessageServerRecord;
                MessageServerRecord b = y as MessageServerRecord;

                if (x is CustomMessgeServer)
                {
                    return -1;
                }
                else
                {
                    if (y is CustomMessgeServer)
                    {
                        return +1;
                    }
                }

                // Example: comparing names "B01" and "A01" in Ascending gives a positive result,
                // so A01 comes first; in Descending the swapped call puts B01 first.
                if (_direction == ListSortDirection.Ascending)
                {
                    if (sortBy.Equals("Name"))
                    {
                        // The non-short-circuit | evaluates both null checks, and a null on either
                        // side returns 0, so the pair counts as equal.
                        if (b.Name == null | a.Name == null)
                        {
                            return 0;
                        }
                        return a.Name.CompareTo(b.Name);
                    }
                    else
                    {
                        if (b.Description == null | a.Description == null)
                        {
                            return 0;
                        }
                        return a.Description.CompareTo(b.Description);
                    }
                }
                else
                {
                    if (sortBy.Equals("Name"))
                    {
                        if (a.Name == null | b.Name == null)
                        {
                            return 0;
                        }
                        return b.Name.CompareTo(a.Name);
                    }
                    else
                    {
                        if (a.Description == null | b.Description == null)
                        {
                            return 0;
                        }
                        return b.Description.CompareTo(a.Description);
                    }
                }
            }
        }
        /// <summary>
        /// Always reports itself disabled.
        /// </summary>
        private class FinishCommandModel : ViewCommandModel
        {
            public FinishCommandModel(AddSystemViewModel addSystemViewModel, string description)
                : base(addSystemViewModel, description)
            {
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                throw new NotImplementedException();
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                e.CanExecute = false;
                e.Handled = true;
            }
        }

        /// <summary>
        /// Always enabled. It closes the CanvasWindow that contains the element raising the
        /// command, unless that window is already closed.
        /// </summary>
        private class CancelCommandModel : ViewCommandModel
        {
            public CancelCommandModel(AddSystemViewModel addSystemViewModel, string description)
                : base(addSystemViewModel, description)
            {
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                e.CanExecute = true;
                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                CanvasWindow win = UiUtil.VisualAncestor<CanvasWindow>(sender as FrameworkElement);
                if (win != null && !win.IsClosed)
                {
                    win.JustClose(true);
                }
            }
        }

        /// <summary>
        /// Always reports itself disabled.
        /// </summary>
        private class BackCommandModel : ViewCommandModel
        {
            public BackCommandModel(AddSystemViewModel addSystemViewModel, string description)
                : base(addSystemViewModel, description)
            {
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                throw new NotImplementedException();
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                e.CanExecute = false;
                e.Handled = true;
            }
        }

        /// <summary>
        /// Enabled only when the parameter is a list holding exactly one MessageServerRecord and
        /// the command is active. For example, two selected rows or an empty selection leave it
        /// disabled.
        /// </summary>
        private class NextCommandModel : ViewCommandModel
        {
            public NextCommandModel(AddSystemViewModel addSystemViewModel, string description)
                : base(addSystemViewModel, description)
            {
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                IList selectedItems = e.Parameter as IList;
                e.CanExecute = false;
                if (selectedItems != null)
                {
                    if (selectedItems.Count == 1)
                    {
                        MessageServerRecord msgServer = selectedItems[0] as MessageServerRecord;
                        if (msgServer != null && IsActive)
                        {
                            e.CanExecute = true;
                        }
                    }
                }
                e.Handled = true;
            }

            /// <summary>
            /// Only raises NextAction through GoToNextView; it does not read the selection itself.
            /// </summary>
            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                if (_viewModel is AddSystemViewModel)
                {
                    ((AddSystemViewModel)_viewModel).GoToNextView();
                }
            }
        }

        /// <summary>
        /// Enabled whenever the command is active. Otherwise CanExecute keeps its incoming value,
        /// but the event is still marked handled.
        /// </summary>
        private class SortViewCommandModel : ViewCommandModel
        {
            public SortViewCommandModel(AddSystemViewModel addSystemViewModel, string description)
                : base(addSystemViewModel, description)
            {
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                if (IsActive)
                {
                    e.CanExecute = true;
                }
                e.Handled = true;
            }

            /// <summary>
            /// The parameter names the column to sort by. The direction always flips, even when a
            /// different column is chosen: with Name ascending, choosing Description gives
            /// Description descending. SortView then re-sorts with the new values.
            /// </summary>
            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                string sortCriteria = (string)e.Parameter;
                if (((AddSystemViewModel)_viewModel).SortDirection == ListSortDirection.Ascending)
                {
                    ((AddSystemViewModel)_viewModel).SortedBy = sortCriteria;
                    ((AddSystemViewModel)_viewModel).SortDirection = ListSortDirection.Descending;
                    ((AddSystemViewModel)_viewModel).SortView();
                }
                else
                {
                    ((AddSystemViewModel)_viewModel).SortedBy = sortCriteria;
                    ((AddSystemViewModel)_viewModel).SortDirection = ListSortDirection.Ascending;
                    ((AddSystemViewModel)_viewModel).SortView();
                }
            }
        }
    }
    /// <summary>
    /// Adds no members; the comparer and the list use its type to tell the custom entry apart from
    /// the message server records.
    /// </summary>
    internal class CustomMessgeServer : MessageServerRecord
    {
        public CustomMessgeServer(AddSystemViewModel addSystemViewModel)
            : base(addSystemViewModel)
        {
        }
    }
}
