namespace dramevel.nw.nwbc.uiutil.implementation
{
    using NwbcThemes;

    /// <summary>The custom theme: a theme of the backend (its CSS drawn on a built-in base theme) that is the current theme.</summary>
    internal partial class ThemeManager
    {
        internal BackendTheme CustomTheme => _currentTheme as BackendTheme;

        internal bool IsCustomThemeTheCurrentTheme => CustomTheme != null;
    }
}
