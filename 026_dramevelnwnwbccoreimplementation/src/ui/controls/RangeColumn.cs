/*
 * Attached properties for a grid view column: a minimum width, 30 by default, and a fill flag, off
 * by default. When the minimum changes on a GridViewColumn, a narrower width is raised to it. For
 * example, width 20 with the minimum set to 50 becomes 50. The check runs only when MinWidth
 * changes, not when Width does.
 */
using System.Windows;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Attached settings of a list view column: the width it may not get narrower than, and whether
    /// it takes the room the other columns leave.
    /// </summary>
    public static class RangeColumn
    {
        public static readonly DependencyProperty MinWidthProperty = DependencyProperty.RegisterAttached(
            "MinWidth", typeof(double), typeof(RangeColumn), new PropertyMetadata(30.0, (d, e) => KeepMinWidth(d as GridViewColumn)));

        public static readonly DependencyProperty IsFillColumnProperty = DependencyProperty.RegisterAttached(
            "IsFillColumn", typeof(bool), typeof(RangeColumn), new PropertyMetadata(false));

        public static double GetMinWidth(DependencyObject column) => (double)column.GetValue(MinWidthProperty);

        public static void SetMinWidth(DependencyObject column, double width) => column.SetValue(MinWidthProperty, width);

        public static bool GetIsFillColumn(DependencyObject column) => (bool)column.GetValue(IsFillColumnProperty);

        public static void SetIsFillColumn(DependencyObject column, bool isFill) => column.SetValue(IsFillColumnProperty, isFill);

        /// <summary>
        /// A NaN width means the column sizes to its content, so it is left alone. The d as
        /// GridViewColumn cast turns other owners into null, which is skipped.
        /// </summary>
        private static void KeepMinWidth(GridViewColumn column)
        {
            if (column != null && !double.IsNaN(column.Width) && column.Width < GetMinWidth(column))
            {
                column.Width = GetMinWidth(column);
            }
        }
    }
}
