/*
 * Checks BrowserHelper's string helpers for URL query parameters, request header joining, and the
 * emulation value derived from an IE version string.
 */
using dramevel.nw.nwbc.browser.ie.util;
using Xunit;

namespace NwbcBrowserIE.Tests
{
    public class BrowserHelperTests
    {
        [Fact]
        public void UrlParameters_AreAddedRemovedAndRead()
        {
            var url = "http://h/p?a=1#x";
            // The parameter is inserted before the fragment, joined with '&' when a query exists
            // and with '?' when none does.
            BrowserHelper.AddUrlParameter(ref url, "b=2");
            Assert.Equal("http://h/p?a=1&b=2#x", url);
            url = "http://h/p";
            BrowserHelper.AddUrlParameter(ref url, "b=2");
            Assert.Equal("http://h/p?b=2", url);

            url = "http://h/p?a=1&b=2";
            BrowserHelper.RemoveUrlParameter(ref url, "b");
            Assert.Equal("http://h/p?a=1", url);
            url = "http://h/p?a=1&b=2";
            BrowserHelper.RemoveUrlParameter(ref url, "a");
            // Removing the first parameter keeps the '&' of the following one, leaving '?&b=2'.
            Assert.Equal("http://h/p?&b=2", url);

            Assert.True(BrowserHelper.IsUrlParameter("http://h/p?x=X", "x"));
            Assert.False(BrowserHelper.IsUrlParameter("http://h/p?x=1", "x"));
            Assert.True(BrowserHelper.IsPortalUrl("http://h/irj/portal"));
            Assert.False(BrowserHelper.IsPortalUrl("http://h/sap/bc/gui"));
        }

        [Fact]
        public void CreateHeaders_AndEmulationValue()
        {
            // Each non-empty header ends with one CRLF, a null entry is skipped, and a CRLF
            // already present is not doubled. Nothing to join gives null.
            Assert.Equal("a: 1\r\nb: 2\r\n", BrowserHelper.CreateHeaders("a: 1", null, "b: 2\r\n"));
            Assert.Null(BrowserHelper.CreateHeaders("", null));
            // Major version 11 gives 11000; an unparsable version string gives 0.
            Assert.Equal(11000, BrowserHelper.GetBrowserEmulationValueFromIeVersion("11.0.9600"));
            Assert.Equal(0, BrowserHelper.GetBrowserEmulationValueFromIeVersion("<unknown>"));
        }
    }
}
