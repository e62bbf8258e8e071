/*
 * Picks one of four margins from two bound flags: both set, exactly one set, or neither. In the
 * last case the margin also depends on whether the modern theme is active, either selected
 * directly or as the base of the current custom theme.
 */
using System;
using System.Windows;
using System.Windows.Data;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
  internal class BoolToMarginMultiSwitchConverter : IMultiValueConverter
  {
    /// <summary>
    /// All four margins start at zero, so any margin not set in markup gives no offset.
    /// </summary>
    internal BoolToMarginMultiSwitchConverter()
    {
      TrueThickness1 = new Thickness(0);
      TrueThickness2 = new Thickness(0);
      FalseThickness = new Thickness(0);
      FalseThicknessBelize = new Thickness(0);
    }

    public Thickness TrueThickness1 { get; set; }

    public Thickness TrueThickness2 { get; set; }

    public Thickness FalseThickness { get; set; }

    public Thickness FalseThicknessBelize { get; set; }

    public object Convert(object[] values, Type targetType, object parameter,  System.Globalization.CultureInfo culture)
		{
      // A source that has not produced a value yet counts as false instead of failing the cast;
      // values must hold at least two entries.
      bool flag1 = values[0] != DependencyProperty.UnsetValue && (bool)values[0];
      bool flag2 = values[1] != DependencyProperty.UnsetValue && (bool)values[1];

			if(flag1 && flag2 )
			{
        return TrueThickness2;
			}

      if (flag1 || flag2)
      {
        return TrueThickness1;
      }

      // With neither flag set, for example false and unset, the theme decides between the two
      // false margins.
      if (ThemeManager.CurrentInstance.CurrentTheme.ThemeId.Equals(NwbcThemeID.NWBC_MODERN)
        || (ThemeManager.CurrentInstance.IsCustomThemeTheCurrentTheme && ThemeManager.CurrentInstance.CustomTheme.BaseTheme != null && ThemeManager.CurrentInstance.CustomTheme.BaseTheme.ThemeId.Equals(NwbcThemeID.NWBC_MODERN)))
		{
        return FalseThicknessBelize;
		}
		else
		{
			return FalseThickness;
		}
		}
		
		public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture) 
		{
      throw new System.NotSupportedException();
    }  
  }
} // END namespace
