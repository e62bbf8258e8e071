/*
 * Backs a database support tab that lists the SQLite wrapper's tables in a combo box and shows the
 * selected table's rows and schema. It also filters those rows by a search text, runs a typed SQL
 * command into a second result view, exports a table to a JSON file and offers a retention-based
 * clean-up. Label and text properties raise change notifications for binding. Four command classes
 * each hold the view model and call its internal methods on the dispatcher thread. Selecting a
 * table leads to RefreshBrowseData, and editing the search text leads to ExecFilterData or
 * RefreshBrowseData through a one-second System.Timers timer whose Elapsed handler is attached
 * only between ActivateCommands and DeactivateCommands.
 */
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.sqlite;
using dramevel.nw.nwbc.util.sqlite.Tables;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;
using System.Timers;
using System.Windows.Controls;
using dramevel.nw.nwbc.core.implementation.MVVM;
using System.Windows.Threading;
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
{

    public class DatabaseSupportViewModel : CanvasViewModel
    {
        #region fields

        // Labels/Texts
        private string _browseData;
        private string _browseDataDescription;
        private string _executeSql;
        private string _executeSqlDescription;
        private string _refreshLabel;
        private string _exportLabel;
        private string _cleanupLabel;

        private string _resultLabel;
        private string _executeLabel;

        private string _searchFilter;
        private string _searchFilterToolTip;

        private string _filter;

        private string _sqlCommandText;
        private string _sqlCommandTextToolTip;

        // Table data
        private string _browseDataResultValue;  // Amount of Entries in Result
        private string _execSqlResultValue;     // Amount of Entries in Result
        private string _schemaLabel;            // 'Table Schema' Text
        private string _tableSchema;

        /// <summary>
        /// Opaque view objects returned by SqliteWrapper.TableDataView: the content view holds
        /// browse or filter results, the result view holds the output of the typed SQL command.
        /// </summary>
        private object _tableContentView;
        private object _tableResultView;

        #region Commands

        private RefreshBrowseDataCommand _refreshBrowseDataCommand;
        private ExecuteSqlCommand _executeSqlCommand;
        private ExportJsonCommand _exportJsonCommand;
        private CleanUpCommand _cleanupCommand;

        #endregion
        #endregion

        /// <summary>
        /// Constructor - initializes the viewmodel
        /// </summary>
        public DatabaseSupportViewModel()
        {
            // Created first: InitViewModel assigns SearchFilter = "" while the field is still
            // null, which counts as a change and calls _delayTimer.Start(), so the timer must
            // already exist at that point. The 1000 ms interval is the delay between a filter edit
            // and its query.
            _delayTimer = new Timer(1000);
            InitViewModel();
            // Runs last because selecting the first table calls RefreshBrowseData, which writes
            // the result and schema properties initialised in InitViewModel.
            InitTableComboBox();
        }

        private void InitViewModel()
        {
            // Labels
            BrowseData = "Browse Data";
            BrowseDataDescription = "Select an existing SQL Table to get all available data entries and use the textbox to filter for specific entries.";
            ExecuteSql = "Execute SQL";
            ExecuteSqlDescription = "Execute an arbitrary SQL command to get specific data results. The SQLite connection is readonly, so that no data can be changed or deleted.";
            
            RefreshLabel = "Refresh";
            CleanUpLabel = "Clean-up";
            ExportLabel = "Export to Json";
            ResultLabel = "Result: ";
            ExecLabel = "Execute";
            SchemaLabel = "Table Schema: ";

            TableSchema = "";
            BrowseDataResultValue = "0";
            ExecSqlResultValue = "0";

            SearchFilter = "";
            SearchFilterToolTip = "Search for characters or words through all columns in the selected table.";
            Filter = "Filter...";

            // Initial prompt text shown in the SQL box.
            SqlCommandText = "SQL command...";
            SqlCommandTextToolTip = "Type an arbitrary SQL SELECT statement";


            //Commands
            _refreshBrowseDataCommand = new RefreshBrowseDataCommand(this);
            _executeSqlCommand = new ExecuteSqlCommand(this);
            _exportJsonCommand = new ExportJsonCommand(this);
            _cleanupCommand = new CleanUpCommand(this);
        }

        public string BrowseData
        {
            get
            {
                return _browseData;
            }
            set
            {
                _browseData = value;
                SendPropertyChanged("BrowseData");
            }
        }

        public string BrowseDataDescription
        {
            get
            {
                return _browseDataDescription;
            }
            set
            {
                _browseDataDescription = value;
                SendPropertyChanged("BrowseDataDescription");
            }
        }

        public string ExecuteSql
        {
            get
            {
                return _executeSql;
            }
            set
            {
                _executeSql = value;
                SendPropertyChanged("ExecuteSql");
            }
        }

        public string ExecuteSqlDescription
        {
            get
            {
                return _executeSqlDescription;
            }
            set
            {
                _executeSqlDescription = value;
                SendPropertyChanged("ExecuteSqlDescription");
            }
        }

        public string RefreshLabel
        {
            get
            {
                return _refreshLabel;
            }
            set
            {
                _refreshLabel = value;
                SendPropertyChanged("RefreshLabel");
            }
        }

        public string ExportLabel
        {
            get
            {
                return _exportLabel;
            }
            set
            {
                _exportLabel = value;
                SendPropertyChanged("ExportLabel");
            }
        }
        public string CleanUpLabel
        {
            get
            {
                return _cleanupLabel;
            }
            set
            {
                _cleanupLabel = value;
                SendPropertyChanged("CleanUpLabel");
            }
        }
        public string ResultLabel
        {
            get
            {
                return _resultLabel;
            }
            set
            {
                _resultLabel = value;
                SendPropertyChanged("ResultLabel");
            }
        }

        public string ExecLabel
        {
            get
            {
                return _executeLabel;
            }
            set
            {
                _executeLabel = value;
                SendPropertyChanged("ExecLabel");
            }
        }

        public string SchemaLabel
        {
            get
            {
                return _schemaLabel;
            }
            set
            {
                _schemaLabel = value;
                SendPropertyChanged("SchemaLabel");
            }
        }

        public string TableSchema
        {
            get
            {
                return _tableSchema;
            }
            set
            {
                _tableSchema = value;
                SendPropertyChanged("TableSchema");
            }
        }

        /// <summary>
        /// Bound to the search box; the query for a change does not run here but in
        /// _delayTimer_Elapsed once the timer elapses.
        /// </summary>
        public string SearchFilter
        {
            get
            {

                return _searchFilter;
            }
            set
            {
                // Only a real change notifies and starts the timer, so assigning the same text
                // again queries nothing.
                if (_searchFilter != value)
                {
                    _searchFilter = value;
                    SendPropertyChanged("SearchFilter");
                    _delayTimer.Start();
                }
            }
        }

        public string SearchFilterToolTip
        {
            get
            {
                return _searchFilterToolTip;
            }
            set
            {
                _searchFilterToolTip = value;
                SendPropertyChanged("SearchFilterTooltip");
            }

        }

        public string Filter
        {
            get
            {
                return _filter;
            }
            set
            {
                _filter = value;
                SendPropertyChanged("Filter");
            }
        }

        /// <summary>
        /// Change-checked like SearchFilter but without a timer; the text is run only when
        /// ExecuteSqlCommand executes.
        /// </summary>
        public string SqlCommandText
        {
            get
            {
                return _sqlCommandText;
            }
            set
            {
                if (_sqlCommandText != value)
                {
                    _sqlCommandText = value;
                    SendPropertyChanged("SqlCommandText");
                }
            }
        }

        public string SqlCommandTextToolTip
        {
            get
            {
                return _sqlCommandTextToolTip;
            }
            set
            {
                _sqlCommandTextToolTip = value;
                SendPropertyChanged("SqlCommandTextToolTip");
            }

        }

        /// <summary>
        /// Row count text from TableDataView for the browse view, written by both RefreshBrowseData
        /// and ExecFilterData.
        /// </summary>
        public string BrowseDataResultValue
        {
            get
            {
                return _browseDataResultValue;
            }
            set
            {
                _browseDataResultValue = value;
                SendPropertyChanged("BrowseDataResultValue");
            }
        }
        public string ExecSqlResultValue
        {
            get
            {
                return _execSqlResultValue;
            }
            set
            {
                _execSqlResultValue = value;
                SendPropertyChanged("ExecSqlResultValue");
            }
        }

        public object TableContentView
        {
            get
            {
                return _tableContentView;
            }
            set
            {
                _tableContentView = value;
                SendPropertyChanged("TableContentView");
            }
        }

        public object TableResultView
        {
            get
            {
                return _tableResultView;
            }
            set
            {
                _tableResultView = value;
                SendPropertyChanged("TableResultView");
            }
        }

        /// <summary>
        /// Loads every row of the selected table with "Select * From &lt;name&gt;", then reads its
        /// schema; does nothing unless the selected combo item's Content is a DbTableItem.
        /// </summary>
        internal void RefreshBrowseData()
        {
            using (new Footprint())
            {
                if (ActiveDbTableItem.Content is DbTableItem dbTable)
                {
                    string command = "Select * From " + dbTable.TableName;
                    Object view;
                    string entries = SqliteWrapper.Instance.TableDataView(command, out view, true);
                    // When no view comes back, the previous rows and count stay on screen.
                    if (view != null)
                    {
                        TableContentView = view;
                        BrowseDataResultValue = entries.ToString();
                    }

                    string schema = dbTable.Table.GetTableSchemaFromDb();
                    // A schema that IsSet rejects leaves the previous table's TableSchema text in
                    // place.
                    if (schema.IsSet())
                    {
                        TableSchema = schema;
                    }

                }
            }
        }

        /// <summary>
        /// Builds a case-insensitive substring search across all columns named in the table's
        /// ColumnsList and shows the result in the browse view; it runs only when a table is
        /// selected and IsSet accepts the filter.
        /// </summary>
        internal void ExecFilterData()
        {
            using (new Footprint())
            {
                if (ActiveDbTableItem.Content is DbTableItem dbTable && _searchFilter.IsSet())
                {
                    string command = $"Select * From {dbTable.TableName} Where ";
                    // Doubling single quotes keeps the filter inside the SQL string literal, for
                    // example o'k becomes o''k.
                    string filter = _searchFilter.Replace("'", "''");
                    // Split Columns
                    var columnList = dbTable.Table.ColumnsList.Split(',').ToList();
                    // ColumnsList is split on commas as it stands, giving one LIKE term per piece;
                    // for columns Id,Name and filter ab the loop yields LOWER(Id) LIKE
                    // LOWER('%ab%') OR LOWER(Name) LIKE LOWER('%ab%') OR with a trailing space.
                    foreach (var column in columnList)
                    {
                        command += $"LOWER({column}) LIKE LOWER('%{filter}%') OR ";
                    }
                    // Remove last OR
                    command = command.Substring(0, command.Length - 4);

                    // The Substring before this cuts exactly four characters, the trailing " OR "
                    // with its spaces, so the WHERE clause ends with the last LIKE term.
                    Object view;
                    string entries = SqliteWrapper.Instance.TableDataView(command, out view, true);
                    if (view != null)
                    {
                        TableContentView = view;
                        BrowseDataResultValue = entries.ToString();
                    }
                }
            }
        }
        /// <summary>
        /// Runs the SQL box text as typed and shows its rows in the separate result view. Unlike
        /// the browse path, the count is written even when no view comes back, so the result label
        /// always reflects the last call.
        /// </summary>
        internal void ExecuteSqlCmdText()
        {
            using (new Footprint())
            {
                if (_sqlCommandText.IsSet())
                {
                    Object view;
                    string entries = SqliteWrapper.Instance.TableDataView(_sqlCommandText, out view, true);
                    if (view != null)
                    {
                        TableResultView = view;
                    }
                    ExecSqlResultValue = entries;
                }
            }
        }

        /// <summary>
        /// Asks for a target file with a WinForms SaveFileDialog that proposes &lt;table&gt;.json,
        /// then awaits the table's JSON text and writes it. The work is handed to
        /// UI.Thread.RunOrBeginRun as an async lambda.
        /// </summary>
        internal void ExportToJson()
        {
            using (new Footprint())
            {
                UI.Thread.RunOrBeginRun(async (a, args) =>
                {
                    if (ActiveDbTableItem.Content is DbTableItem dbTable)
                    {
                        System.Windows.Forms.SaveFileDialog fd = new System.Windows.Forms.SaveFileDialog();
                        fd.FileName = dbTable.TableName + ".json";
                        fd.Filter = "Json Files|*.json";

                        // Cancelling the dialog writes nothing; File.WriteAllText replaces an
                        // existing file of the same name.
                        if (fd.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                        {
                            string jsonString;
                            jsonString = await dbTable.Table.ExportTableToJson();

                            System.IO.File.WriteAllText(fd.FileName, jsonString);
                        }
                    }
                });
            }
        }

        /// <summary>
        /// Two-step clean-up with a fixed 180-day retention: count the records that could be
        /// removed, show that number, and delete them only after the user picks OK, then report how
        /// many were removed.
        /// </summary>
        internal void CleanUpDB()
        {
            using (new Footprint())
            {
                UI.Thread.RunOrBeginRun(async (a, args) =>
                {
                    // Set Retention days to 180.
                    int retention = 180;

                    // Calculate possible entries which will be deleted
                    int amount = await SqliteWrapper.Instance.CalculatePossibleCleanUpRecords(retention);

                    // Show Calculation dialog with value and ask for ok to delete or not
                    string OK = Translation.Get(NwbcTextID.SH_OK_BUTTON);
                    string Cancel = Translation.Get(NwbcTextID.SH_CANCEL_BUTTON);

                    string title = "Clean-up estimation";
                    // The returned string is compared with the translated OK label to decide
                    // whether to delete.
                    string response = MessageDialog.Show(
                        new MessageDialog.Form(
                            title,
                            String.Format(
                                "With the given retention time of {0} days you can delete at least {1} records from the tables of the Database.\n\nPress OK if you want to really clean-up expired or unused/unneeded records.", retention, amount),
                            MessageDialogCanvas.Icon.Information,
                            OK,
                            new[]
                            {
                            OK, Cancel
                            }));

                    // Any other response, including the Cancel label, ends without deleting
                    // anything.
                    if (response == OK)
                    {
                        // Start clean-up
                        StringBuilder sb = new StringBuilder();
                        // The count returned here, not the earlier estimate, is what the summary
                        // dialog reports.
                        int result = await SqliteWrapper.Instance.CleanUpRecords(retention, sb);

                        // Finally show a success message
                        MessageDialog.Show(
                            new MessageDialog.Form(
                                "Summary",
                                string.Format("Successfully deleted {0} records from the tables of the Database.", result),
                                MessageDialogCanvas.Icon.Success,
                                OK,
                                new[]
                                {
                                OK
                                }));
                    }
                });
            }
        }

        /// <summary>
        /// Gets the DatabaseTables or sets the DatabaseTables
        /// </summary>
        public ObservableCollection<ComboBoxItem> DatabaseTables
        {
            get
            {
                return dbTables;
            }
            set { dbTables = value; }
        }

        /// <summary>
        /// Gets or sets the selected database table item in the combo box
        /// </summary>
        public ComboBoxItem ActiveDbTableItem
        {
            get
            {
                return activeDbTableItem;
            }
            set
            {
                // Setting the same item returns at once, so rebinding does not reload. A null
                // item, or one whose Content is not a DbTableItem, is stored but neither refreshes
                // nor notifies.
                if (value == activeDbTableItem)
                {
                    return;
                }

                activeDbTableItem = value;
                if (activeDbTableItem != null)
                {
                    if (activeDbTableItem.Content is DbTableItem)
                    {
                        // Rows and schema are reloaded before the change notification goes out, so
                        // listeners see the new data.
                        RefreshBrowseData();
                        SendPropertyChanged("ActiveDbTableItem");
                    }
                }
            }
        }

        // Fill the TableComboBox with the existing Tables
        private void InitTableComboBox()
        {
            // Wraps each AbstractTable in a DbTableItem inside a ComboBoxItem; the list order
            // follows the Values of SqliteWrapper.Instance.Tables.
            var sqliteTables = SqliteWrapper.Instance.Tables;
            foreach (AbstractTable t in sqliteTables.Values)
            {
                DatabaseTables.Add(new ComboBoxItem
                {
                    Content = new DbTableItem(t)
                });
            }
            // Selecting the first entry goes through the ActiveDbTableItem setter and so loads
            // that table's data during construction.
            ActiveDbTableItem = DatabaseTables[0];
        }

        /// <summary>
        /// System.Timers raises Elapsed on a pool thread. Stopping first makes each Start fire
        /// once, and Dispatcher.Invoke moves the query onto the UI thread where the bound
        /// properties are set. A filter that IsSet rejects, such as a cleared box, falls back to
        /// the full table.
        /// </summary>
        private void _delayTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            _delayTimer.Stop();
            App.Current.Dispatcher.Invoke(() =>
            {
                if (_searchFilter.IsSet())
                {
                    ExecFilterData();
                }
                else
                {
                    RefreshBrowseData();
                }
            });

        }

        #region View changed methods

        /// <summary>
        /// Makes the commands executable and lets filter edits query. Calls must alternate with
        /// DeactivateCommands, because each call adds the Elapsed handler once more.
        /// </summary>
        internal override void ActivateCommands()
        {
            IsActive = true;
            RefreshBrowseDataCommand.Activate();
            ExecuteSqlCommand.Activate();
            ExportJsonCommand.Activate();
            CleanUpCommand.Activate();
            _delayTimer.Elapsed += _delayTimer_Elapsed;
        }

        /// <summary>
        /// Removing the handler means filter edits made while inactive no longer lead to a query.
        /// </summary>
        internal override void DeactivateCommands()
        {
            IsActive = false;
            RefreshBrowseDataCommand.Deactivate();
            ExecuteSqlCommand.Deactivate();
            ExportJsonCommand.Deactivate();
            CleanUpCommand.Deactivate();
            _delayTimer.Elapsed -= _delayTimer_Elapsed;
        }

        public RefreshBrowseDataCommand RefreshBrowseDataCommand
        {
            get { return _refreshBrowseDataCommand; }
        }

        public ExecuteSqlCommand ExecuteSqlCommand
        {
            get { return _executeSqlCommand; }
        }

        public ExportJsonCommand ExportJsonCommand
        {
            get { return _exportJsonCommand; }
        }

        public CleanUpCommand CleanUpCommand
        {
            get { return _cleanupCommand; }
        }

        #endregion


        #region Fields

        /// <summary>
        /// Delay timer for filter edits, started by the SearchFilter setter and stopped in
        /// _delayTimer_Elapsed.
        /// </summary>
        private Timer _delayTimer;
        private ObservableCollection<ComboBoxItem> dbTables =
           new ObservableCollection<ComboBoxItem>();
        private ComboBoxItem activeDbTableItem;
        #endregion
    }

#region Commands


    /// <summary>
    /// Routes execution to RefreshBrowseData.
    /// </summary>
    public class RefreshBrowseDataCommand : CommandModel
    {
        private readonly DatabaseSupportViewModel _viewModel;

        public RefreshBrowseDataCommand(DatabaseSupportViewModel viewModel)
        {
            this._viewModel = viewModel;
        }

        /// <summary>
        /// CanExecute requires both the inherited IsActive flag and a view model; marking the event
        /// handled stops further routing of the query.
        /// </summary>
        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            if (IsActive && _viewModel != null)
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
            using (new Footprint())
            {
                // Dispatcher.Invoke is synchronous, so OnExecute returns only after
                // RefreshBrowseData has returned.
                App.Current.Dispatcher.Invoke(() =>
                {
                    _viewModel.RefreshBrowseData();
                });
            }
        }
    }

    /// <summary>
    /// Same enable rule as RefreshBrowseDataCommand; execution runs the SQL box text through
    /// ExecuteSqlCmdText.
    /// </summary>
    public class ExecuteSqlCommand : CommandModel
    {
        private readonly DatabaseSupportViewModel _viewModel;

        public ExecuteSqlCommand(DatabaseSupportViewModel viewModel)
        {
            this._viewModel = viewModel;
        }

        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            if (IsActive && _viewModel != null)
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
            using (new Footprint())
            {
                App.Current.Dispatcher.Invoke(() =>
                {
                    _viewModel.ExecuteSqlCmdText();
                });
            }
        }
    }

    /// <summary>
    /// Same enable rule as the other commands; execution starts ExportToJson on the dispatcher.
    /// </summary>
    public class ExportJsonCommand : CommandModel
    {
        private readonly DatabaseSupportViewModel _viewModel;

        public ExportJsonCommand(DatabaseSupportViewModel viewModel)
        {
            this._viewModel = viewModel;
        }

        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            if (IsActive && _viewModel != null)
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
            using (new Footprint())
            {
                App.Current.Dispatcher.Invoke(() =>
                {
                    _viewModel.ExportToJson();
                });
            }
        }
    }

    /// <summary>
    /// Same enable rule as the other commands; execution starts CleanUpDB, which asks for
    /// confirmation before deleting.
    /// </summary>
    public class CleanUpCommand : CommandModel
    {
        private readonly DatabaseSupportViewModel _viewModel;

        public CleanUpCommand(DatabaseSupportViewModel viewModel)
        {
            this._viewModel = viewModel;
        }

        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            if (IsActive && _viewModel != null)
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
            using (new Footprint())
            {
                App.Current.Dispatcher.Invoke(() =>
                {
                    _viewModel.CleanUpDB();
                });
            }
        }
    }
    #endregion

    /// <summary>
    /// Combo box payload for one table; because the ComboBoxItem content is this plain object, the
    /// shown text comes from ToString.
    /// </summary>
    public class DbTableItem
    {
        AbstractTable _table;
        public DbTableItem(AbstractTable table)
        {
            this._table = table;
        }
        public AbstractTable Table
        {
            get { return _table; }
            set { _table = value; }
        }

        /// <summary>
        /// The name used in the SELECT statements and as the proposed export file name.
        /// </summary>
        public string TableName
        {
            get { return _table.Table; }
        }
        public override string ToString()
        {
            // With no table the entry shows empty text.
            if (_table == null)
            {
                return "";
            }
            return _table.Table;

        }
    }
}
