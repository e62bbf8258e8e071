/*
 * Returns a tree view margin that depends only on the active theme: a top of 32 in the modern
 * theme, whether chosen directly or as the base of the current custom theme, and 2 otherwise, with
 * zero on the other sides. The bound value is ignored.
 */
using System;
using System.Windows;
using System.Windows.Data;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
  /// <summary>
  /// The converter for the tree view margin.
  /// </summary>
  public class TreeViewMarginConverter : IValueConverter
  {
    #region IValueConverter Members

    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      // This default applies to any non-modern theme, including a custom theme lacking a base.
      Thickness newMargin = new Thickness(0, 2, 0, 0); 

      if(ThemeManager.CurrentInstance.CurrentTheme.ThemeId.Equals(NwbcThemeID.NWBC_MODERN)
      || (ThemeManager.CurrentInstance.IsCustomThemeTheCurrentTheme && ThemeManager.CurrentInstance.CustomTheme.BaseTheme != null && ThemeManager.CurrentInstance.CustomTheme.BaseTheme.ThemeId.Equals(NwbcThemeID.NWBC_MODERN)))
      {
        newMargin = new Thickness(0, 32, 0, 0);
      }

      return newMargin;
    }

    public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      throw new NotSupportedException();
    }
    #endregion
  }
} // END namespace
