/*
 * Reduces a brush to a single color. A solid brush gives its color, and a gradient brush gives the
 * color of its first stop in collection order. An empty gradient or any other brush type gives
 * transparent.
 */
using System;
using System.Globalization;
using System.Windows.Media;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    public class BrushToColorConverter:ValueConverter<Brush,Color>
    {
        protected override Color Convert(Brush brush, object parameter, CultureInfo culture)
        {
            if (brush is SolidColorBrush)
            {
                return ((SolidColorBrush)brush).Color;
            }
            GradientBrush bb = brush as GradientBrush;
            if (bb != null)
            {
                if (bb.GradientStops.Count > 0)
                    return bb.GradientStops[0].Color;
                else
                    return Colors.Transparent;
            }
            return Colors.Transparent;
        }
    }
}
