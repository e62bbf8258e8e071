/*
 * Picks one of three bound values for a column header from the index in values[0]: values[1] for
 * the first column, values[3] for the last column, and values[2] for the rest.
 */
using System;
using System.Windows;
using System.Windows.Data;

using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.Views
{
    internal class ColumnIndexToHeaderStyleConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Needs exactly four values; any other count, or an unset index, returns null.
            if (values != null && values.Length == 4 && values[0] != DependencyProperty.UnsetValue)
            {
                int columnId = (int)values[0];
                if (columnId == 0)
                {
                    return values[1];
                }
                else
                {
                    // The last index comes from
                    // SystemSelectionScreen.SystemSelectorTableColumnNames. With three names,
                    // index 2 gets values[3] and index 1 gets values[2].
                    return columnId == SystemSelectionScreen.SystemSelectorTableColumnNames.Count - 1 ? values[3] : values[2];
                }
            }
            return null;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new System.NotImplementedException();
        }
    }
}
