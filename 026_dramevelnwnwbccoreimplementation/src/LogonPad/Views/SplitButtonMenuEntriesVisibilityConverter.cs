/*
 * Decides whether split-button menu entries are shown, using the context-menu-open flag in
 * values[0] and the item in values[1].
 */
using System;
using System.Windows;
using System.Windows.Data;

using dramevel.nw.nwbc.config.ServiceLandscape;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.Views
{
    internal class SplitButtonMenuEntriesVisibilityConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Returns Collapsed when either input is unset. Otherwise the entries are Visible
            // while the menu is closed, and while it is open only when values[1] is not a
            // Workspace; an open menu over a Workspace collapses them.
            if (values[0] != DependencyProperty.UnsetValue && values[1] != DependencyProperty.UnsetValue)
            {
                bool isContextMenuOpen = (bool)values[0];
                Workspace ws = values[1] as Workspace;
                if (!isContextMenuOpen)
                {
                    return Visibility.Visible;
                }
                else
                {
                    if (ws == null)
                    {
                        return Visibility.Visible;
                    }
                }
            }
            return Visibility.Collapsed;
        }

        public object[] ConvertBack(object value, System.Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new System.NotImplementedException();
        }
    }
}
