/*
 * Lays out index page navigation items so that every child gets one shared width, then sets
 * z-order and tab order after each arrange. Measure only applies the shared width when both the
 * constraint width and the panel's MinWidth are nonzero. The width is written to each child before
 * StackPanel runs its normal measure. Arrange then runs ReverseZOrder and SetTabIndex, so stacking
 * and keyboard order follow the order of Children.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    public class IndexPageNaviItemsStackPanel : StackPanel
    {
        protected override Size MeasureOverride(Size constraint)
        {
            if (0 != constraint.Width && 0 != MinWidth)
            {
                double totalRedividedWidth = 0;
                if (constraint.Width == double.PositiveInfinity)
                {
                    // With an unbounded width, the panel's own MinWidth is divided instead. Both
                    // branches take 2 units off before dividing.
                    totalRedividedWidth = MinWidth - 2;
                }
                else
                {
                    totalRedividedWidth = constraint.Width - 2;
                }
                // Example: a constraint width of 402 gives (402 - 2) / 4 = 100 per item. If the
                // first child allowed 120 to 200, the 100 would be raised to 120.
                double width = totalRedividedWidth / 4; //continues to divide by traget divide
                // Only the first child's limits are read, and the clamped result is applied to
                // every child.
                double minWidth = (double)(InternalChildren[0].GetValue(IndexPageNaviItem.MinWidthProperty));
                double maxWidth = (double)(InternalChildren[0].GetValue(IndexPageNaviItem.MaxWidthProperty));
                double validWidth = 0;
                if (width <= minWidth)
                {
                    validWidth = minWidth;
                }
                else if (width >= maxWidth)
                {
                    validWidth = maxWidth;
                }
                else
                {
                    validWidth = width;
                }
                foreach (UIElement childElem in InternalChildren)
                {
                    // Width is set as a local value, so each child keeps validWidth whatever its
                    // content. Each child is then measured against that width.
                    childElem.SetValue(IndexPageNaviItem.WidthProperty, validWidth);
                    childElem.Measure(new Size(validWidth, constraint.Height));
                }

                // The base stack measure measures the children again with the original constraint.
                // The local Width set above is what keeps them at validWidth.
                return base.MeasureOverride(new Size(constraint.Width, constraint.Height));
            }
            return base.MeasureOverride(constraint);
        }

        //sets the correct z-order for all children
        internal void ReverseZOrder()
        {
            // reverse the z-order for mouse hit testing
            for (int iChildIndex = this.Children.Count - 1; iChildIndex >= 0; iChildIndex--)
            {
                UIElement child = this.Children[iChildIndex];
                if (null != child)
                {
                    // Example with 3 children: index 2 gets z 1, index 1 gets z 2 and index 0 gets
                    // z 3. Earlier children therefore sit above later ones where they overlap.
                    int zOrder = this.Children.Count - iChildIndex;
                    Panel.SetZIndex(child, zOrder);
                }
            }
        }

        protected override Size ArrangeOverride(Size arrangeBounds)
        {
            Size size = base.ArrangeOverride(arrangeBounds);
            // Both orders are reapplied on every arrange pass, so children added since the last
            // pass also receive them.
            ReverseZOrder();
            SetTabIndex();
            return size;
        }

        private void SetTabIndex()
        {
            int index = 0;
            foreach (object element in this.Children)
            {
                // Tab index follows the order of Children, starting at 0.
                KeyboardNavigation.SetTabIndex(element as UIElement, index);
                index++;
            }
        }
    }
}
