/*
 * Computes a maximum width for the tab panel from nine bound layout values. The centralised-tabs
 * flag and the switch-button flag choose one of four formulas, and 5000 is returned when any input
 * is unset.
 */
using dramevel.nw.nwbc.uiutil.implementation;
using System;
using System.Windows;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    public class TabPanelMaxWidthConverter : IMultiValueConverter
    {

        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {

            // All nine values must be set before they are unboxed. values[3] must be a
            // FrameworkElement, because its ActualWidth and horizontal margins are subtracted in
            // the centralised cases.
            if ((values[0] != DependencyProperty.UnsetValue) &&
                (values[1] != DependencyProperty.UnsetValue) &&
                (values[2] != DependencyProperty.UnsetValue) &&
                (values[3] != DependencyProperty.UnsetValue) &&
                (values[4] != DependencyProperty.UnsetValue) &&
                (values[5] != DependencyProperty.UnsetValue) &&
                (values[6] != DependencyProperty.UnsetValue) &&
                (values[7] != DependencyProperty.UnsetValue) &&
                (values[8] != DependencyProperty.UnsetValue))
            {


                var themeBasedoffsetLeft = (double)values[0];
                var shellButtonWidth = (double)values[1];
                var themeBasedoffsetRight = (double)values[2];
                var tabPanelButtonPanel = (FrameworkElement)values[3];
                var shellPanelWidth = (double)values[4];
                var shellPanelMarginRight = (double)values[5];
                var centralisedTabs = (bool)values[6];
                var switchButtonVisible = (bool)values[7];
                var mainWindowWidth = (double)values[8];

                // The shell button width counts only when IsBelizeTheCurrentTheme or
                // IsQuartzTheCurrentTheme is true; any other theme treats it as zero.
                if (!ThemeManager.CurrentInstance.IsBelizeTheCurrentTheme() && !ThemeManager.CurrentInstance.IsQuartzTheCurrentTheme())
                {
                    shellButtonWidth = 0.0;
                }

                // Example: a left offset of 800, a shell button of 40, a button panel 100 wide
                // with margins of 5 and 5, and a right shell margin of 10 give 800 - 40 - 100 - 5
                // - 5 - 10 - 20 = 620.
                if (centralisedTabs && switchButtonVisible)
                {
                    return themeBasedoffsetLeft - shellButtonWidth - tabPanelButtonPanel.ActualWidth - tabPanelButtonPanel.Margin.Left
                        - tabPanelButtonPanel.Margin.Right - shellPanelMarginRight - 20;
                }
                else if (centralisedTabs && !switchButtonVisible)
                {
                    // Without the switch button, the right offset and the shell panel width are
                    // also subtracted, with a larger constant of 40.
                    return themeBasedoffsetLeft - shellButtonWidth - tabPanelButtonPanel.ActualWidth - tabPanelButtonPanel.Margin.Left
                        - tabPanelButtonPanel.Margin.Right - themeBasedoffsetRight - shellPanelWidth - shellPanelMarginRight - 40;
                }
                else if (!centralisedTabs && !switchButtonVisible)
                {
                    return themeBasedoffsetLeft - shellPanelMarginRight - shellPanelWidth - 10;
                }
                else if (!centralisedTabs && switchButtonVisible)
                {
                    // This case ignores the offsets. It uses only the main window width, less the
                    // shell panel's right margin and 5.
                    return mainWindowWidth - shellPanelMarginRight - 5;
                }

            }

            // The four branches cover every flag combination, so this line is reached only when an
            // input is unset.
            return 5000;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter,
                   System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
