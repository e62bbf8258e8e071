/*
 * Negates a bound boolean both ways via one static helper, so ConvertBack restores the source
 * value.
 */
using System;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    class BoolInvertedConverter : IValueConverter
    {
        private static bool Convert(object value)
        {
            // A null or non-bool value makes this cast throw; nothing here catches it.
            bool b = (bool)value;
            return !b;
        }
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return Convert(value);
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return Convert(value);
        }
    }
}
