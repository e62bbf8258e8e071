namespace dramevel.nw.nwbc.uiutil.implementation
{
    using System.IO;
    using System.Threading.Tasks;
    using NwbcThemes;

    /// <summary>
    /// The custom theme: a theme of the backend (its CSS drawn on a built-in base theme). It is loaded from the theme file
    /// the backend sent, becomes the current theme through SwitchTheme, and its parameters are applied on top.
    /// </summary>
    internal partial class ThemeManager
    {
        private BackendTheme _loadedCustomTheme;

        /// <summary>The custom theme loaded last, else the current theme when that is a backend theme.</summary>
        internal BackendTheme CustomTheme => _loadedCustomTheme ?? _currentTheme as BackendTheme;

        internal bool IsCustomThemeTheCurrentTheme => _currentTheme is BackendTheme;

        /// <summary>Reads the custom theme from the backend's theme file (CSS or JSON); false when it has no usable parameters.</summary>
        internal bool LoadCustomerTheme(string pathToThemeFile, string themeRoot)
        {
            var theme = new BackendTheme(Path.GetFileNameWithoutExtension(pathToThemeFile), Path.GetFileNameWithoutExtension(pathToThemeFile), themeRoot)
            {
                LocalThemeFilePath = pathToThemeFile
            };
            if (!Task.Run(() => ParseCustomTheme(theme, pathToThemeFile, themeRoot)).GetAwaiter().GetResult())
            {
                return false;
            }
            AddCustomTheme(theme);
            _loadedCustomTheme = theme;
            IsCustomThemeAvailable = true;
            return true;
        }

        /// <summary>Puts the parameters of the current custom theme into the application's resources.</summary>
        internal void ApplyCustomerTheme()
        {
            ApplyBackendTheme();
        }

        /// <summary>Makes the custom theme of the last session (its CSS text) current again.</summary>
        internal void RestoreTheme(string cssContent, string themeRoot)
        {
            if (string.IsNullOrEmpty(cssContent))
            {
                return;
            }
            string file = Path.Combine(Path.GetTempPath(), "NwbcLastUsedTheme.css");
            File.WriteAllText(file, cssContent);
            if (LoadCustomerTheme(file, themeRoot))
            {
                RestoredCachedTheme = _loadedCustomTheme;
                SwitchTheme(_loadedCustomTheme).GetAwaiter();
            }
        }
    }
}
