/*
 * Collapses the bound element when the modern theme is in effect, either chosen directly or as the
 * base theme of the current custom theme, and leaves it visible for every other theme. The value,
 * parameter and culture are ignored, so the outcome follows the global ThemeManager state when the
 * binding is evaluated.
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
  public class ThemeVisibilityConverter : IValueConverter
  {
    #region IValueConverter members

    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      Visibility converterValue = Visibility.Visible;

      if(ThemeManager.CurrentInstance.CurrentTheme.ThemeId.Equals(NwbcThemeID.NWBC_MODERN)
      || (ThemeManager.CurrentInstance.IsCustomThemeTheCurrentTheme && ThemeManager.CurrentInstance.CustomTheme.BaseTheme != null && ThemeManager.CurrentInstance.CustomTheme.BaseTheme.ThemeId.Equals(NwbcThemeID.NWBC_MODERN)))
      {
        // Collapsed, unlike Hidden, also frees the element's layout space.
        converterValue = Visibility.Collapsed;
      }

      return converterValue;
    }

    public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      throw new NotSupportedException();
    }

    #endregion
  }
} // END namespace
