/*
 * Returns a status bar row height of 2 when high contrast is active, either directly or as the
 * base of the current custom theme, and 1 otherwise. The bound values are ignored and only
 * ThemeManager state counts, so the result changes only when a binding re-evaluates.
 */
using System;
using System.Windows;
using System.Windows.Data;

using dramevel.nw.nwbc;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.uiutil.implementation;


namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    class ThemeToStatusBarContainerVisibilityConverter: IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // && binds tighter than || below, so the base-theme checks apply only when the custom
            // theme is current.
            int tempRowHeight = 1;

            // If the theme is "High Contrast Black" or the custom theme base theme is "High Contrast Black",
            // the big status bar height is used
            if (ThemeManager.CurrentInstance.CurrentTheme.ThemeId.Equals(NwbcThemeID.HIGH_CONTRAST_THEME_ID)
               || ThemeManager.CurrentInstance.IsCustomThemeTheCurrentTheme
               && ThemeManager.CurrentInstance.CustomTheme.BaseTheme != null
               && ThemeManager.CurrentInstance.CustomTheme.BaseTheme.ThemeId.Equals(NwbcThemeID.HIGH_CONTRAST_THEME_ID))
            {
                tempRowHeight = 2;
            }

            return tempRowHeight;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
