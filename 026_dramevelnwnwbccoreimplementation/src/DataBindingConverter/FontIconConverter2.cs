using System;
using System.Globalization;
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    /// <summary>
    /// Converter from decimal value to character for FontIcon.
    /// </summary>
    public class FontIconConverter2 : ValueConverter<int,string>
    {
        /// <summary>
        /// Turns a Unicode code point into its string, which is two UTF-16 chars above the BMP. A
        /// value outside the valid range or in the surrogate range throws.
        /// </summary>
        protected override string Convert(int value, object parameter, CultureInfo culture)
        {
            var decimalValue = System.Convert.ToInt32(value);
            return char.ConvertFromUtf32(decimalValue);
        }
    }
}
