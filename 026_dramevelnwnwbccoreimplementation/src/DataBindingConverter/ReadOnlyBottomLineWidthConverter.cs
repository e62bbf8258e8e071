/*
 * Derives a bottom-line width from a bound width. Null, unset or NaN input counts as 0. Six is
 * then subtracted, and a result not divisible by 3 gets 1 added.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    internal class ReadOnlyBottomLineWidthConverter : IValueConverter
    {
        #region IValueConverter Members

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            double width = 0.0;
            if (value != DependencyProperty.UnsetValue && value != null && !double.IsNaN((double)value))
                width = (double)value;
            // A width of 100 gives 94, and 94 % 3 is 1, so the result is 95. An input of 0 gives
            // -6, which is divisible by 3 and is returned unchanged.
            double safeWidth = width - 6;
            safeWidth = (safeWidth % 3 != 0) ? safeWidth + 1 : safeWidth;
            return safeWidth;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }

        #endregion
    }
}
