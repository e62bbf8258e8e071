/*
 * Computes the status bar view margin from seven bound values. Only in the modern theme, direct or
 * as the custom theme's base, are the top and right offsets derived; otherwise the result is top
 * -1, right 0.
 */
using System;
using System.Windows;
using System.Windows.Data;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
  /// <summary>
  /// The converter for the status bar view margin.
  /// </summary>
  internal class StatusBarViewMarginConverter : IMultiValueConverter
  {
    #region IValueConverter Members

    public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      double newMarginTop = -1;
			double newMarginRight = 0;
			if(ThemeManager.CurrentInstance.CurrentTheme.ThemeId.Equals(NwbcThemeID.NWBC_MODERN)
			|| (ThemeManager.CurrentInstance.IsCustomThemeTheCurrentTheme && ThemeManager.CurrentInstance.CustomTheme.BaseTheme != null && ThemeManager.CurrentInstance.CustomTheme.BaseTheme.ThemeId.Equals(NwbcThemeID.NWBC_MODERN)))
			{
				// values[0] is negated, then shifted by the Top of values[6] less 3, and by 3 more
				// when both flags are true; for example, 20 with Top 10 gives -13.
				newMarginTop = System.Convert.ToDouble(values[0]);
				bool isOverflow = (bool)values[4];
				bool isSetSAPLogo = (bool)values[5];

				newMarginTop = -newMarginTop;
				newMarginTop+= ((Thickness)values[6]).Top -3;
				if (isSetSAPLogo && isOverflow)
				{
					newMarginTop -= 3;
				}

				double sapLogoWidth = 0;
				Visibility visibility = (Visibility)values[3];
				// The width in values[2] plus a gap of 4 is taken from 80 unless values[3] is
				// Collapsed; width 30 gives right 46, Collapsed gives 80.
				if (visibility != Visibility.Collapsed)
				{
					sapLogoWidth = System.Convert.ToDouble(values[2]) + 4;
				}
				newMarginRight = 80 - sapLogoWidth;
			}
      return new Thickness(0, newMarginTop, newMarginRight, 0);
    }

    public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
    {
      throw new NotSupportedException();
    }
    #endregion
  }
} // END namespace
