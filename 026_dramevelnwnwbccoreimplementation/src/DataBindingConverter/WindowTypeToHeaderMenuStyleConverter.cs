/*
 * Chooses the menu item style from bound values. values[2] picks the compact or normal variant,
 * and values[0] together with RunsQuartzTheme switches to the second set of variants. The style is
 * looked up from the Control in values[3].
 */
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.uiutil.implementation;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    class WindowTypeToHeaderMenuStyleConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            bool showCompactHeader = false;
            Control control = values[3] as Control;
            object return_value = null;

            // An unset or missing compact flag keeps the normal variant.
            if (values.Length > 2 && values[2] != DependencyProperty.UnsetValue)
                showCompactHeader = (bool)values[2];

            // If values[3] is not a Control, the null-conditional lookups give null.
            return_value = showCompactHeader == false ? control?.TryFindResource("_iconMenuItem") as Style : control?.TryFindResource("_iconMenuItemCompact") as Style;

            if (values[0] != DependencyProperty.UnsetValue && (bool)values[0] && ThemeManager.CurrentInstance.RunsQuartzTheme)
                return_value = showCompactHeader == false ? control?.TryFindResource("_iconMenuItem2") as Style : control?.TryFindResource("_iconMenuItem2Compact") as Style;

            return return_value;
        }

        public object[] ConvertBack(object value, Type[] targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
