/*
 * Sets the width and height limits of new tab page group boxes before the normal stack measure
 * runs. This only happens when the width is finite and nonzero. Vertically, each child's Width is
 * cleared to NaN and its MaxHeight to infinity, so it follows the panel. Horizontally, each child
 * gets half the panel width minus its margins, and its MaxHeight is pinned to the height it
 * measured at. StackPanel's own measure then gives the result in every case.
 */
using System.Windows;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    class NewTabPageStackPanel : StackPanel
    {
        protected override Size MeasureOverride(Size constraint)
        {
            // Skipped for an unbounded or zero width. The child Width and MaxHeight from an
            // earlier pass then stay as they were.
            if (constraint.Width != double.PositiveInfinity &&
                constraint.Width != 0
                )
            {
                if (Orientation == Orientation.Vertical)
                {
                    foreach (UIElement childElem in InternalChildren)
                    {
                        childElem.SetValue(NewTabPageGroupBox.WidthProperty, double.NaN);
                        childElem.SetValue(NewTabPageGroupBox.MaxHeightProperty, double.PositiveInfinity);
                        childElem.Measure(constraint);
                    }

                    return base.MeasureOverride(constraint);
                }

                if (Orientation == Orientation.Horizontal)
                {
                    double totalWidth = constraint.Width;
                    // Example: 600 wide with margins of 10 on each side gives 300 - 20 = 280 per
                    // child.
                    double validWidth = totalWidth / 2;

                    foreach (UIElement childElem in InternalChildren)
                    {
                        Thickness margin = (Thickness)childElem.GetValue(NewTabPageGroupBox.MarginProperty);
                        double width = validWidth - margin.Left - margin.Right;
                        if (width < 0)
                        {
                            width = 0;
                        }
                        // This is only true when the margins sum to less than zero, because
                        // otherwise width is at most half the total. The child then takes the
                        // total minus its margins.
                        if (width * 2 > totalWidth)
                        {
                            width = totalWidth - (margin.Left + margin.Right);
                        }
                        childElem.SetValue(NewTabPageGroupBox.WidthProperty, width);
                        // MaxHeight is reset to infinity before measuring, so the pin from the
                        // previous pass does not cap the new measurement.
                        childElem.SetValue(NewTabPageGroupBox.MaxHeightProperty, double.PositiveInfinity);
                        childElem.Measure(new Size(width, constraint.Height));
                        // MaxHeight is pinned to the measured height, so the child cannot grow
                        // taller until the next measure pass.
                        childElem.SetValue(NewTabPageGroupBox.MaxHeightProperty, childElem.DesiredSize.Height);
                    }

                    return base.MeasureOverride(constraint);
                }
            }

            return base.MeasureOverride(constraint);
        }

        protected override Size ArrangeOverride(Size arrangeBounds)
        {
            return base.ArrangeOverride(arrangeBounds);
        }
    }
}
