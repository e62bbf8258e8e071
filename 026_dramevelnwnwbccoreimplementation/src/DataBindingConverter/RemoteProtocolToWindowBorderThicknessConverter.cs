/*
 * Gives a window border one unit wide on every side when the bound flag is true, and an all-zero
 * border when it is false.
 */
using System;
using System.Globalization;
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
  public class RemoteProtocolToWindowBorderThicknessConverter : ValueConverter<bool, Thickness>
  {
    protected override Thickness Convert(bool value, object parameter, CultureInfo culture)
    {
      if (value)
      {
        return new Thickness(1,1,1,1);
      }
      return new Thickness();
    }
  }
} // END namespace
