/*
 * Checks how UiUtil strips a session parameter from a URL and how CssParser splits a theme style
 * sheet into rules and typed attributes.
 */
using System.Linq;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util.CSSParser;
using Xunit;

namespace NwbcUiUtil.Tests
{
    public class UiUtilTests
    {
        /// <summary>
        /// Cases: a first parameter hands "?" to the next one, and a middle or last parameter goes
        /// with its "&amp;". A sole parameter leaves no "?", and an absent pattern leaves the URL
        /// unchanged.
        /// </summary>
        [Theory]
        [InlineData("http://h/p?sap-ext-sid=abc&x=1", "sap-ext-sid=", "?", "http://h/p?x=1")]
        [InlineData("http://h/p?x=1&sap-ep-tstamp=2&y=3", "sap-ep-tstamp=", "&", "http://h/p?x=1&y=3")]
        [InlineData("http://h/p?x=1&sap-nwbc-context=2", "sap-nwbc-context=", "&", "http://h/p?x=1")]
        [InlineData("http://h/p?sap-ext-sid=abc", "sap-ext-sid=", "?", "http://h/p")]
        [InlineData("http://h/p?x=1", "sap-wd-tstamp=", "&", "http://h/p?x=1")]
        public void RemovesASessionParameterFromTheUrl(string url, string pattern, string separator, string expected)
        {
            Assert.Equal(expected, UiUtil.RemovePattern(url, pattern, separator));
        }

        [Fact]
        public void ReadsTheRulesOfAThemeStyleSheet()
        {
            // The comment is skipped. A data URL containing braces stays one value, and a rule
            // with two selectors becomes one rule per class.
            CssDocument css = CssParser.ParseText(
                "/* theme */ .sapThemeMetaData-Base { background-image: url('data:text/plain;utf-8,{}'); }\n" +
                ".nwbc-branding-image, .other { background-image: url(\"logo.png\"); height: 40px; background-position: left !important }\n" +
                ".sapFontSize { font-size: 0.875 }");

            Assert.Equal(new[] { "sapThemeMetaData-Base", "nwbc-branding-image", "other", "sapFontSize" }, css.Rules.Select(r => r.Class));
            Attribute meta = css.Rules[0].Attributes.Single();
            Assert.Equal(Attribute.ValueType.URL, meta.Type);
            Assert.Equal("data:text/plain;utf-8,{}", meta.Value);

            var branding = css.Rules[1].Attributes;
            Assert.Equal("logo.png", branding[0].Value);
            // "40px" is read as the number 40 without its unit.
            Assert.Equal(Attribute.ValueType.Number, branding[1].Type);
            Assert.Equal(40.0, branding[1].Value);
            Assert.Equal(Attribute.ValueType.String, branding[2].Type);
            // "!important" is dropped from the string value.
            Assert.Equal("left", branding[2].Value);
            // Both classes of the shared rule hold the same attribute list instance.
            Assert.Same(branding, css.Rules[2].Attributes);
            Assert.Equal(0.875, css.Rules[3].Attributes[0].Value);
        }
    }
}
