/*
 * Checks NavigateData.AddHeaders: lines are split on CRLF or LF, a line without a colon and a null
 * argument add nothing, and a repeated name replaces the earlier value. HeaderString writes each
 * header back followed by CRLF.
 */
using dramevel.nw.nwbc.browser;
using Xunit;

namespace NwbcBrowser.Tests
{
    public class NavigateDataTests
    {
        [Fact]
        public void AddHeaders_TakesHeaderLines_LaterValueReplaces_HeaderStringWritesThemBack()
        {
            var data = new NavigateData { Url = "http://127.0.0.1/p", PostData = new byte[] { 97 } };
            data.AddHeaders("Content-Type: text/plain\r\nX-A: 1\nno colon\r\n");
            data.AddHeaders("X-A: 2");
            data.AddHeaders(null);

            Assert.Equal(2, data.Headers.Count);
            Assert.Equal("2", data.Headers["X-A"]);
            Assert.Equal("Content-Type: text/plain\r\nX-A: 2\r\n", data.HeaderString);
            Assert.Equal(new byte[] { 97 }, data.PostData);
        }
    }
}
