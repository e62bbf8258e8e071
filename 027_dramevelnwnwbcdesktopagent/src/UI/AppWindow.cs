/*
 * Builds the desktop agent's main window and keeps it in step with the ControlCenter passed to the
 * constructor. The left side shows the connection list, narrowed by a filter box, plus a details
 * pane for the selected connection; double-clicking an entry launches Nwbc.exe for it. The right
 * side shows a tree of the shell windows and tabs reported by the ControlCenter's WndHandler, and
 * its context menus send close, activate, select and new-tab commands back through the
 * ControlCenter. Events from the ControlCenter rebuild the tree, update connection status icons
 * and append trace lines to a collapsible trace pane.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.desktopagent.controlcenter;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using Trace = dramevel.nw.nwbc.util.trace.Log;

namespace dramevel.nw.nwbc.desktopagent.UI
{
    public partial class AppWindow : Form
    {
        /// <summary>
        /// Tags the root and server nodes of the shell-window tree; window and tab nodes carry
        /// their WndData or TabData object as the tag instead.
        /// </summary>
        private enum NodeType
        {
            Agent,
            Server
        }

        #region Private Fields
        /// <summary>
        /// Source of the window and tab data, target of every command sent from the context menus,
        /// and the origin of the events handled below.
        /// </summary>
        private readonly ControlCenter _controlCenter;
	    /// <summary>
	    /// Full connection list, loaded once from the federated runtime.
	    /// </summary>
	    private List<Connection> _connections;
		/// <summary>
		/// The subset of _connections whose names match the filter text; it is the only list the
		/// ListView is filled from.
		/// </summary>
		private List<Connection> _filteredConnections;

		#endregion Private Fields

        #region Public Constructors

        /// <summary>
        /// Controls must exist before the tree and list are filled, so InitializeComponent runs
        /// first. LoadConnections must run before PopulateConnectionsList because it creates
        /// _filteredConnections. Events are hooked only after the tree and list are built.
        /// </summary>
        public AppWindow(ControlCenter controlCenter)
        {
            _controlCenter = controlCenter;
            InitializeComponent();
            // The trace pane starts hidden, in line with the Show Trace menu item, which starts
            // unchecked.
            mainSplitContainer.Panel2Collapsed = true;
            CreateShellWndsTree();
            LoadConnections();
            PopulateConnectionsList();
            _controlCenter.ShellWndChanged += OnShellWndChanged;
            _controlCenter.ConnectionStateChanged += OnConnectionStateChanged;
            _controlCenter.TraceChanged += OnTraceChanged;
        }

        #endregion Public Constructors

        #region Protected Methods

        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);
            _controlCenter.ShellWndChanged -= OnShellWndChanged;
        }

        #endregion Protected Methods

        #region Private Methods

        /// <summary>
        /// Rebuilds _filteredConnections in place from _connections. Null or empty text copies
        /// every connection. Otherwise both sides are lowered, so the match ignores case: the text
        /// "dev" keeps a connection named "Q_DEV_100".
        /// </summary>
        private void CreateFilteredList(string text)
        {
            _filteredConnections.Clear();
            if (string.IsNullOrEmpty(text))
            {
                foreach (var item in _connections)
                {
                    _filteredConnections.Add(item);
                }
            }
            else
            {
                foreach (var item in _connections)
                {
                    if (item.Name.ToLower().Contains(text.ToLower()))
                    {
                        _filteredConnections.Add(item);
                    }
                }
            }
        }

        /// <summary>
        /// Discards and rebuilds the whole tree on each call. The tree has four levels: the agent
        /// root, one server node per connection name, a window node per handle, and a node per tab.
        /// Image indices follow the ImageList keys: 2 for Agent, 3 for Server, 7 for an active
        /// window and 4 for any other, 6 for an active tab and 5 for any other.
        /// </summary>
        private void CreateShellWndsTree()
        {
            _tvShellWnds.Nodes.Clear();
            var agentNode = _tvShellWnds.Nodes.Add("Root", "Desktop Agent", 2, 2);
            agentNode.Tag = NodeType.Agent;
            agentNode.ContextMenuStrip = _tvContextMenuAgent;
            var wndHandler = _controlCenter.WndHandler;
            var connections = wndHandler.Connections();
            foreach (var conn in connections)
            {
                var serverNode = agentNode.Nodes.Add(conn, conn, 3, 3);
                serverNode.Tag = NodeType.Server;
                serverNode.ContextMenuStrip = _tvContextMenuServer;
                var wnds = wndHandler.WndHandles(conn);
                foreach (var wnd in wnds)
                {
                    var wndData = wndHandler.GetWndData(wnd);
                    // Handles with no window data are skipped, so a server node can end up with no
                    // children.
                    if (wndData != null)
                    {
                        var wndNode = new TreeNode();
                        wndNode.Text = wndData.WndHandle.ToString();
                        wndNode.ToolTipText = wndData.SystemId + " (" + wndData.Client + ") | " + wndData.User + " (" + wndData.Language + ")";
                        wndNode.Tag = wndData;
                        wndNode.ImageIndex = wndData.Active ? 7 : 4;
                        wndNode.SelectedImageIndex = wndData.Active ? 7 : 4;
                        wndNode.ContextMenuStrip = _tvContextMenuWindow;
                        // Server-level Close All sends this node Name, so the name is set from the
                        // window's connection name.
                        serverNode.Name = wndData.ConnectionName;
                        serverNode.Nodes.Add(wndNode);
                        foreach (var tab in wndData.Tabs.Values)
                        {
                            var tabData = new TreeNode();
                            tabData.Text = tab.Title;
                            tabData.ToolTipText = tab.Id + " - " + tab.Title + " - " + tab.IsActive;
                            tabData.Tag = tab;
                            tabData.ImageIndex = tab.IsActive ? 6 : 5;
                            tabData.SelectedImageIndex = tab.IsActive ? 6 : 5;
                            tabData.ContextMenuStrip = _tvContextMenuTab;
                            wndNode.Nodes.Add(tabData);
                        }
                    }
                }
            }
            // Expanding the whole tree after every rebuild keeps every tab visible.
            _tvShellWnds.ExpandAll();
        }

        private void OnShellWndChanged()
        {
            CreateShellWndsTree();
        }

        /// <summary>
        /// Finds the list items whose connection's landscape service GUID equals serviceId and sets
        /// the icon to 1 (Online) or 0 (Offline). Only items shown under the current filter are
        /// changed; items filtered out get their icon from their Status the next time the list is
        /// filled.
        /// </summary>
        private void OnConnectionStateChanged(string serviceId, ConnectionState state)
        {
            foreach (ListViewItem item in _lvConnections.Items)
            {
                if (item.Tag is Connection)
                {
                    var connection = item.Tag as Connection;
                    if (connection.LandscapeService.GUID == serviceId)
                    {
                        item.ImageIndex = state == ConnectionState.Online ? 1 : 0;
                    }
                }
            }
        }

        private void OnTraceChanged(string text)
        {
            // Lines are appended only while Show Trace is checked. Trace text raised while the
            // pane is hidden is dropped rather than buffered.
            if (showTraceToolStripMenuItem1.Checked && !_traceBox.IsDisposed)
            {
                var dateTime = DateTime.Now;
                // Milliseconds are not zero-padded, so 5 ms after a second shows as ".5" and not
                // ".005".
                var timestamp = dateTime.ToLongTimeString() + "." + dateTime.Millisecond;
                _traceBox.AppendText(timestamp + " [NDA] * " + text + "\n");
                // Moving the caret to the end before ScrollToCaret keeps the newest line in view.
                _traceBox.Select(_traceBox.Text.Length, 0);
                _traceBox.ScrollToCaret();
            }
        }

        /// <summary>
        /// Fills the ListView from _filteredConnections with name, system ID and type columns. Each
        /// item's Tag holds its Connection for the selection and double-click handlers.
        /// </summary>
        private void PopulateConnectionsList()
        {
            _lvConnections.Items.Clear();
            foreach (var item in _filteredConnections)
            {
                var lvItem = new ListViewItem(new[] 
                    { item.Name, item.SystemId, Enum.GetName(typeof(ConnectionType), item.Type) },
                    0
                );
                lvItem.Tag = item;
                // Status icon 1 means online and 0 means offline, the same mapping
                // OnConnectionStateChanged uses.
                lvItem.ImageIndex = item.Status.State == ConnectionState.Online ? 1 : 0;
                _lvConnections.Items.Add(lvItem);
            }
            // A width of -2 sizes the first column to its header, and -1 sizes the other columns
            // to their longest entry.
            _lvConnections.Columns[0].Width = -2;
            _lvConnections.Columns[1].Width = -1;
            _lvConnections.Columns[2].Width = -1;
        }

        /// <summary>
        /// Runs only once: after _connections is set, later calls return immediately.
        /// </summary>
        private void LoadConnections()
        {
            if (_connections != null)
            {
                return;
            }
            _connections = ControlCenter.FederatedRuntime.Connections as List<Connection>;
            _filteredConnections = new List<Connection>();
            CreateFilteredList(tbFilter.Text);
        }

        /// <summary>
        /// Launches Nwbc.exe from the agent's own startup folder with one argument. If the startup
        /// path is null, no file name is built, so the launch is traced and skipped.
        /// </summary>
        private static void StartNwbc(string argument)
        {
            var exePath = Application.StartupPath;
            var applicationName = "";
            if (exePath != null)
            {
                applicationName = System.IO.Path.Combine(exePath, "Nwbc.exe");
            }
            if (String.IsNullOrEmpty(applicationName))
            {
                Trace.Verbose("Exe path of Nwbc.exe not found. Could not use NDA doubleclick Feature.");
                return;
            }
            Trace.Verbose("Start NWBC.exe" + " from " + applicationName
                          + " with the following arguments: " + argument);
            SystemUtil.StartProcessWithoutExceptions(applicationName, new[] { argument });
        }

        private void TvShellWndsMouseClick(object sender, MouseEventArgs e)
        {
        }

        /// <summary>
        /// Passes null instead of a server name, unlike the server-level Close All.
        /// </summary>
        private void MenuItemAgentCloseAllClick(object sender, EventArgs e)
        {
            _controlCenter.SendCloseAll(null);
        }

        private void MenuItemServerCloseAllClick(object sender, EventArgs e)
        {
            // The command targets the tree's selected node rather than the node that was
            // right-clicked.
            var node = _tvShellWnds.SelectedNode;
            if (node != null)
            {
                _controlCenter.SendCloseAll(node.Name);
            }
        }

        private void MenuItemWindowActivateClick(object sender, EventArgs e)
        {
            var node = _tvShellWnds.SelectedNode;
            if (node != null && node.Tag is WndData)
            {
                var wndData = node.Tag as WndData;
                _controlCenter.SendActivateWindow(wndData.WndHandle);
            }
        }

        private void MenuItemWindowAddNewTabClick(object sender, EventArgs e)
        {
            var node = _tvShellWnds.SelectedNode;
            if (node != null && node.Tag is WndData)
            {
                var wndData = node.Tag as WndData;
                _controlCenter.SendAddNewTab(wndData.WndHandle);
            }
        }

        private void MenuItemWindowCloseClick(object sender, EventArgs e)
        {
            var node = _tvShellWnds.SelectedNode;
            if (node != null && node.Tag is WndData)
            {
                var wndData = node.Tag as WndData;
                _controlCenter.SendCloseWindow(wndData.WndHandle);
            }
        }

        /// <summary>
        /// A tab is activated by activating its owning window through the tab's window handle.
        /// </summary>
        private void MenuItemTabActivateClick(object sender, EventArgs e)
        {
            var node = _tvShellWnds.SelectedNode;
            if (node != null && node.Tag is TabData)
            {
                var tabData = node.Tag as TabData;
                _controlCenter.SendActivateWindow(tabData.WndHandle);
            }
        }

        private void MenuItemTabSelectClick(object sender, EventArgs e)
        {
            var node = _tvShellWnds.SelectedNode;
            if (node != null && node.Tag is TabData)
            {
                var tabData = node.Tag as TabData;
                _controlCenter.SendSelectTab(tabData.WndHandle, tabData.Id);
            }
        }

        private void MenuItemTabCloseClick(object sender, EventArgs e)
        {
            var node = _tvShellWnds.SelectedNode;
            if (node != null && node.Tag is TabData)
            {
                var tabData = node.Tag as TabData;
                _controlCenter.SendCloseTab(tabData.WndHandle, tabData.Id);
            }
        }

        /// <summary>
        /// MultiSelect is off, so the count is 0 or 1. When the selection is cleared, the details
        /// pane keeps its last text. LandscapeServiceSapGui services show their full landscape
        /// fields; other connections show a shorter summary.
        /// </summary>
        private void LvConnectionsSelectedIndexChanged(object sender, EventArgs e)
        {
            if (_lvConnections.SelectedItems.Count == 1)
            {
                var selectedItem = _lvConnections.SelectedItems[0];
                if (selectedItem != null && selectedItem.Tag is Connection)
                {
                    var selectedConnection = selectedItem.Tag as Connection;
                    var text = "";
                    if (selectedConnection.LandscapeService is LandscapeServiceSapGui)
                    {
                        var ls = (LandscapeServiceSapGui)selectedConnection.LandscapeService;
                        text = "LandscapeService:\n";
                        text += "\nName: " + selectedConnection.Name;
                        text += "\nDescription: " + ((LandscapeService)ls).Description;
                        text += "\nComment: " + ((LandscapeService)ls).Comment;
                        text += "\nMessageServer ID: " + ls.MsgServerID;
                        text += "\nUrl: " + selectedConnection.Url;
                        text += "\nUser: " + ls.User;
                        text += "\nClient: " + ls.Client;
                        text += "\nLanguage: " + ls.Language;
                        text += "\nType: " + Enum.GetName(typeof(ConnectionType), selectedConnection.Type);
                        text += "\nSystem ID: " + ls.SystemID;
                        text += "\nSNC Option: " + ls.SncChoice;
                        text += "\nSNC Name: " + ls.SncName;
                    }
                    else
                    {
                        text = selectedConnection.Name;
                        text += "\nUrl: " + selectedConnection.Url;
                        text += "\nType: " + Enum.GetName(typeof(ConnectionType), selectedConnection.Type);
                        text += "\nClient: " + selectedConnection.Client;
                        text += "\nLanguage: " + selectedConnection.Language;
                        text += "\nUser: " + selectedConnection.CurrentUser;
                    }
                    SetText(text);
                }
            }
        }

        /// <summary>
        /// Starts Nwbc.exe with a "/connectionname=" argument set to the URL-encoded connection
        /// name.
        /// </summary>
        private void LvConnectionsDoubleClick(object sender, EventArgs e)
        {
            if (_lvConnections.SelectedItems.Count == 1)
            {
                var selectedItem = _lvConnections.SelectedItems[0];
                if (selectedItem != null && selectedItem.Tag is Connection)
                {
                    var selectedConnection = selectedItem.Tag as Connection;
                    var param = ConvertUtils.UrlEncode(selectedConnection.Name);
                    StartNwbc("/connectionname=" + param);
                }
            }
        }

        /// <summary>
        /// Clearing before appending replaces the pane's content instead of adding to it.
        /// </summary>
        private void SetText(string text)
        {
            _outBox.Clear();
            _outBox.AppendText(text);
        }

        /// <summary>
        /// The thin strip docked at the window's left edge collapses or restores the connection
        /// list and details side, leaving the shell-window tree.
        /// </summary>
        private void Panel1Click(object sender, EventArgs e)
        {
            splitContainer1.Panel1Collapsed = !splitContainer1.Panel1Collapsed;
        }

        /// <summary>
        /// Debounces filtering. Each keystroke restarts the 800 ms timer, so typing "abc" quickly
        /// triggers one refilter, 800 ms after the "c".
        /// </summary>
        private void tbFilter_TextChanged(object sender, EventArgs e)
		{
			timer.Stop();
			timer.Enabled = true;
			timer.Start();
		}

		/// <summary>
		/// Stops the timer so the refilter runs once per pause in typing, then rebuilds both the
		/// filtered list and the ListView from the current filter text.
		/// </summary>
		private void timer_Tick(object sender, EventArgs e)
		{
			timer.Stop();
			timer.Enabled = false;
			
			CreateFilteredList(tbFilter.Text);
			PopulateConnectionsList();
		}

        # endregion Private Methods

        /// <summary>
        /// CheckOnClick flips the item's Checked state on each click. The trace pane is shown while
        /// it is checked, and the same flag gates OnTraceChanged.
        /// </summary>
        private void showTraceToolStripMenuItem1_Click(object sender, EventArgs e)
        {
            var item = sender as ToolStripMenuItem;
            mainSplitContainer.Panel2Collapsed = !item.Checked;
        }

    }
}
