namespace NwbcThemes
{
    /// <summary>
    /// What the theme objects and mappings of this assembly need from the shell's theme manager (which lives in the shell
    /// and registers itself at <see cref="ThemeManagerFacade.Implementor"/>).
    /// </summary>
    public interface IThemeManager
    {
        bool IsBelizeTheCurrentTheme();
        bool IsQuartzTheCurrentTheme();
        bool IsHorizonTheCurrentTheme();
        bool IsCorbuBlueCrystalTheCurrentTheme();
        bool IsHorizonTheCurrentWindowTheme();

        string GetThemeBelizeId();
        string GetThemeBelizeHcbId();
        string GetThemeBelizeHcwId();
        string GetThemeSapHcwId();
        string GetThemeSapHcbId();
        string GetThemeQuartzLightId();
        string GetThemeQuartzDarkId();
        string GetThemeMorningHorizonId();
        string GetThemeEveningHorizonId();
        string GetThemeHcbId();

        Theme GetDarkHighContrastTheme();
        Theme GetLightHighContrastTheme();
        Theme GetLightModeTheme();
        Theme GetDarkModeTheme();
        Theme GetWindowsMatchedTheme();
    }

    /// <summary>Holds the theme manager of the running shell.</summary>
    public static class ThemeManagerFacade
    {
        public static IThemeManager Implementor { get; set; }
    }
}
