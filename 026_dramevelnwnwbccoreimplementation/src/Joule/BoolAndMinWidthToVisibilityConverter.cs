/*
 * Shows an element only when a bool flag is true and a width is at least MinWidth. Any other input
 * gives Collapsed, including unset or wrongly typed values or a value count other than two.
 * Converting back is not supported.
 */
using System;
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.Joule
{
  class BoolAndMinWidthToVisibilityConverter : System.Windows.Data.IMultiValueConverter
  {
    public double MinWidth { get; set; } = 605.0;
    public object Convert(object[] values, Type targetType, object parameter,
    System.Globalization.CultureInfo culture)
    {
      if (values.Length == 2 && values[0] != DependencyProperty.UnsetValue &&
                    values[1] != DependencyProperty.UnsetValue &&
                    values[0] is bool && values[1] is double)
      {
        // With the default MinWidth of 605, (true, 605.0) gives Visible, while (true, 604.9) or
        // (false, 800.0) gives Collapsed.
        return (bool)values[0] && (double)values[1] >= MinWidth ? Visibility.Visible : Visibility.Collapsed;
      }
      return Visibility.Collapsed;
    }

    public object[] ConvertBack(object value, Type[] targetTypes, object parameter,
    System.Globalization.CultureInfo culture)
    {
      throw new NotImplementedException();
    }
  }
}
