/*
 * Computes the width left for content inside a bordered element from five bound values: actual
 * width minus horizontal border padding and, when a close button takes space, that space plus its
 * horizontal margin. The result is capped at a finite maximum and rounded. Any cast or index
 * failure is logged and gives NaN.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    class ActualWidthMinusMarginConverter : IMultiValueConverter
    {

        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                double actualWidth = (double)values[0];
                Thickness borderPadding = (Thickness)values[1];
                double maxWidth = (double)values[2];
                double closebuttonSpace = (double)values[3];
                // The margin at index 4 is read only when the close-button space is positive, so
                // it may stay unset when no button is shown.
                Thickness closebuttonMargin = closebuttonSpace > 0 ? (Thickness)values[4] : new Thickness(0);

                double result = actualWidth - (borderPadding.Left + borderPadding.Right +
                    closebuttonMargin.Left + closebuttonMargin.Right + closebuttonSpace);

                // An infinite maximum means no cap. For example, width 200, padding 5+5, button 16
                // and margin 2+2 give 170, and a maximum of 150 lowers that to 150.
                if (!Double.IsInfinity(maxWidth) && result > maxWidth)
                {
                    result = maxWidth;
                }

                result = Math.Round(result);

                return result;
            }
            catch (Exception ex)
            {
                DebugUtil.IgnoreException(ex, "Conversion failed: " + values);
                return double.NaN;
            }
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
