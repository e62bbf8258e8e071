using System;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    /// <summary>
    /// Converter that strips values of leading and trailing whitespace, using <see cref="string.Trim()"/>. 
    /// Use for non-editable controls.
    /// </summary>
    class TrimConverter : IValueConverter
    {
        /// <summary>
        /// Both directions trim, so edits are trimmed before they reach the source.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return TrimValue(value);
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return TrimValue(value);
        }

        /// <summary>
        /// Null becomes an empty string; a non-string value throws InvalidCastException.
        /// </summary>
        private static string TrimValue(object value)
        {
            if (value == null)
            {
                return String.Empty;
            }
            string s = (string)value;
            return s.Trim();
        }
    }
}
