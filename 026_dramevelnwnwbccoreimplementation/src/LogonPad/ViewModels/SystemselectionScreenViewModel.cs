/*
 * Backs the logon pad: it loads the stored layout and sort settings, builds the workspace tree and
 * workspace list, and fills ConnectionRecords with the connections of one folder. The start folder
 * is the one stored under LastSelectedWorkspaceNode, else the first workspace.
 * LoadServicesForWorkspaceNode swaps the shown folder and deactivates the old records' commands
 * before dropping them. Edits and new entries go to the landscape and reload the folder through
 * RefreshAndSelectActiveConnection, which asks the view to select a record through
 * DemandSelection. Logging on closes the pad windows and activates the connection on a background
 * task, starting one extra process for each further selected record.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.core.implementation.LogonPad.Models;
using dramevel.nw.nwbc.core.implementation.LogonPad.Views;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.sapgui;
using dramevel.nw.nwbc.core.implementation.SettingsDialog;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.ViewModels
{
    /// <summary>
    /// View model of the logon pad (system selection screen): the workspace folder tree, the
    /// connection records of the selected folder, their column layout and sort order (kept in the
    /// user settings), and the jobs on records: log on, edit, delete, create.
    /// </summary>
    internal class SystemselectionScreenViewModel : ViewModel
    {
        /// <summary>
        /// Every key read and stored here lives in this scope, so the constructor and the two
        /// Persist methods must use the same key strings for values to round-trip.
        /// </summary>
        private const string SETTINGS_SCOPE = "SystemSelectionDialog";

        /// <summary>The logical columns whose widths are kept ("Column" + value + "Width").</summary>
        internal enum ViewModelColumns
        {
            Name,
            Description,
            ServerName,
            Sid
        }

        /// <summary>
        /// Arguments of DemandSelection: the record Id to select and whether it should take the
        /// focus.
        /// </summary>
        internal class SelectionEventArgs
        {
            public string Selection;
            public bool Focus;
        }

        internal class MultipleSelectionEventArgs
        {
            public IList<string> Selections = new List<string>();
            public bool Focus;
        }

        private readonly bool _reconnectNeeded;
        /// <summary>
        /// Widths of the four columns, indexed 0 to 3 as ViewModelColumns. The ColumnNWidth
        /// properties read and write this array, and PersistColumnWidths saves it.
        /// </summary>
        private readonly double[] _columnWidths = new double[4];
        private WorkspaceNode _currentWorkspaceNode;
        private GridLength _layoutGridColumn1;
        private bool? _treeViewChecked;
        private string _comment;

        public event Action<SelectionEventArgs> DemandSelection;

        public event Action<MultipleSelectionEventArgs> DemandSelections;

        public SystemselectionScreenViewModel(bool reconnectNeeded)
        {
            _reconnectNeeded = reconnectNeeded;
            // Loads Column0Width to Column3Width, each 120 when not stored yet.
            for (int i = 0; i < _columnWidths.Length; i++)
            {
                _columnWidths[i] = App.SETTINGS.FetchDouble("Column" + i + "Width", 120, SETTINGS_SCOPE);
            }

            SortedBy = App.SETTINGS.Fetch("SortedBy", "Name", SETTINGS_SCOPE);
            // Only the exact text Descending gives a descending sort; any other stored value, or
            // none, gives Ascending. PersistSortCriteria writes the enum name, so the two match.
            SortDirection = App.SETTINGS.Fetch("SortDirection", "Ascending", SETTINGS_SCOPE) == "Descending" ? ListSortDirection.Descending : ListSortDirection.Ascending;
            // Read as a pixel width, default 200. PersistColumnWidths stores only the number, so a
            // star or auto width comes back as pixels.
            _layoutGridColumn1 = new GridLength(App.SETTINGS.FetchDouble("LayoutGridColumn1", 200, SETTINGS_SCOPE));
            // The tree is shown unless the stored text is something other than True;
            // PersistColumnWidths writes bool.ToString, which gives True or False.
            _treeViewChecked = App.SETTINGS.Fetch("TreeViewChecked", "True", SETTINGS_SCOPE) == "True";
            LasSelectedWorkspaceNodeGuid = App.SETTINGS.Fetch("LastSelectedWorkspaceNode", null, SETTINGS_SCOPE);
            singleSystemStatusURLAvailable = NwbcConfiguration.Instance.GetSinglePropertyValue<string>(CfgEnums.SINGLE_SYSTEM_STATUS_URL).IsSet();

            // Each workspace gets both a tree item and a combo box item; SortWorkSpaces sorts only
            // the combo box list.
            foreach (Workspace workspace in Landscape.Instance.Workspaces)
            {
                Workspaces.Add(new WorkSpaceTreeViewItemViewModel(workspace, this));
                AvailableWorkspaces.Add(new ComboBoxItem { Content = workspace });
            }

            SortWorkSpaces();
            // A stored folder that no longer exists, or no stored guid, falls back to the first
            // workspace.
            WorkspaceNode start = FindNode(LasSelectedWorkspaceNodeGuid) ?? Landscape.Instance.Workspaces.FirstOrDefault();
            if (start != null)
            {
                LoadServicesForWorkspaceNode(start);
            }
            else
            {
                // Without workspaces the pad lists every connection of the landscape.
                ConnectionRecords.AddRange(Landscape.Instance.Services.Where(IsConnection).Select(s => new ConnectionRecord(this, s)));
            }

            TranslateTexts();
        }

        public RangeObservableCollection<ConnectionRecord> ConnectionRecords { get; } = new RangeObservableCollection<ConnectionRecord>();

        public ObservableCollection<WorkSpaceTreeViewItemViewModel> Workspaces { get; } = new ObservableCollection<WorkSpaceTreeViewItemViewModel>();

        public List<ComboBoxItem> AvailableWorkspaces { get; } = new List<ComboBoxItem>();

        /// <summary>The guid of the folder shown last; it is selected again when the pad opens.</summary>
        public string LasSelectedWorkspaceNodeGuid { get; set; }

        /// <summary>Set when a record changed the landscape; the pad saves it on closing.</summary>
        public bool IsDirty { get; set; }

        public string SortedBy { get; set; }

        public ListSortDirection SortDirection { get; set; }

        public int NameIndex { get; set; }

        public int DescriptionIndex { get; set; }

        public int ServerIndex { get; set; }

        public int SidIndex { get; set; }

        public int CommentIndex { get; set; }

        /// <summary>True when a system status page is configured (SINGLE_SYSTEM_STATUS_URL).</summary>
        public bool singleSystemStatusURLAvailable { get; }

        /// <summary>The label of the comment column.</summary>
        public string Comment
        {
            get => _comment;
            private set
            {
                _comment = value;
                SendPropertyChanged("Comment");
            }
        }

        public double Column0Width { get => _columnWidths[0]; set => SetColumnWidth(0, value); }

        public double Column1Width { get => _columnWidths[1]; set => SetColumnWidth(1, value); }

        public double Column2Width { get => _columnWidths[2]; set => SetColumnWidth(2, value); }

        public double Column3Width { get => _columnWidths[3]; set => SetColumnWidth(3, value); }

        /// <summary>
        /// Builds the notification name from the index, so index 2 raises Column2Width. It must
        /// match the property names above, or bindings to them would not refresh.
        /// </summary>
        private void SetColumnWidth(int column, double width)
        {
            _columnWidths[column] = width;
            SendPropertyChanged("Column" + column + "Width");
        }

        public GridLength LayoutGridColumn1
        {
            get => _layoutGridColumn1;
            set
            {
                _layoutGridColumn1 = value;
                SendPropertyChanged("LayoutGridColumn1");
            }
        }

        /// <summary>Whether the folder tree is shown.</summary>
        public bool? TreeViewChecked
        {
            get => _treeViewChecked;
            set
            {
                _treeViewChecked = value;
                SendPropertyChanged("TreeViewChecked");
            }
        }

        internal void TranslateTexts()
        {
            Comment = Translation.Get(NwbcTextID.SH_CONNECTION_SELECTION_DIALOG_COMMENT);
        }

        /// <summary>
        /// Only the records listed at the time of the call are touched.
        /// </summary>
        internal override void ActivateCommands()
        {
            foreach (ConnectionRecord record in ConnectionRecords)
            {
                record.ActivateCommands();
            }
        }

        internal override void DeactivateCommands()
        {
            foreach (ConnectionRecord record in ConnectionRecords)
            {
                record.DeactivateCommands();
            }
        }

        internal void PersistColumnWidths()
        {
            for (int i = 0; i < _columnWidths.Length; i++)
            {
                // Widths are written with the invariant culture, so the stored text does not
                // depend on the user's locale.
                App.SETTINGS.Store("Column" + i + "Width", _columnWidths[i].ToString(System.Globalization.CultureInfo.InvariantCulture), SETTINGS_SCOPE);
            }

            App.SETTINGS.Store("LayoutGridColumn1", _layoutGridColumn1.Value.ToString(System.Globalization.CultureInfo.InvariantCulture), SETTINGS_SCOPE);
            // A null check state is stored as False.
            App.SETTINGS.Store("TreeViewChecked", (_treeViewChecked == true).ToString(), SETTINGS_SCOPE);
            App.SETTINGS.Persist();
        }

        internal void PersistSortCriteria()
        {
            App.SETTINGS.Store("SortedBy", SortedBy, SETTINGS_SCOPE);
            App.SETTINGS.Store("SortDirection", SortDirection.ToString(), SETTINGS_SCOPE);
            // A null guid (no folder shown) skips the write, so the folder stored earlier stays.
            if (LasSelectedWorkspaceNodeGuid != null)
            {
                App.SETTINGS.Store("LastSelectedWorkspaceNode", LasSelectedWorkspaceNodeGuid, SETTINGS_SCOPE);
            }

            App.SETTINGS.Persist();
        }

        /// <summary>Drops the records (and their commands) when the pad closes.</summary>
        internal void ReleaseRecords()
        {
            // Commands are deactivated before the records are dropped, while the collection still
            // lists them.
            DeactivateCommands();
            ConnectionRecords.Clear();
        }

        private static bool IsConnection(LandscapeService service) =>
            service is LandscapeServiceSapGui || service is LandscapeServiceNwbc || service is LandscapeServiceFiori;

        private WorkspaceNode FindNode(string guid)
        {
            if (guid == null)
            {
                return null;
            }

            // Depth-first search over every workspace tree with an explicit stack. It returns the
            // first node whose GUID equals the one given, and null when none does.
            var open = new Stack<WorkspaceNode>(Landscape.Instance.Workspaces);
            while (open.Count > 0)
            {
                WorkspaceNode node = open.Pop();
                if (node.GUID == guid)
                {
                    return node;
                }

                foreach (WorkspaceNode child in node.Nodes)
                {
                    open.Push(child);
                }
            }

            return null;
        }

        /// <summary>Shows the connections of a folder.</summary>
        internal void LoadServicesForWorkspaceNode(WorkspaceNode node)
        {
            // Old records lose their commands before Clear, since after it they are no longer
            // reachable through ConnectionRecords.
            DeactivateCommands();
            ConnectionRecords.Clear();
            _currentWorkspaceNode = node;
            // Remembered for PersistSortCriteria. A null node leaves the list empty and the guid
            // null.
            LasSelectedWorkspaceNodeGuid = node?.GUID;
            if (node == null)
            {
                return;
            }

            var records = new List<ConnectionRecord>();
            // Items whose service is gone from the landscape or is not a type IsConnection accepts
            // give no record. For example, a folder with three items, one of them a deleted
            // service, shows two records.
            foreach (WorkspaceItem item in node.Items)
            {
                LandscapeService service = Landscape.Instance.GetServiceById(item.ServiceId);
                if (service != null && IsConnection(service))
                {
                    records.Add(new ConnectionRecord(this, service, node, item));
                }
            }

            ConnectionRecords.AddRange(records);
        }

        /// <summary>Selects the record of the active connection, else the first one.</summary>
        internal void SelectConnection()
        {
            // With no records the event is still raised, with null instead of arguments.
            ConnectionRecord record = ConnectionRecords.FirstOrDefault(r => r.IsActiveConnection) ?? ConnectionRecords.FirstOrDefault();
            DemandSelection?.Invoke(record == null ? null : new SelectionEventArgs { Selection = record.Id, Focus = true });
        }

        /// <summary>Reloads the current folder (after a connection was added) and selects the active connection.</summary>
        internal void RefreshAndSelectActiveConnection()
        {
            // The active id is read before the reload, because LoadServicesForWorkspaceNode
            // rebuilds every record; the flags are then set on the new records. With no active
            // connection no record is flagged, and the first one is selected.
            string activeId = FederatedRuntime.INSTANCE?.ActivePrimaryConnection?.LandscapeService?.GUID;
            LoadServicesForWorkspaceNode(_currentWorkspaceNode);
            foreach (ConnectionRecord record in ConnectionRecords)
            {
                record.IsActiveConnection = record.Id == activeId;
            }

            SelectConnection();
        }

        internal void SortWorkSpaces()
        {
            // Orders by folder name in the current culture, ignoring case. An item whose content
            // is not a WorkspaceNode has a null key and sorts first.
            List<ComboBoxItem> sorted = AvailableWorkspaces.OrderBy(i => (i.Content as WorkspaceNode)?.Name, StringComparer.CurrentCultureIgnoreCase).ToList();
            AvailableWorkspaces.Clear();
            AvailableWorkspaces.AddRange(sorted);
        }

        internal void RemoveWorkSpace(WorkSpaceTreeViewItemViewModel item)
        {
            // Removes the workspace from the local landscape, the tree and the combo box, but does
            // not save the landscape.
            Landscape.Instance.Local.RemoveWorkspace((Workspace)item.WorkspaceNode);
            Workspaces.Remove(item);
            AvailableWorkspaces.RemoveAll(i => i.Content == item.WorkspaceNode);
            IsDirty = true;
        }

        /// <summary>Adds a new service to the local landscape (in a folder) and saves it.</summary>
        internal static void SaveLandscapeService(LandscapeService service, bool selectAfterSave, WorkspaceNode contextNode)
        {
            // Static, so it works without a pad instance. The service goes into contextNode and
            // the landscape is saved at once; the runtime is told that content changed only when
            // selectAfterSave is set.
            Landscape.Instance.Local.AddService(service, contextNode);
            Landscape.Instance.Save();
            if (selectAfterSave)
            {
                FederatedRuntime.INSTANCE?.EvContentChanged();
            }
        }

        internal void DeleteConnections(List<ConnectionRecord> records)
        {
            // An empty list returns before anything is saved.
            if (records.Count == 0)
            {
                return;
            }

            // A record is removed only when its service is found and DeleteService reports
            // success; the others stay listed. The landscape is saved once, after the loop, even
            // when nothing was deleted.
            foreach (ConnectionRecord record in records)
            {
                LandscapeService service = Landscape.Instance.GetServiceById(record.Id);
                if (service != null && Landscape.Instance.DeleteService(service))
                {
                    ConnectionRecords.Remove(record);
                    record.DeactivateCommands();
                }
            }

            Landscape.Instance.Save();
        }

        /// <summary>Opens the editor of a connection: the GUI dialog for GUI entries, the connection dialog for others.</summary>
        internal void EditConnection(ConnectionRecord record)
        {
            // A record whose service is gone gives null, which matches no case, so nothing opens.
            LandscapeService service = Landscape.Instance.GetServiceById(record.Id);
            IntPtr owner = IntPtr.Zero;
            string language = Translation.CurrentLanguage;
            // The GUI editors get IntPtr.Zero as owner. The Fiori and HTTP editors are modal 600
            // by 500 dialogs. Each case reloads the folder after its editor returns.
            switch (service)
            {
                case LandscapeServiceShortcut _:
                    SapGuiController.ModifyShortcutEntry(owner, language, service.Name, service.GUID);
                    RefreshAndSelectActiveConnection();
                    break;
                case LandscapeServiceSapGui _:
                    SapGuiController.ModifyConnectionEntry(owner, language, service.Name, service.GUID);
                    RefreshAndSelectActiveConnection();
                    break;
                case LandscapeServiceFiori _:
                    new OptionsDialog(new FioriConnectionViewModel(_currentWorkspaceNode, service.GUID, null, this), 600, 500).ShowDialog();
                    RefreshAndSelectActiveConnection();
                    break;
                case LandscapeServiceNwbc _:
                    new OptionsDialog(new HttpConnectionViewModel(_currentWorkspaceNode, service.GUID, null, this), 600, 500).ShowDialog();
                    RefreshAndSelectActiveConnection();
                    break;
            }
        }

        internal void CreateNewNwbcConnection(ConnectionType connectionType)
        {
            // Shown without blocking; the screen gets this view model and the current folder.
            new AddSystemScreen(_currentWorkspaceNode, this, connectionType).Show();
        }

        internal void CreateNewSapLogonConnection() => CreateNewNwbcConnection(ConnectionType.Netweaver_SapGui);

        internal void CreateNewSapLogonShortcut()
        {
            // The folder reloads only when the shortcut dialog reports that an entry was created.
            if (SapGuiController.CreateShortcutEntry(IntPtr.Zero, _currentWorkspaceNode?.GUID, Translation.CurrentLanguage))
            {
                RefreshAndSelectActiveConnection();
            }
        }

        /// <summary>Opens the system status page of a connection (SINGLE_SYSTEM_STATUS_URL with the system id).</summary>
        internal void ShowSingleConnectionSystemStatus(ConnectionRecord record)
        {
            string url = NwbcConfiguration.Instance.GetSinglePropertyValue<string>(CfgEnums.SINGLE_SYSTEM_STATUS_URL);
            if (url.IsSet())
            {
                // The system id is escaped and appended to the configured URL: a SID of A B is
                // appended as A%20B, and a null SID appends nothing.
                SystemUtil.StartProcessWithoutExceptions(url + Uri.EscapeDataString(record.SID ?? ""));
            }
        }

        /// <summary>Logs on with a chosen browser: the first record in this process, further ones each in a new process.</summary>
        internal void ConnectWithSpecificBrowser(List<ConnectionRecord> records, FrameworkElement source, BrowserType browser, bool ignoreSso)
        {
            if (records.Count == 0)
            {
                return;
            }

            // The chosen browser is written to the configuration before any logon starts.
            NwbcConfiguration.Instance.SetSinglePropertyValue(CfgEnums.BROWSER_TYPE, browser);
            string exe = SystemUtil.GetMainAssembly().ManifestModule.FullyQualifiedName;
            // Every record but the first starts a new instance of the main executable with
            // /connectionid and its id. With three records, two processes start and the first
            // record logs on here, using the reconnect flag given to the constructor.
            foreach (ConnectionRecord record in records.Skip(1))
            {
                SystemUtil.StartProcessWithoutExceptions(exe, "/connectionid=" + record.Id);
            }

            LogOn(records[0], _reconnectNeeded, ignoreSso);
        }

        /// <summary>Closes the pad and logs on to the connection of a record in the background (a reconnect makes it the active one).</summary>
        internal void LogOn(ConnectionRecord record, bool reconnectNeeded, bool ignoreSso)
        {
            if (record == null)
            {
                return;
            }

            // Every open logon pad window closes first; the windows are copied to a list before
            // any of them is closed.
            foreach (Window window in Application.Current.Windows.OfType<SystemSelectionScreen>().ToList())
            {
                window.Close();
            }

            // Only the guid is handed to the background task.
            string guid = record.Id;
            // Activation runs on a thread-pool task, so this call returns at once. Any exception
            // is logged and not rethrown, so a failed logon leaves only a trace entry.
            Task.Run(() =>
            {
                try
                {
                    FederatedRuntime.INSTANCE.ActivateConnection(guid, null, ignoreSso);
                }
                catch (Exception e)
                {
                    Log.LogException(e, "Logon failed for " + guid);
                }
            });
        }
    }
}
