/*
 * Builds built-in, Windows and backend themes and checks how their URL parameter values and
 * high-contrast flag are derived. A built-in theme's Web Dynpro value follows its theme URL value
 * until it is set explicitly, and RestoreInitialValue undoes that for one named property only. The
 * Windows theme answers from whatever theme ThemeManagerFacade.Implementor reports as matched. A
 * backend theme counts as high contrast through its base theme.
 */
using NwbcThemes;
using Xunit;

namespace NwbcThemes.Tests
{
    public class ThemeTests
    {
        private static NwbcBuiltInTheme Horizon()
        {
            // Returns a new instance on each call, which the equality check at the end relies on.
            return new NwbcBuiltInTheme(null, "THEME_ID_MORNING_HORIZON", "MORNING_HORIZON", "SAP Morning Horizon")
            {
                SapThemeUrlParameterValue = "sap_horizon"
            };
        }

        [Fact]
        public void WebDynproThemeFollowsTheSapThemeUntilABackendSetsItsOwn()
        {
            var theme = Horizon();
            Assert.Equal("sap_horizon", theme.WdaUrlParameterValue);

            // Both properties are overridden here, so the restore below can show that it touches
            // only the one it names.
            theme.WdaUrlParameterValue = "sap_backend@/theme";
            theme.BrowserServiceMapUrlParameterValue = "sap_backend@/theme";
            Assert.Equal("sap_backend@/theme", theme.WdaUrlParameterValue);

            theme.RestoreInitialValue("WdaUrlParameterValue");
            Assert.Equal("sap_horizon", theme.WdaUrlParameterValue);
            Assert.Equal("sap_backend@/theme", theme.BrowserServiceMapUrlParameterValue);
        }

        [Fact]
        public void WindowsThemeStandsForTheThemeTheManagerMatched()
        {
            var hcb = new NwbcBuiltInTheme(null, "THEME_ID_SAP_HCB", "BELIZE_HCB", "SAP High Contrast Black") { SapThemeUrlParameterValue = "sap_horizon_hcb" };
            var windows = new WindowsOSTheme(null, "THME_ID_MATCHED_WINDOWS", "", "THME_ID_MATCHED_WINDOWS");
            // Implementor is static, shared by every test. It is saved here and put back in
            // finally so later tests see the previous manager.
            var previous = ThemeManagerFacade.Implementor;
            try
            {
                ThemeManagerFacade.Implementor = new Manager(hcb);
                // MatchedTheme, IsHCB and the URL values are read through the current implementor
                // on each access. Swapping the implementor therefore changes the answers of the
                // same Windows theme object.
                Assert.Same(hcb, windows.MatchedTheme);
                Assert.True(windows.IsHCB);
                Assert.Equal("sap_horizon_hcb", windows.SapThemeUrlParameterValue);

                ThemeManagerFacade.Implementor = new Manager(Horizon());
                Assert.False(windows.IsHCB);
                Assert.Equal("sap_horizon", windows.WdaUrlParameterValue);
            }
            finally
            {
                ThemeManagerFacade.Implementor = previous;
            }
        }

        [Fact]
        public void BackendThemeIsHighContrastByItsBaseTheme()
        {
            var backend = new BackendTheme("ZMY_THEME", "My theme", "https://host/theme");
            Assert.False(backend.IsHCB);
            // Setting a high-contrast-black built-in theme as the base flips IsHCB to true.
            backend.BaseTheme = new NwbcBuiltInTheme(null, "THEME_ID_HIGH_CONTRAST_BLACK", "HCB", "HCB");
            Assert.True(backend.IsHCB);
            // Two separately built Horizon themes compare equal, so equality goes by content
            // rather than by reference. A backend theme never equals them.
            Assert.Equal(Horizon(), Horizon());
            Assert.NotEqual<Theme>(Horizon(), backend);
        }

        /// <summary>
        /// Stub manager in which only GetWindowsMatchedTheme returns a real theme. Every other
        /// member answers false or null.
        /// </summary>
        private class Manager : IThemeManager
        {
            private readonly Theme _matched;
            public Manager(Theme matched) { _matched = matched; }
            public Theme GetWindowsMatchedTheme() { return _matched; }
            public bool IsBelizeTheCurrentTheme() { return false; }
            public bool IsQuartzTheCurrentTheme() { return false; }
            public bool IsHorizonTheCurrentTheme() { return false; }
            public bool IsCorbuBlueCrystalTheCurrentTheme() { return false; }
            public bool IsHorizonTheCurrentWindowTheme() { return false; }
            public string GetThemeBelizeId() { return null; }
            public string GetThemeBelizeHcbId() { return null; }
            public string GetThemeBelizeHcwId() { return null; }
            public string GetThemeSapHcwId() { return null; }
            public string GetThemeSapHcbId() { return null; }
            public string GetThemeQuartzLightId() { return null; }
            public string GetThemeQuartzDarkId() { return null; }
            public string GetThemeMorningHorizonId() { return null; }
            public string GetThemeEveningHorizonId() { return null; }
            public string GetThemeHcbId() { return null; }
            public Theme GetDarkHighContrastTheme() { return null; }
            public Theme GetLightHighContrastTheme() { return null; }
            public Theme GetLightModeTheme() { return null; }
            public Theme GetDarkModeTheme() { return null; }
        }
    }
}
