/*
 * Selects the restore, maximize, minimize or close button style for a window from a bound window
 * and a state token, looking up the Style in that window's resources. The variant whose name ends
 * in 2 is used for a ShellWindow when RunsQuartzTheme is true, or when the compact header is on
 * while RunsCorbuDark is true.
 */
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.uiutil.implementation;
using System;
using System.Windows;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    class WindowTypeToHeaderButtonStyleConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            Style windowStateStyle = null;
            // Both values must be set. Otherwise the result is null, as it also is for a
            // non-Window value or an unknown token.
            if (values[0] != DependencyProperty.UnsetValue && values[1] != DependencyProperty.UnsetValue)
            {
                // The token is compared as text, so any value whose ToString gives one of the four
                // case names below works.
                var windowState = values[1].ToString();
                var bShowingMouseOver = false;

                // Only a ShellWindow can turn this flag on, and only when its compact header is on
                // while RunsCorbuDark is true.
                if (values[0] is ShellWindow shellWindow)
                    bShowingMouseOver = shellWindow.IsCompactStyleHeaderOn && ThemeManager.CurrentInstance.RunsCorbuDark;

                if (values[0] is Window thisWindow)
                {
                    switch (windowState)
                    {
                        case "_imRestore":
                            // Because && binds tighter than ||, this reads as (ShellWindow and
                            // RunsQuartzTheme) or the flag above. A missing resource, or one that
                            // is not a Style, gives null.
                            windowStateStyle = values[0] is ShellWindow && ThemeManager.CurrentInstance.RunsQuartzTheme || bShowingMouseOver ?
                                thisWindow.TryFindResource("shellWindowRestoreButtonStyle2") as Style : thisWindow.TryFindResource("shellWindowRestoreButtonStyle") as Style;
                            break;
                        case "_imMax":
                            windowStateStyle = values[0] is ShellWindow && ThemeManager.CurrentInstance.RunsQuartzTheme || bShowingMouseOver ?
                                thisWindow.TryFindResource("shellWindowMaximizeButtonStyle2") as Style : thisWindow.TryFindResource("shellWindowMaximizeButtonStyle") as Style;
                            break;

                        case "_imMin":
                            windowStateStyle = values[0] is ShellWindow && ThemeManager.CurrentInstance.RunsQuartzTheme || bShowingMouseOver ?
                                thisWindow.TryFindResource("shellWindowMinimizedButtonStyle2") as Style : thisWindow.TryFindResource("shellWindowMinimizedButtonStyle") as Style;
                            break;
                        case "_imClose":
                            windowStateStyle = values[0] is ShellWindow && ThemeManager.CurrentInstance.RunsQuartzTheme || bShowingMouseOver ?
                                thisWindow.TryFindResource("shellWindowCloseButtonStyle2") as Style : thisWindow.TryFindResource("shellWindowCloseButtonStyle") as Style;
                            break;
                    }
                }
            }
            return windowStateStyle;
        }
        public object[] ConvertBack(object value, Type[] targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
