/*
 * Checks that ThemeParser reads theme variables and theme info into ThemeData. It also checks that
 * ThemeDataMapping accepts only CSS colour values. Parsed colours are compared as packed ARGB
 * integers.
 */
using System.Collections.Generic;
using System.IO;
using NwbcThemes.ColorMappingUtil;
using Xunit;

namespace NwbcThemes.Tests
{
    public class ThemeDataTests
    {
        [Fact]
        public void ParsesTheVariablesAndTheThemeInfo()
        {
            // Only flat string values become colours. The nested object is left out, and
            // sapCompanyLogo goes into CompanyLogo.
            ThemeData data = ThemeParser.Instance.ParseJson(
                "{\"sapBrandColor\":\"#0a6ed1\",\"sapCompanyLogo\":\"url('logo.png')\",\"sapFontSize\":\"14px\",\"nested\":{\"a\":1}}");
            Assert.Equal("#0a6ed1", data.Colors["sapBrandColor"]);
            Assert.Equal("url('logo.png')", data.CompanyLogo.Value);
            Assert.Null(data.BackgroundImage.Value);
            Assert.False(data.Colors.ContainsKey("nested"));

            // The info JSON fills the same ThemeData instance, and BaseTheme takes the first
            // Extends entry.
            ThemeParser.Instance.ParseThemeInfoJson("{\"Name\":\"My theme\",\"Extends\":[\"theming.sap_horizon\",\"base\"]}", data);
            Assert.Equal("My theme", data.ThemeName);
            Assert.Equal("theming.sap_horizon", data.BaseTheme);
        }

        [Fact]
        public void ShippedVariablesOfTheJsonThemesAreColours()
        {
            // Walks from the test output folder to the theme sources, so the test depends on that
            // folder layout.
            string root = Path.Combine(Path.GetDirectoryName(typeof(ThemeDataTests).Assembly.Location), "../../042_NwbcThemes/src");
            foreach (string theme in new[] { "THEME_ID_MORNING_HORIZON", "THEME_ID_EVENING_HORIZON", "THEME_ID_SAP_HCB", "THEME_ID_SAP_HCW" })
            {
                ThemeData data = ThemeParser.Instance.Parse(Path.Combine(root, theme, "resources", "variables.json"));
                // Equal counts mean every variable in the shipped file parsed as a colour.
                Assert.Equal(data.Colors.Count, ThemeDataMapping.ColorValues(data.Colors).Count);
                Assert.Contains("sapShellWindowBackgroundColor", data.Colors.Keys);
            }
        }

        /// <summary>
        /// Worked cases: "#fff" doubles each digit and adds alpha FF. "#0a6ed180" moves its
        /// trailing alpha 80 to the top byte. rgba alpha 0.15 times 255 is 38.25, which gives 0x26,
        /// and surrounding spaces are ignored.
        /// </summary>
        [Theory]
        [InlineData("#0A6ED1", 0xFF0A6ED1u)]
        [InlineData("#fff", 0xFFFFFFFFu)]
        [InlineData("#0a6ed180", 0x800A6ED1u)]
        [InlineData(" rgba(0, 0, 0, 0.15) ", 0x26000000u)]
        [InlineData("rgb(255,0,16)", 0xFFFF0010u)]
        [InlineData("transparent", 0u)]
        public void ReadsCssColours(string value, uint argb)
        {
            uint result;
            Assert.True(ThemeDataMapping.TryParseColor(value, out result));
            Assert.Equal(argb, result);
        }

        /// <summary>
        /// These are rejected: five hex digits, rgba without alpha, alpha above 1, a channel above
        /// 255, and non-colour values such as sizes and URLs.
        /// </summary>
        [Theory]
        [InlineData("14px")]
        [InlineData("#12345")]
        [InlineData("rgba(0,0,0)")]
        [InlineData("rgba(0,0,0,2)")]
        [InlineData("rgb(256,0,0)")]
        [InlineData("url('a.png')")]
        public void LeavesOutValuesThatAreNoColours(string value)
        {
            uint result;
            Assert.False(ThemeDataMapping.TryParseColor(value, out result));
            // ColorValues drops entries that fail TryParseColor instead of throwing.
            Assert.Empty(ThemeDataMapping.ColorValues(new Dictionary<string, string> { { "x", value } }));
        }
    }
}
