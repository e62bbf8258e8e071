/*
 * Converts a column width from a WPF multi-binding into its distance from 310, so a bound maximum
 * width shrinks as the name column grows toward 310. Converting back is not supported.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Globalization;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels
{
    class ColumnMaxWidthConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            double nameColumnWith = (double) values[0];
            // Only values[0] is read, unboxed as a double. For example, 200 gives 110 and 400
            // gives 90; the absolute value keeps the result non-negative.
            return System.Math.Abs(nameColumnWith - 310);
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
