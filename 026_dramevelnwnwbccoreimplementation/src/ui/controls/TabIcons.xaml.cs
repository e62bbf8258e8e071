using System;
using System.Windows;
using System.Windows.Controls;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.httpruntime.util;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Interaction logic for TabIcons.xaml
    /// </summary>
    public partial class TabIcons : UserControl
    {
        private readonly TabModel _selectedTab;
        private TabIcon _selectedIcon;

        /// <summary>
        /// Initializes a new instance of the <see cref="TabIcons"/> class.
        /// </summary>
        /// <param name="selectedTab">The selected tab.</param>
        public TabIcons(TabModel selectedTab)
        {
            _selectedTab = selectedTab;

            InitializeComponent();

            // Passes false, so only the field is set; the ListBox selection is left untouched
            // here.
            PreselectTabIconInPopup(false);
        }


        /// <summary>
        /// Preselects the tab icon in popup.
        /// </summary>
        /// <param name="refreshNeeded"> </param>
        internal void PreselectTabIconInPopup(bool refreshNeeded)
        {
            // return if we don't have a selected tab
            if(_selectedTab == null)
            {
                return;
            }

            string selectedIconKey = _selectedTab.IconName;

            // Tab names carry a 16x16 size tag and list names a 48x48 tag; both are stripped so
            // base names can match, e.g. "home16x16" and "home48x48" both become "home".
            selectedIconKey = String.IsNullOrEmpty(selectedIconKey) ? null : selectedIconKey.Replace("16x16", "").ToLower();

            // return if it is not possible to determine the icon name
            if (selectedIconKey == null)
            {
                return;
            }

            ItemCollection items = _selectionBox.Items;

            // No break: if several items match, the last one becomes the selected icon.
            foreach (object item in items)
            {
                string iconKey = ((TabIcon)item).IconName;
                iconKey = String.IsNullOrEmpty(iconKey) ? null : iconKey.Replace("48x48", "");

                if (iconKey != null && iconKey.Equals(selectedIconKey))
                {
                    _selectedIcon = item as TabIcon;
                }
            }

            // refresh selected item in UI
            if (refreshNeeded && _selectionBox != null && _selectedIcon != null)
            {
                _selectionBox.SelectedItem = _selectedIcon;
            }
        }


        private void OnIconClick(object sender, RoutedEventArgs e)
        {
            try
            {
                // Null when DeselectAll clears the selection, which also raises SelectionChanged;
                // nothing is changed then.
                if (((ListBox)sender).SelectedValue != null)
                {
                    string iconKey = ((TabIcon)((ListBox)sender).SelectedValue).IconName;

                    // switch from 48x48 (highest resolution from the icon xml) to 24x24 (display resolution)
                    iconKey = iconKey.Replace("48x48", "");


                    Node node = _selectedTab.NavigationContext.Node;

                    // The key may be rewritten through ref; an icon URI is added only when none
                    // with this key exists yet.
                    if(HttpRuntimeUtil.TryToGetCorrespondingIconKeyLocally(ref iconKey)
                        && !node.IconUris.ContainsIconUrisThisUrl(NodeIconType.APPLICATION, iconKey))
                    {
                        node.IconUris.AddOrReplaceIconUri(new NodeIconUri(iconKey, NodeIconType.APPLICATION));
                    }

                    // inform the tab that the path has been changed
                    _selectedTab.RefreshPropery("IconPath");
                }
            }
            catch (Exception ex)
            {
                // Logged and swallowed, so the exception never leaves the event handler.
                Log.LogException(ex, " Not possible to set selected icon to tab");
            }
        }

        /// <summary>
        /// Disselect All selected Icons in Icon Popup
        /// </summary>
        internal void DeselectAll()
        {
            if (_selectionBox != null && _selectionBox.SelectedItem != null)
            {
                _selectionBox.SelectedItem = null;
                _selectedIcon = null;
                // Redraws the list after both the UI selection and the field are cleared.
                _selectionBox.Items.Refresh();
            }
        }
        
        /// <summary>
        /// Current selected icon 
        /// </summary>
        public TabIcon SelectedIcon
        {
            get { return _selectedIcon; }
            // Setting this does not change the ListBox selection.
            set { _selectedIcon = value; }
        }
    }
}
