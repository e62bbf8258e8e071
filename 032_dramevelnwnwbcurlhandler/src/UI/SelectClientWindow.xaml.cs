/*
 * Lets the user choose which installed client to launch. The constructor sets the translated title
 * and button text, wires up the events, and adds one list item per installed client, with the
 * InstalledClient kept in the item's Tag. Items are added only when there is more than one client.
 * The OK button or a double-click stores the chosen folder in InstallationFolder and closes the
 * window; the opener reads that value in its Closed handler.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using dramevel.nw.nwbc.urlhandler.Implementation;
using dramevel.nw.nwbc.urlhandler.Util;
using dramevel.nw.nwbc.util.info;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.urlhandler.UI
{
    /// <summary>
    /// Interaction logic for SelectClientWindow.xaml
    /// </summary>
    public partial class SelectClientWindow
    {
        /// <summary>
        /// Stays null if the window is closed without a choice, which tells the opener not to
        /// launch anything.
        /// </summary>
        public string InstallationFolder { get; private set; }

        public SelectClientWindow(HandlerType type)
        {
            InitializeComponent();
            Title = Translation.Get(NwbcTextID.SH_SELECT_NWBC_VERSION);
            _okButton.Content = Translation.Get(NwbcTextID.SH_OK_BUTTON);

            _listView.SelectionChanged += OnSelectionChanged;
            _okButton.Click += OnOkButtonClick;

            InitListView(type);
        }

        private void InitListView(HandlerType type)
        {
            var list = InstalledClient.GetInstalledClients(type);
            if (list.Count > 1)
            {
                foreach (var client in list)
                {
                    int version = client.VersionNumber;
                    var clientName = "NetWeaver Business Client ";
                    // Major version 6 or higher gets the newer product label; for example, "7.70"
                    // gives 7, so the item reads "SAP Business Client 7.70", while "DEV" gives 0
                    // and keeps the older label.
                    if (version >= 6)
                    {
                        clientName = "SAP Business Client ";
                    }
                    var item = new ListViewItem {Content = clientName + client.Version, Tag = client};
                    // A double-click picks the item at once, without the OK button.
                    item.MouseDoubleClick += OnMouseDoubleClick;
                    _listView.Items.Add(item);
                }
            }
        }

        private void OnOkButtonClick(object sender, RoutedEventArgs e)
        {
            e.Handled = true;
            var lbItem = (ListViewItem)_listView.SelectedItem;
            var client = (InstalledClient)lbItem.Tag;
            // Debug builds point at the running application's base directory instead of the
            // selected client's folder.
            if (BasicSystemInformation.IsDebugBuild)
            {
                string runtimeWorkDir = AppDomain.CurrentDomain.BaseDirectory;
                InstallationFolder = runtimeWorkDir;
            }
            else
            {
                InstallationFolder = client.InstallationFolder;
            }

            Close();
        }

        private void OnSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // OK is enabled only while an item is selected.
            _okButton.IsEnabled = ((ListView) sender).SelectedItem != null;
        }

        private void OnMouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            e.Handled = true;
            var client = (InstalledClient)((ListViewItem) sender).Tag;
            // The double-click path always takes the client's own folder, even in debug builds,
            // unlike the OK path.
            InstallationFolder = client.InstallationFolder;
            Close();
        }
    }
}
