using System;
using System.Globalization;
using System.Windows.Controls;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.Views
{
    /// <summary>
    /// Calculates the max width for the first column (Name column) of the LogonPad Tiles list view.
    /// The width depends on the actual width of the other two columns and the parent Grid's Width.
    /// As a result the second and third column (fuzzy search) have a constant width and the first
    /// one grows and shrinks depending on the Grid's variable width.
    /// </summary>
    class FirstColumnMaxWidthConverter : IMultiValueConverter
    {
        /// <summary>
        /// Takes the Grid itself as value. Returns 0 when it is not a Grid or has not been laid out
        /// yet (ActualWidth still 0).
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is Grid)
            {
                Grid parentGrid = (Grid)value;
                // Get the the parent Grid width
                if (parentGrid.ActualWidth != 0)
                {
                    double parentWidth = parentGrid.ActualWidth;

                    // The width of the first column should stretch to the remaining width in the Grid.
                    // Calculate it by subtracting the search columns widths and the columns spacing.
                    return parentWidth - (parentGrid.ColumnDefinitions[1].ActualWidth +
                        (parentGrid.ColumnDefinitions[2].MinWidth + 5));
                }
            }
            return 0;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return 0;
        }

        /// <summary>
        /// Only values[1] is read, so the binding must supply at least two values and the parent
        /// Grid must be second.
        /// </summary>
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            // We need a multi converter only because bindings to Grid.ColumnDefinitions don't work.
            // The only way is to bind to Grid itself, but this doesn't update the width of the
            // first column if the window is maximized and resizing back to normal.

            Grid parentGrid = values[1] as Grid;
            // Returns NaN rather than 0 while the Grid is missing or not yet laid out.
            if (parentGrid != null && parentGrid.ActualWidth != 0)
            {
                double parentWidth = parentGrid.ActualWidth;

                // The width of the first column should stretch to the remaining width in the Grid.
                // Calculate it by subtracting the search columns widths and the columns spacing.
                return parentWidth - (parentGrid.ColumnDefinitions[1].ActualWidth +
                    (parentGrid.ColumnDefinitions[2].MinWidth + 5));
            }
            return double.NaN;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
