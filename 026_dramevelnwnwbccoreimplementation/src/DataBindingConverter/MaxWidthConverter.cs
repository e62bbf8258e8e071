/*
 * Returns the widest content width, without horizontal margins, among the FrameworkElements in a
 * multi-binding. Elements not yet sized are measured first, and the result is capped by MaxWidth.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{


    public class MaxWidthConverter : IMultiValueConverter
    {

        public object Convert(object[] values, Type targetType, object parameter,
                   System.Globalization.CultureInfo culture)
        {
            var maxWidth = 0.0;

            // Values that are not FrameworkElements are ignored. With none at all the result is
            // 0.0.
            foreach (object obj in values)
            {
                if (obj is FrameworkElement)
                {
                    var marginWidth = (obj as FrameworkElement).Margin.Left + (obj as FrameworkElement).Margin.Right;

                    // A zero desired width means the element has not been sized yet, so it is
                    // measured against its own MaxWidth and MaxHeight first.
                    if ((obj as FrameworkElement).DesiredSize.Width == 0.0)
                    {
                        (obj as FrameworkElement).Measure(new Size((obj as FrameworkElement).MaxWidth, (obj as FrameworkElement).MaxHeight));
                    }

                    // margin has to be substracted, because desired size is in all cases including margin
                    maxWidth = Math.Max(maxWidth, (obj as FrameworkElement).DesiredSize.Width - marginWidth);

                    // The cap is applied to the running maximum using the current element's
                    // MaxWidth. For example, widths 100 and then 50, where the second element has
                    // MaxWidth 60, give 60, not 100.
                    if (maxWidth > (obj as FrameworkElement).MaxWidth)
                    {
                        maxWidth = (obj as FrameworkElement).MaxWidth;
                    }
                }
            }

            return maxWidth;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter,
                   System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
