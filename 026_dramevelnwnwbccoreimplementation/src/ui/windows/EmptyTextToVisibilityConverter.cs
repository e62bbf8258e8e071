/*
 * Maps a bound value to a WPF Visibility: a null or empty string, or any value that is not a
 * string (the `as` cast yields null), becomes Collapsed, and every other string Visible.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.ui.windows
{
    internal class EmptyTextToVisibilityConverter : IValueConverter
    {
        #region IValueConverter Members

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            string text = value as string;
            if (string.IsNullOrEmpty(text))
            {
                return Visibility.Collapsed;
            }
            return Visibility.Visible;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return value;
        }

        #endregion
    }
}
