using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Accessor names Get/SetColumSortDirection must match the registered name "ColumSortDirection"
    /// for XAML to resolve the attached property.
    /// </summary>
    internal static class GridViewColumnHelper
    {

        /// <summary>
        /// Gets the column sort direction.
        /// </summary>
        public static SortDirection GetColumSortDirection(this DependencyObject obj)
        {
            // Returns Unsorted when the value was never set on obj, from the registered default.
            return (SortDirection)obj.GetValue(ColumSortDirectionProperty);
        }
        /// <summary>
        /// Sets the column sort direction.
        /// </summary>
        public static void SetColumSortDirection(this DependencyObject obj, SortDirection value)
        {
            obj.SetValue(ColumSortDirectionProperty, value);
        }


        /// <summary>Attached property holding the sort direction of a column.</summary>
        public static readonly DependencyProperty ColumSortDirectionProperty =
            DependencyProperty.RegisterAttached("ColumSortDirection",
                                                 typeof(SortDirection),
                             typeof(GridViewColumnHelper),
                new UIPropertyMetadata(SortDirection.Unsorted));

    }
}
