/*
 * Decides whether a tab's close button shows, from three bound values: an enable flag, the tab's
 * model and whether the tab is selected. Tabs whose node has the GUI_SCRIPT_METADATA canvas type
 * follow theme and configuration rules. Other enabled tabs always show the button.
 */
using System;
using System.Windows;
using System.Windows.Data;

using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.config;


namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    class CanvasTypeToVisibilityConverter  : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Any unset binding source collapses the button, so it stays hidden until all three
            // values resolve.
            if( values[0] != DependencyProperty.UnsetValue &&
                values[1] != DependencyProperty.UnsetValue &&
                values[2] != DependencyProperty.UnsetValue)
            {
                if (!( bool) values[0]) // value indicates if close tab button should be visible at all
                    return Visibility.Collapsed;

                TabModel tabModel = (TabModel) values[1];

                // A null tab model skips the special rules, and the button shows.
                if (tabModel != null && (int) tabModel.NavigationContext.Node.CanvAppType == (int) CanvasAppType.GUI_SCRIPT_METADATA)
                {
                    bool isSelectedTab = (bool)values[2];

                    // Both options default to false when not configured.
                    bool showCloseTabIconAlways = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.SHOW_CLOSE_TAB_ICON_ALWAYS, false);
                    bool showCloseTabIconOnMouseHover = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.SHOW_CLOSE_TAB_ICON_MOUSE_HOVER, false);
                    
                    // high-contrast theme: close button always visible
                    if (ThemeManager.CurrentInstance.CurrentTheme.ThemeId.Equals(NwbcThemeID.HIGH_CONTRAST_THEME_ID)
                        || ThemeManager.CurrentInstance.IsCustomThemeTheCurrentTheme 
                        && ThemeManager.CurrentInstance.CustomTheme.BaseTheme != null 
                        && ThemeManager.CurrentInstance.CustomTheme.BaseTheme.ThemeId.Equals(NwbcThemeID.HIGH_CONTRAST_THEME_ID))
                        return Visibility.Visible;

                    // This is checked only after the high-contrast case, so that theme keeps the
                    // button on every tab even when this option is set.
                    if (showCloseTabIconAlways) // parameterized: icon visible on the selected tab
                        return isSelectedTab ? Visibility.Visible : Visibility.Collapsed;

                    // Blue Crystal theme: close button visible only on active tab
                    if (ThemeManager.CurrentInstance.CurrentTheme.ThemeId.Equals(ThemeManager.ThemeBlueCrystal))
                    {
                        // In Blue Crystal, the hover option lets only the selected tab show the
                        // button; without it, no tab does.
                        if (showCloseTabIconOnMouseHover) //parameterized for icon visible only on active tab
                            return isSelectedTab ? Visibility.Visible : Visibility.Collapsed;
                        else
                            return Visibility.Collapsed;
                    }

                    // Any other theme with the always option off hides the button on these tabs.
                    return Visibility.Collapsed;
                }

                return Visibility.Visible;
            }

            return Visibility.Collapsed;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            // Only the forward direction is supported.
            throw new NotSupportedException();
        }
    }
}
