using System;
using System.Windows;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    /// <summary>
    /// Computes the width left in the status bar for the transaction menu, from eight required
    /// bindings and a ninth optional one.
    /// </summary>
    class StatusBarAvailableWidthConverter : IMultiValueConverter
    {
        public Object Convert(Object[] values, Type targetType, Object parameter, System.Globalization.CultureInfo culture)
        {
            // Only values 0 to 7 are checked, so the binding needs at least nine entries, because
            // index 8 is read later.
            if ((values[0] != DependencyProperty.UnsetValue) &&
                (values[1] != DependencyProperty.UnsetValue) &&
                (values[2] != DependencyProperty.UnsetValue) &&
                (values[3] != DependencyProperty.UnsetValue) &&
                (values[4] != DependencyProperty.UnsetValue) &&
                (values[5] != DependencyProperty.UnsetValue) &&
                (values[6] != DependencyProperty.UnsetValue) &&
                (values[7] != DependencyProperty.UnsetValue))
            {
                var width = (double)values[0];
                var basicInfoWidth = (double)values[1];
                var transactionsWidth = (double)values[2];
                var notificationsWidth = (double)values[3];
                var warningsWidth = (double)values[4];
                var showTransaction = (bool)values[5];
                var showWarnings = (bool)values[6];
                var toolBarButtonMinWidth = (double)values[7];
                // When the transaction menu is hidden, the full width is returned unchanged.
                var return_value = width;

                /*
                 * The status bar is designed in such a way that the transaction menu is
                 * aligned over the GUI toolbar buttons. The meaning is, that the transaction
                 * menu button must get the same offset as the first GUI toolbar button.
                 * Otherwise the transaction menu will be horizontal aligned over the three
                 * right GUI toolbar buttons which is not intended by SAP.
                 */


                var lastButtonMargin = values[8] != DependencyProperty.UnsetValue ? (double)values[8] : 0;


                // Example: widths of 800, 200, 150 and 100 give 800 - (200 + 150 + 100 + 15) =
                // 335.
                if (showTransaction && !showWarnings)
                {
                    // only transaction, no warnings
                    return_value = width - (basicInfoWidth + transactionsWidth + notificationsWidth + 15);
                }
                else if (showTransaction && showWarnings)
                {
                    // as alignment of the transaction menu over all toolbar buttons
                    // there have to be a extra (50) pixel (view setting) to get
                    // the beginning of the transaction menu aligned with the
                    // begin of the first toolbar button
                    return_value = width - (basicInfoWidth + transactionsWidth + notificationsWidth + warningsWidth + toolBarButtonMinWidth + lastButtonMargin + 50);

                }

                return return_value;
            }
            // If any required binding is still unset, the width is zero.
            return 0.0;

        }

        public object[] ConvertBack(object value, Type[] targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }


    }
}
