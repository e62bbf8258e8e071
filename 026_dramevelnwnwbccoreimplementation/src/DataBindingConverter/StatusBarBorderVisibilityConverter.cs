/*
 * Hides the status bar border when the modern theme is in effect, either selected directly or as
 * the base of the active custom theme; for any other theme the border stays visible. The bound
 * value is ignored, so the result follows the global ThemeManager state at the time the binding is
 * evaluated.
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
  public class StatusBarBorderVisibilityConverter : IValueConverter
  {
    #region IValueConverter members

    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      Visibility converterValue = Visibility.Visible;

      if(ThemeManager.CurrentInstance.CurrentTheme.ThemeId.Equals(NwbcThemeID.NWBC_MODERN)
        || (ThemeManager.CurrentInstance.IsCustomThemeTheCurrentTheme && ThemeManager.CurrentInstance.CustomTheme.BaseTheme != null && ThemeManager.CurrentInstance.CustomTheme.BaseTheme.ThemeId.Equals(NwbcThemeID.NWBC_MODERN)))
      {
        // Hidden rather than Collapsed keeps the border's layout space reserved.
        converterValue = Visibility.Hidden;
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
