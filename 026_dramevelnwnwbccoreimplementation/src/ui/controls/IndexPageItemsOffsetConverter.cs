using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// This converter is for set the margin of TreeViewItem's items when this node is expanded.
    /// Because items of any expanded node will have a Y value offset after its parent node.
    /// we need the value 'margin' to make the top point of children node move the same offset
    /// its parent node have.
    /// </summary>
    public class IndexPageItemsOffsetConverter : IMultiValueConverter
    {
        #region IMultiValueConverter Members
        /// One of the multi binding parameters should be the current panel,
        /// so that we can get the offset between current node and the start point of its children nodes
        /// And also the first parameters could be its TreeViewItem
        /// Another parameter should be the IsExpanded state of Item,
        /// so that we can return 0 when this item is collasped
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            // Expects the values in this order: presenter, item, expanded flag. values[2] must be
            // a boxed bool, or the cast throws.
            ItemsPresenter panel = values[0] as ItemsPresenter;
            TreeViewItem item = values[1] as TreeViewItem;
            bool expanded = (bool)values[2];
            if (null != panel && null != item && expanded)
            {
                Vector v = VisualTreeHelper.GetOffset(item);
                // Measured with no limit, so DesiredSize holds the full height of all children
                // instead of a clipped one.
                panel.Measure(new Size(double.PositiveInfinity,
                    double.PositiveInfinity));
                
                // If the item itself after expanding is longer than the original height, the bottom margin(below the last item) should be 0
                // the margin set here is just for move the start point of the first visible TreeViewItem below the font
                double msgBottom = item.ActualHeight + v.Y >=  panel.DesiredSize.Height ? 0.0 : 
                    panel.DesiredSize.Height - item.ActualHeight - v.Y;
                // A negative top pulls the children up by the item's offset, and a negative bottom
                // trims the leftover space. Example: offset 40, item 20, children 100 gives
                // (0,-40,0,-40).
                return new Thickness(0, v.Y * -1, 0, msgBottom * -1);
            }
            // A missing or collapsed item gets a zero margin.
            return new Thickness();
        }

        // If needed, return types intended for source properties.
        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }

        #endregion
    }
}
