/*
 * Measures new tab page items for a two-column wrap layout. This only happens when MinItemWidth is
 * set and the width is finite and nonzero. It picks an item width from half the panel width and
 * MinItemWidth, sets each child's Width from it, and sums child heights into two column totals.
 * The taller total plus 5 becomes the height passed to the base WrapPanel measure. In all other
 * cases WrapPanel measures as usual.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    public class NewTabPageWrapPanel : WrapPanel
    {
        public static readonly DependencyProperty MinItemWidthProperty =
            DependencyProperty.Register("MinItemWidth",
                typeof(double), typeof(NewTabPageWrapPanel),
                new PropertyMetadata(
                    double.NaN));

        /// <summary>
        /// NaN by default, which leaves the custom sizing off.
        /// </summary>
        public double MinItemWidth
        {
            get { return (double)GetValue(MinItemWidthProperty); }
            set { SetValue(MinItemWidthProperty, value); }
        }

        protected override Size MeasureOverride(Size constraint)
        {
            if (!double.IsNaN(MinItemWidth) &&
                constraint.Width != double.PositiveInfinity &&
                constraint.Width != 0
                )
            {
                double minItemWidth = MinItemWidth;
                double totalWidth = constraint.Width;
                double validWidth = totalWidth / 2; //just divide the total width by two parts
                // Example with MinItemWidth 200: a total of 600 gives 300 per column. A total of
                // 350 is below 400, so validWidth becomes the full 350.
                if (validWidth < minItemWidth)
                {
                    validWidth = minItemWidth;
                }
                if (totalWidth < minItemWidth)
                {
                    validWidth = minItemWidth;
                }
                if (totalWidth < minItemWidth * 2)
                {
                    validWidth = totalWidth;
                }

                double heightFirstCol = 0;
                double heightSecondCol = 0;
                int count = InternalChildren.Count;
                // Example: 5 items give a first count of 2 and a second count of 3.
                int firstColItemCount = count / 2; //the number of first column
                int secondColItemCount = count - firstColItemCount; //the number of second column
                int index = 0;
                foreach (UIElement childElem in InternalChildren)
                {
                    Thickness margin = (Thickness)childElem.GetValue(NewTabPageGroupBox.MarginProperty);
                    double width = validWidth - margin.Left - margin.Right;
                    if (width < 0)
                    {
                        width = 0;
                    }
                    // A width under the minimum is raised to the minimum plus the margins, so here
                    // the margins are added rather than subtracted.
                    if (width < minItemWidth)
                    {
                        width = minItemWidth + margin.Left + margin.Right;
                    }
                    // When two items of this width would not fit side by side, the item spans the
                    // full width minus its margins. Example: a total of 350 with margins of 10
                    // gives 330.
                    if (width * 2 > totalWidth)
                    {
                        width = totalWidth - (margin.Left + margin.Right);
                    }
                    //each item has a min width
                    if (width < 50)
                    {
                        // This floor is applied last, so it overrides the full-width rule above
                        // when the panel is narrower than 50 plus margins.
                        width = 50;
                    }
                    childElem.SetValue(NewTabPageGroupBox.WidthProperty, width);
                    childElem.Measure(new Size(width, constraint.Height));
                    
                    // The first secondColItemCount items, the larger half, add to heightFirstCol,
                    // and the rest add to heightSecondCol. With 5 items, indices 0 to 2 go to the
                    // first total. If the panel is narrower than two minimum items plus margins,
                    // every item adds to the first total, as in a single column.
                    if (index < secondColItemCount || constraint.Width < (minItemWidth + margin.Left + margin.Right) * 2)
                    {
                        heightFirstCol += childElem.DesiredSize.Height;
                    }
                    else
                    {
                        heightSecondCol += childElem.DesiredSize.Height;
                    }
                    
                    index++;
                }

                double totalHeight = Math.Max(heightFirstCol, heightSecondCol);
                // 5 units are added to the taller column. The base WrapPanel then measures with
                // this height, and the Width set above keeps each child at its computed size.
                return base.MeasureOverride(new Size(constraint.Width, totalHeight + 5));
            }

            return base.MeasureOverride(constraint);
        }

        protected override Size ArrangeOverride(Size arrangeBounds)
        {
            return base.ArrangeOverride(arrangeBounds);
        }
    }
}
