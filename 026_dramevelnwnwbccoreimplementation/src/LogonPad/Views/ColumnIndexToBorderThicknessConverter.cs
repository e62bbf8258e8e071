/*
 * Gives a grid column its border thickness from the column index, drawing a left edge only on the
 * first column and only when the HTML-mode theme is not in use.
 */
using System;
using System.Windows;
using System.Windows.Data;

using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.Views
{
    internal class ColumnIndexToBorderThicknessConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // HTML mode counts when either the current theme or the custom theme's base theme has
            // the HTML-mode id. Null, unset or non-integer input returns null.
            if (value != null && value != DependencyProperty.UnsetValue && value is int)
            {
                bool HtmlModeTheme = ThemeManager.CurrentInstance.CurrentTheme.ThemeId.Equals(NwbcThemeID.IDHtmlMode) || (ThemeManager.CurrentInstance.CustomTheme.BaseTheme != null && ThemeManager.CurrentInstance.CustomTheme.BaseTheme.ThemeId.Equals(NwbcThemeID.IDHtmlMode));

                int columnId = (int)value;
                if (columnId == 0 && !HtmlModeTheme)
                {
                    // Column 0 outside HTML mode gets a 1 left and a 1 right border. Every other
                    // column, and column 0 in HTML mode, gets only the 1 right border.
                    return new Thickness(1, 0, 1, 0);
                }
                else
                {
                    return new Thickness(0, 0, 1, 0);
                }
            }
            return null;
        }

        /// <summary>
        /// Supports only one-way binding.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new System.NotImplementedException();
        }
    }
}
