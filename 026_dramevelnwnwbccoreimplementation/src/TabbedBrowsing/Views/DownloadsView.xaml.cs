/*
 * Code-behind for the downloads panel, where each handler reads the clicked element's DataContext
 * and acts on it. The close button asks the DownloadsViewModel to collapse the panel. Down or
 * Space on a menu item opens its submenu. A mouse click on a download's Border, or Return on its
 * TabItem, starts the downloaded file, but only for downloads that are complete and whose file
 * still exists.
 */
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels;
using dramevel.nw.nwbc.uiutil.api;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Models;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Views
{
    /// <summary>
    /// Interaction logic for DownloadsView.xaml
    /// </summary>
    public partial class DownloadsView : System.Windows.Controls.UserControl
    {
        public DownloadsView()
        {
            InitializeComponent();
        }

        private void CollapseDownloadPanel()
        {
            // If the DataContext is missing or of another type, the as-cast yields null and
            // collapsing silently does nothing.
            var dlmodel = this.DataContext as DownloadsViewModel;
            dlmodel?.CollapseDownloadsPanel();
        }

        private void CloseButton_OnClick(object sender, RoutedEventArgs e)
        {
            CollapseDownloadPanel();
        }        

        private void _menuItself_OnPreviewKeyDown(object sender, KeyEventArgs e)
        {
            // A sender that isn't a MenuItem leaves menu null, so the key passes through
            // unhandled.
            MenuItem menu = sender as MenuItem;
            if (e.Key == Key.Down || e.Key == Key.Space)
            {
                // Open context menu on down or space key - See MenuItem style template in downloads view.
                if (menu != null && !menu.IsSubmenuOpen)
                {
                    // Opening the submenu and moving focus are handed to UI.Thread.BeginRun as a
                    // delegate rather than done inside this handler, while the key is marked
                    // handled right away.
                    UI.Thread.BeginRun(new Task(
                        delegate (TaskState state, object[] param)
                        {
                            menu.IsSubmenuOpen = true;

                            // HasItems guards the Items[0] access; a first item that isn't a
                            // MenuItem gives null and no focus change.
                            if (menu.HasItems)
                            {
                                // Focus first menu item inside list
                                (menu.Items[0] as MenuItem)?.Focus();
                            }

                        }), 10, "Delay open menu");


                    // Mark the key as handeld
                    e.Handled = true;                    
                }            
            }
        }

        /// <summary>
        /// Both checks matter: an incomplete download or a deleted file is ignored. Failures are
        /// reported through SystemUtil's error-dialog variant.
        /// </summary>
        private void DownloadItemBorder_OnMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            var border = sender as Border;
            if (border != null)
            {
                var model = border.DataContext as DownloadItemModel;
                if (model != null && model._downloadItem.IsComplete && File.Exists(model._downloadItem.FullPath))
                {
                    SystemUtil.StartProcessWithErrorDialog(model._downloadItem.FullPath);
                }
            }
        }

        /// <summary>
        /// Keyboard counterpart of the border click, reacting only to Return on a TabItem; it
        /// launches through StartProcessWithoutExceptions instead of the error-dialog variant.
        /// </summary>
        private void EventSetter_OnHandler(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                var item = sender as TabItem;
                if (item != null)
                {
                    var downloadItem = item.DataContext as DownloadItemModel;
                    if (downloadItem != null && downloadItem._downloadItem.IsComplete && File.Exists(downloadItem._downloadItem.FullPath))
                    {
                        SystemUtil.StartProcessWithoutExceptions(downloadItem._downloadItem.FullPath);
                    }
                }
            }
        }

        
    }
}
