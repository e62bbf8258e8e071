using System;
using System.Globalization;
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
  public class FlowDirectionConverter : ValueConverter<FlowDirection, double>
  {
    /// <summary>
    /// This returns a sign factor: 1 for LeftToRight and -1 otherwise. A width multiplied by it
    /// flips with the direction.
    /// </summary>
    protected override double Convert(FlowDirection value, object parameter, CultureInfo culture)
    {
      // factor - this is used for toggle button width calculation
      if (value == FlowDirection.LeftToRight)
      {
        return 1;
      }

      return -1;
    }
  }
} // END namespace
