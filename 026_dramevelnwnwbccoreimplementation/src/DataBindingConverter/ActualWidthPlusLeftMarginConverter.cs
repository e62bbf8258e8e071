/*
 * Builds a left margin that places content just past an element by adding the bound width to that
 * element's left and right margins. The right side comes from the MarginRight property of this
 * converter instance.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    class ActualWidthPlusLeftMarginConverter : IMultiValueConverter
    {
        /// <summary>
        /// This is the right margin applied on the full path only, and it defaults to 0.
        /// </summary>
        private double _marginRight;

        public double MarginRight
        {
            get { return _marginRight; }
            set { _marginRight = value; }
        }

        
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // An unset width gives a zero Thickness. An unset margin uses the width alone as the
            // left edge and ignores MarginRight.
            if (values[0] == DependencyProperty.UnsetValue)
            {
                return new Thickness();
            }
            if (values[1] == DependencyProperty.UnsetValue)
            {
                return new Thickness((double)values[0], 0, 0, 0);
            }
            double actualWidth = (double)values[0];
            Thickness margin = (Thickness)values[1];
            // For example, width 120, margin 4,0,6,0 and MarginRight 8 give Thickness(130, 0, 8,
            // 0).
            return new Thickness(margin.Left + margin.Right + actualWidth, 0, _marginRight, 0);
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
