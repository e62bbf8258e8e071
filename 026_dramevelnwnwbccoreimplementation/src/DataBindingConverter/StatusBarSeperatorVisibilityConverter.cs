/*
 * Shows the status bar separator only when the bound Thickness has a top offset larger than 100 in
 * either direction, and collapses it otherwise.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
  /// <summary>
  /// Converter which returns a Visibility enum for the binding.
  /// </summary>
  internal class StatusBarSeperatorVisibilityConverter : IValueConverter
  {
    #region IValueConverter members

    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      Visibility visibility = Visibility.Collapsed;
      // An unset value collapses it; for example, Top -120 gives Visible and Top 50 gives
      // Collapsed.
      if (value != DependencyProperty.UnsetValue
        && Math.Abs(((Thickness)value).Top) > 100)
      {
        visibility = Visibility.Visible;
      }
      return visibility;
    }

    public object ConvertBack(object value, Type targetTypes, object parameter, System.Globalization.CultureInfo culture)
    {
      return null;
    }
    #endregion 
  }
} // END namespace
