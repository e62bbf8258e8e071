using System.Windows;
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels;
using dramevel.nw.nwbc.core.implementation.ui.controls;
using dramevel.nw.nwbc.uiutil.api;
using WinFormsControl = System.Windows.Forms.Control;
using Keys = System.Windows.Forms.Keys;


namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Views
{
    /// <summary>
    /// View for a FindViewModel
    /// </summary>
    public partial class FindView
    {
        /// <summary>
        /// constructor
        /// </summary>
        public FindView()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Event handler for the keydown event of the finder textbox
        /// - if escape is pressed the find window close
        /// - if return is pressed a findplus is triggered
        /// </summary>
        private void FinderTextBox_OnKeyDown(object sender, KeyEventArgs e)
        {
            // Escape closes the bar whatever the text holds.
            if (e.Key == Key.Escape)
            {
                this.CollapseFindPanel();
            }
            else if (e.Key == Key.Return && (WinFormsControl.ModifierKeys & Keys.Shift) == Keys.Shift)
            {
                // An empty search term triggers no find in either direction.
                if (this.FinderTextBox.Text != "")
                {
                    if (this.DataContext is FindViewModel findViewModel) findViewModel.TriggerFind(false);
                }
            }
            else if (e.Key == Key.Return && this.FinderTextBox.Text != "")
            {
                if (this.DataContext is FindViewModel findViewModel) findViewModel.TriggerFind(true);
            }
        }

        private void CollapseFindPanel()
        {
            if (this.DataContext is FindViewModel findViewModel) findViewModel.CollapseFindPanel();
        }

        /// <summary>
        /// Event handler for the click event of the close button
        /// </summary>
        private void CloseButton_OnClick(object sender, RoutedEventArgs e)
        {
            this.CollapseFindPanel();
        }


        /// <summary>
        /// Opens the settings menu when down or space is pressed on the menu button.
        /// </summary>
        private void _menuItself_OnPreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Down || e.Key == Key.Space)
            {
                if (!_menu.IsSubmenuOpen)
                {
                    // Opening is deferred by 10 through UI.Thread.BeginRun so this key press
                    // finishes its own handling before the submenu opens and focus moves to the
                    // first option.
                    UI.Thread.BeginRun(delegate(TaskState state, object[] args)
                    {
                        _menu.IsSubmenuOpen = true;

                        // With no items there is nothing to focus; the submenu is still opened.
                        if (_menu.HasItems)
                        {
                            (_menu.Items[0] as System.Windows.Controls.MenuItem)?.Focus();
                        }
                        return;
                    }, 10, "Delay open menu");
                }
            }
        }

        /// <summary>
        /// Closes the settings menu after click on sub menu button.
        /// </summary>
        private void Option_OnClick(object sender, RoutedEventArgs e)
        {
            // Closing is deferred so the clicked item's IsCheckable toggle is applied before the
            // submenu goes away.
            UI.Thread.BeginRun(delegate(TaskState state, object[] args)
            {
                _menu.IsSubmenuOpen = false;
                return;
            }, 10, "Delay close menu");
            // Marked handled so the click does not bubble further up the menu.
            e.Handled = true;
        }

        /// <summary>
        /// Toggles the option and closes the settings menu when space key is pressed on a submenu.
        ///
        /// Pressing the space key while a submenu option is focused should check/uncheck the option 
        /// instead of refreshing the search.
        /// </summary>
        private void OptionSelected_OnPreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Space)
            {
                // The toggle is deferred, so the menu item's own Space handling runs first; the
                // delegate then flips IsChecked and closes the submenu.
                UI.Thread.BeginRun(delegate(TaskState state, object[] args)
                {
                    (sender as System.Windows.Controls.MenuItem).IsChecked = !(sender as System.Windows.Controls.MenuItem).IsChecked;
                    _menu.IsSubmenuOpen = false;
                    return;
                }, 10, "Delay close menu");
            }
        }
        
        /// <summary>
        /// Refreshes the search when entering the textbox with "existing" search text.
        /// </summary>
        private void FinderTextBox_OnGotFocus(object sender, RoutedEventArgs e)
        {
            if (FinderTextBox.Text != "")
            {
                // A search is only restarted when CurrentPosition is below 2; past that,
                // refocusing keeps the user's place in the matches.
                if(this.DataContext is FindViewModel findViewModel && findViewModel.CurrentPosition < 2)
                {
                    // The running find is stopped before a new forward find starts from scratch.
                    findViewModel.StopFind();
                    findViewModel.TriggerFind(true);
                }
            }
        }
    }
}
