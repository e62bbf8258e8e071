/*
 * Checks the per-site security settings and the zoom step table of the Chromium control.
 * SecuritySettingState derives a state for a URL from its default state and a host whitelist.
 * ZoomHandler walks a fixed list of percentages and can be re-synchronised to a zoom set
 * elsewhere.
 */
using CefSharp;
using dramevel.nw.nwbc.browser.chromium.util;
using Xunit;

namespace NwbcBrowserChromium.Tests
{
    public class RuleTests
    {
        [Fact]
        public void SecuritySettingAllowsOnlyWhitelistedPagesOnceEnabledAndNeverWhenDisabled()
        {
            var images = new SecuritySettingState(SecuritySettingType.Images, CefState.Enabled, new[] { "*.example.com" });
            // Enabled plus a whitelist allows listed hosts only. The wildcard match ignores case,
            // and the res: page stays enabled although it has no whitelisted host.
            Assert.Equal(CefState.Enabled, images.GetStateForUrl("https://www.Example.com/app"));
            Assert.Equal(CefState.Disabled, images.GetStateForUrl("https://other.org/"));
            Assert.Equal(CefState.Enabled, images.GetStateForUrl("res://nwbc.exe/help.html"));

            var scripts = new SecuritySettingState(SecuritySettingType.Javascript, CefState.Disabled, new[] { "example.com" });
            // A Disabled default is not lifted by a whitelist hit.
            Assert.Equal(CefState.Disabled, scripts.GetStateForUrl("https://www.example.com/"));
            Assert.Equal(CefState.Enabled, new SecuritySettingState(SecuritySettingType.Javascript, CefState.Enabled, new[] { "" }).GetStateForUrl("https://other.org/"));
        }

        [Fact]
        public void SecuritySettingWhitelistMatchesTheHostNotTheRestOfTheUrl()
        {
            var scripts = new SecuritySettingState(SecuritySettingType.Javascript, CefState.Enabled, new[] { "*.example.com" });
            Assert.Equal(CefState.Enabled, scripts.GetStateForUrl("https://example.com/"));
            // Only the host is compared, so the whitelisted name inside the query misses, and so
            // does a host that merely ends in 'example.com' without a dot before it.
            Assert.Equal(CefState.Disabled, scripts.GetStateForUrl("https://other.org/?back=www.example.com"));
            Assert.Equal(CefState.Disabled, scripts.GetStateForUrl("https://notexample.com/"));
        }

        [Fact]
        public void ZoomStepsStopAtTheirEndsAndFollowAZoomSetElsewhere()
        {
            var zoom = new ZoomHandler();
            int scale = 0;
            for (int i = 0; i < 10; i++)
            {
                zoom.GetZoomLevel(ZoomDirection.Up, out scale);
            }
            // Ten steps up from 100 reach the top step, 400; one more step reports false.
            Assert.Equal(400, scale);
            Assert.False(zoom.GetZoomLevel(ZoomDirection.Up, out scale));

            // 130 lies between steps: one step down lands on 125, the step below it, and Reset
            // returns 100.
            zoom.UpdateCurrentStep(130);
            Assert.True(zoom.GetZoomLevel(ZoomDirection.Down, out scale));
            Assert.Equal(125, scale);
            Assert.True(zoom.GetZoomLevel(ZoomDirection.Reset, out scale));
            Assert.Equal(100, scale);
        }
    }
}
