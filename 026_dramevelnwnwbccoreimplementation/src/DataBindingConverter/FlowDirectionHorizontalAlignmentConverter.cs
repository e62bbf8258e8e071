/*
 * Mirrors a configured horizontal alignment for right-to-left layouts. With left-to-right flow the
 * HAlignment value passes through unchanged. Otherwise Left and Right swap, while Center and
 * Stretch stay as they are.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    class FlowDirectionHorizontalAlignmentConverter : IValueConverter
    {
        /// <summary>
        /// This is the alignment intended for left-to-right flow. It is set through HAlignment and
        /// defaults to Left, the enum's zero value.
        /// </summary>
        private HorizontalAlignment _alignment;

        public HorizontalAlignment HAlignment
        {
            get { return _alignment; }
            set { _alignment = value; }
        }

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The bound value must be a FlowDirection. Any direction other than LeftToRight takes
            // the mirrored branch.
            FlowDirection fDirection = (FlowDirection)value;
            if (fDirection == FlowDirection.LeftToRight)
            {
                if (_alignment == HorizontalAlignment.Left)
                {
                    return HorizontalAlignment.Left;
                }
                else if (_alignment == HorizontalAlignment.Right)
                {
                    return HorizontalAlignment.Right;
                }

                // Center and Stretch have no mirror image, so they are returned as set in both
                // branches.
                return _alignment;
            }
            else
            {
                if (_alignment == HorizontalAlignment.Left)
                {
                    return HorizontalAlignment.Right;
                }
                else if (_alignment == HorizontalAlignment.Right)
                {
                    return HorizontalAlignment.Left;
                }
                
                return _alignment;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new Exception("The method or operation is not implemented.");
        }
    }
}
