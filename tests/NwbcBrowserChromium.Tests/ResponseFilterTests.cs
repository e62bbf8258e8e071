/*
 * Feeds byte chunks through the Chromium response filters and collects what they write. Run makes
 * one Filter call with a fixed-size output buffer and checks that all input was consumed. Inject
 * repeats the call with null input while the filter reports NeedMoreData, so output larger than
 * one buffer is drained. The cases cover where the script tag is inserted, re-encoding by the
 * page's charset, a multibyte character split across chunks, per-filter charset state, and the
 * blocked-response message cut to the buffer.
 */
using System.IO;
using System.Linq;
using System.Text;
using CefSharp;
using dramevel.nw.nwbc.browser.chromium.Filters;
using Xunit;

namespace NwbcBrowserChromium.Tests
{
    public class ResponseFilterTests
    {
        /// <summary>
        /// The tag the injecting filter must produce for src 'sapbc-external.js?sid=x' and nonce
        /// 'n1', placed first in the head.
        /// </summary>
        private const string Script = "<script nonce=\"n1\" src=\"sapbc-external.js?sid=x\" type=\"text/javascript\"></script>";

        private static FilterStatus Run(IResponseFilter filter, byte[] input, int outputSize, MemoryStream collected)
        {
            var buffer = new byte[outputSize];
            // A null input stream only asks the filter to flush what it still holds. read must
            // equal the whole input, so a filter that leaves bytes unread fails here.
            var status = filter.Filter(input == null ? null : new MemoryStream(input), out long read, new MemoryStream(buffer), out long written);
            Assert.Equal(input?.Length ?? 0, read);
            collected.Write(buffer, 0, (int)written);
            return status;
        }

        private static string Inject(string page, int outputSize = 4096)
        {
            IResponseFilter filter = new InjectInlineScriptResponseFilter("sapbc-external.js?sid=x", "n1", null);
            var output = new MemoryStream();
            var status = Run(filter, Encoding.UTF8.GetBytes(page), outputSize, output);
            // NeedMoreData means output is still pending beyond the buffer; the loop ends on Done,
            // which is then asserted.
            while (status == FilterStatus.NeedMoreData)
            {
                status = Run(filter, null, outputSize, output);
            }
            Assert.Equal(FilterStatus.Done, status);
            return Encoding.UTF8.GetString(output.ToArray());
        }

        [Fact]
        public void ScriptGoesRightAfterTheHeadTagOrIntoANewHeadAfterTheHtmlTag()
        {
            Assert.Equal("<html><head>" + Script + "<title>t</title></head></html>", Inject("<html><head><title>t</title></head></html>"));
            // Without a head tag, a new head is opened right after the html start tag, and the
            // tag's attributes are kept.
            Assert.Equal("<html lang=\"en\"><head>" + Script + "</head><body>b</body></html>", Inject("<html lang=\"en\"><body>b</body></html>"));
            // With neither tag present, the new head goes at the very start.
            Assert.Equal("<head>" + Script + "</head>plain", Inject("plain"));
        }

        [Fact]
        public void OutputLargerThanTheBufferIsCarriedIntoFurtherCalls()
        {
            var page = "<html><head></head><body>" + new string('x', 100) + "</body></html>";
            // A 16-byte buffer forces a result of more than 200 bytes out over many calls; joined
            // up, it must equal the page with the script right after <head>.
            Assert.Equal(page.Replace("<head>", "<head>" + Script), Inject(page, 16));
        }

        [Fact]
        public void DocumentIsReencodedInTheCharsetOfItsMetaTag()
        {
            var latin1 = Encoding.GetEncoding("iso-8859-1");
            // With a null charset argument, the filter takes the charset from the meta tag. 'ü'
            // and 'ß' are one byte each in ISO-8859-1 and must come back as the same bytes.
            var page = "<html><head><meta charset=\"iso-8859-1\"></head><body>Grüße</body></html>";
            IResponseFilter filter = new InjectInlineScriptResponseFilter("a.js", "", null);
            var output = new MemoryStream();
            Assert.Equal(FilterStatus.Done, Run(filter, latin1.GetBytes(page), 4096, output));
            Assert.Contains("<body>Grüße</body>", latin1.GetString(output.ToArray()));
        }

        [Fact]
        public void CharacterSplitBetweenTwoChunksIsKept()
        {
            var bytes = Encoding.UTF8.GetBytes("<html><head></head><body>Grüße</body></html>");
            // Splits right after 0xC3, the lead byte of 'ü', so the first chunk ends mid-character
            // and the filter must hold that byte until the next chunk completes it.
            int split = System.Array.IndexOf(bytes, (byte)0xC3) + 1;
            IResponseFilter filter = new InjectInlineScriptResponseFilter("a.js", "", "utf-8");
            var output = new MemoryStream();
            Assert.Equal(FilterStatus.Done, Run(filter, bytes.Take(split).ToArray(), 4096, output));
            Assert.Equal(FilterStatus.Done, Run(filter, bytes.Skip(split).ToArray(), 4096, output));
            Assert.Contains("<body>Grüße</body>", Encoding.UTF8.GetString(output.ToArray()));
        }

        [Fact]
        public void EachResponseKeepsItsOwnCharsetWhileAnotherIsFiltered()
        {
            var latin1 = Encoding.GetEncoding("iso-8859-1");
            IResponseFilter first = new InjectInlineScriptResponseFilter("a.js", "", "iso-8859-1");
            // Created but never fed: the first filter's output must stay Latin-1 while a filter
            // with another charset exists.
            IResponseFilter second = new InjectInlineScriptResponseFilter("a.js", "", "utf-8");
            var output = new MemoryStream();
            Assert.Equal(FilterStatus.Done, Run(first, latin1.GetBytes("<html><head></head><body>Grüße</body></html>"), 4096, output));
            Assert.Contains("<body>Grüße</body>", latin1.GetString(output.ToArray()));
        }

        [Fact]
        public void BlockedResponseReplacesTheBodyByTheMessageOnceCutToTheBuffer()
        {
            IResponseFilter filter = new BlockedResponseFilter("Blocked by the administrator");
            var output = new MemoryStream();
            // The 28-byte message is cut to the 7-byte buffer, giving 'Blocked', and Done comes at
            // once. The later input adds nothing.
            Assert.Equal(FilterStatus.Done, Run(filter, Encoding.UTF8.GetBytes("<html>original</html>"), 7, output));
            Assert.Equal(FilterStatus.Done, Run(filter, Encoding.UTF8.GetBytes("more"), 64, output));
            Assert.Equal("Blocked", Encoding.UTF8.GetString(output.ToArray()));
        }
    }
}
