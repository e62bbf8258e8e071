using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.ViewModels
{
    /// <summary>
    ///     This converter binds 4 properties of the TreeViewItem model
    ///     to the visibility of the Delete command of the WorkspaceNode;
    ///     the following is the behavior expected by the UI when in edit mode,
    ///     i.e. "Edit Landscape" is checked, for the Delete command:
    ///     - Multiple items selected     -> Invisible
    ///     - Only one Favorites selected -> Invisible
    ///     - Workspace selected          -> Visible
    ///     - Workspace has Items or Nodes -> Invisible
    ///     - Workspace empty             -> Visible
    ///     - Folder selected             -> Visible
    ///     - Folder has Items or Nodes   -> Invisible
    ///     - Folder empty                -> Visible
    /// </summary>
    class DeleteVisibilityConverter : IMultiValueConverter
    {
        public Object Convert(Object[] values, Type targetType, Object parameter, CultureInfo culture)
        {
            // Bindings that have not resolved yet deliver UnsetValue, and casting that to bool
            // would throw. An unresolved flag therefore counts as false.
            var multiSelect = (values[0] != DependencyProperty.UnsetValue) && ((bool)values[0]);
            var workspaceNode = values[1] as WorkspaceNode;
            var onlyOneFavoriteSelected = (values[2] != DependencyProperty.UnsetValue) && ((bool)values[2]);
            var favoriteFolderId = values[3];

            // Checked first, so multi-selection hides Delete whatever the node holds.
            if (multiSelect)
                return Visibility.Collapsed;

            // A null or non-WorkspaceNode value has no content to check, so Delete stays visible.
            if (workspaceNode == null)
                return Visibility.Visible;

            // Any child item or node hides Delete, so only empty entries can be removed. A single
            // selected favourite hides it as well.
            if ((workspaceNode.Items.IsAny() || workspaceNode.Nodes.IsAny()) || onlyOneFavoriteSelected)
            {
                return Visibility.Collapsed;
            }

            return Visibility.Visible;
        }

        public Object[] ConvertBack(Object value, Type[] targetTypes, Object parameter,
            CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
