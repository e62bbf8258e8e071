/*
 * Shows the bound element only when the modern theme is in effect, directly or as the custom
 * theme's base, and collapses it otherwise; this is the exact opposite of
 * ThemeVisibilityConverter. The input value is ignored, and only the global ThemeManager state
 * counts when the binding is evaluated.
 */
using System;
using System.Windows;
using System.Windows.Data;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
  /// <summary>
  /// Converter which returns a Visibility enum for the binding.
  /// </summary>
  public class ThemeVisibilityConverterInverted : IValueConverter
  {
    #region IValueConverter members

    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      // Collapsed as the default also covers a custom theme that has no base theme.
      Visibility convertedValue = Visibility.Collapsed;

      if(ThemeManager.CurrentInstance.CurrentTheme.ThemeId.Equals(NwbcThemeID.NWBC_MODERN)
      || (ThemeManager.CurrentInstance.IsCustomThemeTheCurrentTheme && ThemeManager.CurrentInstance.CustomTheme.BaseTheme != null && ThemeManager.CurrentInstance.CustomTheme.BaseTheme.ThemeId.Equals(NwbcThemeID.NWBC_MODERN)))
      {
        convertedValue = Visibility.Visible;
      }

      return convertedValue;
    }

    public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      throw new NotSupportedException();
    }

    #endregion 
  }
} // END namespace
