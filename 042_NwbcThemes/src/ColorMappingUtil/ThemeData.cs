using System.Collections.Generic;

namespace NwbcThemes.ColorMappingUtil
{
    /// <summary>The variables of a theme (theme designer JSON): its colours and other values, logo, background, base theme.</summary>
    public class ThemeData
    {
        public ThemeData()
        {
            Colors = new Dictionary<string, string>();
            CompanyLogo = new ThemeParameter();
            BackgroundImage = new ThemeParameter();
        }

        /// <summary>Every variable by name ("sapBrandColor" -> "#0a6ed1"); <see cref="ThemeDataMapping"/> takes the colours.</summary>
        public Dictionary<string, string> Colors { get; private set; }

        /// <summary>The id of the theme this one extends, possibly dotted ("theming.sap_horizon").</summary>
        public string BaseTheme { get; set; }

        public string ThemeName { get; set; }

        public ThemeParameter CompanyLogo { get; set; }

        public ThemeParameter BackgroundImage { get; set; }
    }

    /// <summary>One theme variable: its name (the resource key it goes under) and value.</summary>
    public class ThemeParameter
    {
        public string Key { get; set; }

        public string Value { get; set; }
    }
}
