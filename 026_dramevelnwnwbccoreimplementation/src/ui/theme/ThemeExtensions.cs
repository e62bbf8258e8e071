using System;
using NwbcThemes;

namespace dramevel.nw.nwbc.core.implementation.ui.theme
{
    /// <summary>
    /// Some extensions to make code reader friendly regarding themes.
    /// </summary>
    internal static class ThemeExtensions
    {
        /// <summary>
        /// Returns true if the current theme is a high contrast theme like SAP_HCW, SAP_HCB or a NWBC custom theme
        /// which is matching a high contrast theme, no matter if it is a backend theme or not.
        /// </summary>
        public static bool IsHighContrast(this Theme theme)
        {
            // A Windows OS theme is judged by the built-in theme it matched. If MatchedTheme is
            // null, the property access below throws.
            if (theme is WindowsOSTheme)
            {
                theme = (theme as WindowsOSTheme).MatchedTheme;
            }

            // The style is compared exactly and is case-sensitive. Any other style name, or none
            // at all, counts as not high contrast.
            if (theme.CanvasThemeStyle != null)
            {
                if (
                    theme.CanvasThemeStyle.Equals("HCB") || theme.CanvasThemeStyle.Equals("BELIZE_HCW") || theme.CanvasThemeStyle.Equals("BELIZE_HCB") || theme.CanvasThemeStyle.Equals("SAP_HCB") || theme.CanvasThemeStyle.Equals("SAP_HCW"))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Returns true if the current theme is a high contrast theme like SAP_HCW, SAP_HCB or a custom theme
        /// which is matching a high contrast theme.
        /// This method checks only for the standard themes and not NWBC themes.
        /// </summary>
        public static bool IsHighContrastStandardTheme(this Theme theme)
        {
            // As above, the OS theme is first resolved to its matched theme.
            if (theme is WindowsOSTheme)
            {
                theme = (theme as WindowsOSTheme).MatchedTheme;
            }

            // Only built-in themes qualify, so backend and custom themes with a high-contrast
            // style return false here.
            if (theme is NwbcBuiltInTheme)
            {
                if (theme.CanvasThemeStyle != null)
                {
                    if (
                        theme.CanvasThemeStyle.Equals("HCB") || theme.CanvasThemeStyle.Equals("BELIZE_HCW") || theme.CanvasThemeStyle.Equals("BELIZE_HCB") || theme.CanvasThemeStyle.Equals("SAP_HCB") || theme.CanvasThemeStyle.Equals("SAP_HCW"))
                    {
                        return true;
                    }
                }   
            }
            return false;
        }

        /// <summary>
        /// Checks whether the theme is a backend theme. If not it is just a NWBC theme.
        /// </summary>
        public static bool IsBackendTheme(this Theme theme)
        {
            // The result depends only on the runtime type, not on the theme's style or name.
            if (theme is BackendTheme)
            {
                return true;
            }
            return false;
        }
    }
}
