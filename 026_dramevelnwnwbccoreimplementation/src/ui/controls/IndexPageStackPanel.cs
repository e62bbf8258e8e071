using System;
using System.Windows;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// This stack panel is for calculating the height for the TreeViewItem in Index page content
    /// This stack panel is work for the root TreeViewItem in index page,
    /// also the Expanded TreeViewItem
    /// because they all have the same structure:
    /// ---StackPanel---
    ///   | TreeViewItem(Start)
    ///   | <Expanded Grid>
    ///      | TreeViewItems(in Grid)
    ///   | TreeViewItem(End)
    ///------------------
    /// </summary>
    public class IndexPageStackPanel : StackPanel
    {
        protected override Size ArrangeOverride(Size arrangeSize)
        {
            return base.ArrangeOverride(arrangeSize);
        }

        protected override System.Windows.Size MeasureOverride(System.Windows.Size constraint)
        {
            if (this.Orientation == Orientation.Vertical)
            {
                // The base measure runs first so every child's DesiredSize is current before the
                // heights are summed.
                Size result = base.MeasureOverride(constraint);
                double totalheight = 0;
                double expanderHeight = 0;
                foreach (UIElement element in InternalChildren)
                {
                    TreeViewItem item = element as TreeViewItem;
                    // Every child is cast to TreeViewItem, so a child of any other type makes item
                    // null and throws here.
                    if (false == item.IsExpanded)
                    {
                        totalheight += item.DesiredSize.Height;
                    }
                    else
                    {
                        // Relies on the item template holding an ItemsPresenter named ItemsHost.
                        // Without it, itr is null.
                        ItemsPresenter itr = item.Template.FindName("ItemsHost", item) as ItemsPresenter;
                        itr.Measure(new Size(double.PositiveInfinity,
                        double.PositiveInfinity));
                        // Margins count as absolute values because the offset converter makes them
                        // negative. Only the last expanded item's height is kept.
                        expanderHeight = itr.DesiredSize.Height + Math.Abs(itr.Margin.Top) + Math.Abs(itr.Margin.Bottom);
                        totalheight += item.DesiredSize.Height;
                    }
                }
                // The height is the larger of the summed item heights and the expanded children's
                // height. The width comes from the base measure.
                if (totalheight > expanderHeight)
                {
                    return new Size(result.Width, totalheight);
                }
                else
                {
                    return new Size(result.Width, expanderHeight);
                }
            }
            else
            {
                return base.MeasureOverride(constraint);
            }                
        }       
    }
}
