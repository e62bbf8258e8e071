/*
 * Maps an icon name to the variant for the current theme. When any of the three theme checks on
 * ThemeManager.CurrentInstance is true, the name is kept as is. Otherwise every "16x16" in it
 * becomes "48x48". An unset name gives null.
 */
using System;
using System.Globalization;
using System.Windows;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    public class WcIconNameToThemedSize : ValueConverter<String, String>
    {
        protected override string Convert(string value, object parameter, CultureInfo culture)
        {
            if (value.IsSet())
            {
                // get the correct icon size based on the current theme 
                bool isNewDesignTheme = (ThemeManager.CurrentInstance.IsBelizeTheCurrentTheme() || ThemeManager.CurrentInstance.IsQuartzTheCurrentTheme() || ThemeManager.CurrentInstance.IsHorizonTheCurrentTheme());

                if (isNewDesignTheme)
                {
                    return value;
                }
                else
                {
                    // Replace changes every occurrence, so "save_16x16.png" becomes
                    // "save_48x48.png".
                    if (value.Contains("16x16"))
                        value = value.Replace("16x16", "48x48");

                    return value;
                }
            }

            return null;
        }
    }
}
