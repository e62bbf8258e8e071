/*
 * Turns a column index into a header margin, with a different layout when the HTML-mode theme is
 * active.
 */
using System;
using System.Windows;
using System.Windows.Data;

using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.Views
{
    internal class ColumnIndexToMarginConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value != null && value != DependencyProperty.UnsetValue && value is int)
            {
                // Unlike the border converter, the custom theme's base theme counts here only
                // while the custom theme is the current theme.
                bool HtmlModeTheme = ThemeManager.CurrentInstance.CurrentTheme.ThemeId.Equals(NwbcThemeID.IDHtmlMode) ||
                    ThemeManager.CurrentInstance.IsCustomThemeTheCurrentTheme && (ThemeManager.CurrentInstance.CustomTheme.BaseTheme != null && ThemeManager.CurrentInstance.CustomTheme.BaseTheme.ThemeId.Equals(NwbcThemeID.IDHtmlMode));

                int columnId = (int)value;
                int ffsm;
                // An integer parameter sets the left margin directly and replaces the index-based
                // margins below. Column 0 outside HTML mode gets 6 more, so a parameter of "10"
                // gives 16 there and 10 everywhere else.
                if (int.TryParse(parameter as string, out ffsm))
                {
                    if (columnId == 0 && !HtmlModeTheme)
                    {
                        return new Thickness(ffsm + 6, 0, 0, 0);
                    }
                    else
                    {
                        return new Thickness(ffsm, 0, 0, 0);
                    }
                }

                // Without a numeric parameter, the right margins are negative: -4 for most columns
                // and -9 for the last column in SystemSelectorTableColumnNames. Column 0 also gets
                // a 12 left margin unless HTML mode is active.
                if (columnId == 0)
                {
                    return HtmlModeTheme ? new Thickness(0, 0, -4, 0) : new Thickness(12, 0, -4, 0);
                }
                else
                {
                    return columnId == SystemSelectionScreen.SystemSelectorTableColumnNames.Count - 1 ? new Thickness(0, 0, -9, 0) : new Thickness(0, 0, -4, 0);
                }
            }
            return null;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new System.NotImplementedException();
        }
    }
}
