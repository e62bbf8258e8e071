using System;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    /// <summary>
    /// MultiConverter that takes the 
    ///     - given actual size of a border in actual size of Width and Height 
    ///     - The CornerRadius 
    ///     - The Border Thickness 
    /// to result in a RectangleGeomtry that fills the complete border, without a border line.
    /// This allowes us to clip controls such as "modernbrowser::ui::controls::tilerger::_TileSlot" to be clipped by its inner border, instead of containing the border line.
    /// The clip RectangleGeometry can be given, e.g. to the WindowsFormsHost control, to clip its content
    /// </summary>
    public class BorderClipConverter : IMultiValueConverter
    {
        /// <summary>
        /// Expects width, height, CornerRadius and Thickness, in that order. Any other input
        /// returns UnsetValue so the binding falls back.
        /// </summary>
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            if (values.Length == 4 && values[0] is double && values[1] is double && values[2] is CornerRadius && values[3] is Thickness)
            {
                double width = (double)values[0];
                double height = (double)values[1];
                var boderThickness = (Thickness)values[3];

                // A zero or negative size gives an empty clip, which hides the content instead of
                // building an invalid rectangle.
                if (width < Double.Epsilon || height < Double.Epsilon)
                    return Geometry.Empty;

                var cornerRadius = (CornerRadius) values[2];
                // Only the top-left corner radius is used, for all four corners. It is reduced by
                // half the left border width and never goes below 0. Example: radius 8 and left
                // border 2 give 7.
                var rectradius = Math.Max(0,cornerRadius.TopLeft - boderThickness.Left * 0.5);
                var geometry = new RectangleGeometry(new Rect(boderThickness.Left, boderThickness.Top, 
                            width - (boderThickness.Left + boderThickness.Right), 
                            height - (boderThickness.Top + boderThickness.Bottom)), rectradius, rectradius);
                // Frozen so the geometry can be shared and is read-only.
                geometry.Freeze();
                return geometry;
            }
            else
            {
                return DependencyProperty.UnsetValue;
            }
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
