/*
 * Picks the header margin from two bound bool flags and the active theme. It returns a zero
 * Thickness when any of the first three bound values is unset.
 */
using dramevel.nw.nwbc.uiutil.implementation;
using System;
using System.Windows;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    class CombinedHeaderBackwardsMarginConverter : IMultiValueConverter
    {
        public Object Convert(Object[] values, Type targetType, Object parameter, System.Globalization.CultureInfo culture)
        {
            var return_value = new Thickness();

            // All three must be set before values[0] and values[1] are unboxed to bool.
            if ((values[0] != DependencyProperty.UnsetValue) &&
                (values[1] != DependencyProperty.UnsetValue) &&
                (values[2] != DependencyProperty.UnsetValue))
            {
                var bigSystemIdInUse = (bool)values[0];
                var showTransaction = (bool)values[1];

                // The theme checks come first, so under either theme the showTransaction flag has
                // no effect and bigSystemIdInUse alone picks a top margin of 10 or 7.
                if (ThemeManager.CurrentInstance.IsQuartzTheCurrentTheme())
                {
                    return_value = bigSystemIdInUse ? new Thickness(8, 10, 0, 0) : new Thickness(8, 7, 0, 0);
                }
                else if (ThemeManager.CurrentInstance.IsBelizeTheCurrentTheme())
                {
                    return_value = bigSystemIdInUse ? new Thickness(0, 10, 0, 0) : new Thickness(0, 7, 0, 0);
                }
                else if (bigSystemIdInUse && showTransaction)
                {
                    return_value = new Thickness(0, -3, 0, 0);
                }
                else if (bigSystemIdInUse && !showTransaction)
                {
                    return_value = new Thickness(0, -2, 0, 0);
                }
                else
                {
                    return_value = new Thickness(0, -1, 0, 0);
                }
            }
            return return_value;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
