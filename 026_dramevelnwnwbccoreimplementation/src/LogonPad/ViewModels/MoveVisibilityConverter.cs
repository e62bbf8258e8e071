/*
 * Computes the Move button's visibility from a multi-binding. The button is collapsed at root
 * level and collapsed when the selected node is a Workspace; otherwise it is visible, including
 * when nothing is selected.
 */
using dramevel.nw.nwbc.config.ServiceLandscape;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.ViewModels
{
    class MoveVisibilityConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            // An unset binding value (DependencyProperty.UnsetValue) counts as false, so an
            // unresolved root flag leaves the button visible unless a Workspace is selected.
            bool isAtRootLevel = values[0] != DependencyProperty.UnsetValue && (bool)values[0];
            WorkspaceNode selectedWorkspace = values[1] as WorkspaceNode;
            bool isSelectionGoup = values[2] != DependencyProperty.UnsetValue && (bool)values[2];

            if (!isAtRootLevel)
            {
                if (selectedWorkspace != null && selectedWorkspace is Workspace)
                {
                    return Visibility.Collapsed;  //the Move button is not displayed for workspaces
                }
                else
                    return Visibility.Visible;
            }
            else
            {
                return Visibility.Collapsed;
            }
        }

        public object[] ConvertBack(
            object value,
            Type[] targetTypes,
            object parameter,
            CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
