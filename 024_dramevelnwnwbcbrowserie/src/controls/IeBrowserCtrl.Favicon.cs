/*
 * Finds a page's icon url. ScanDocumentForFavicon reads the document text on the calling thread,
 * then FindFaviconUrl scans it on the thread pool with two regexes, one for link tags and one for
 * their rel and href attributes. A failed read leaves the text null, which scans as empty and
 * falls back to the server's /favicon.ico.
 */
namespace dramevel.nw.nwbc.browser.ie.controls
{
    using System;
    using System.Text.RegularExpressions;
    using System.Threading.Tasks;

    public partial class IeBrowserCtrl
    {
        /// <summary>
        /// Matches each &lt;link ...&gt; tag up to its first &gt;, case-insensitively, so a &gt;
        /// inside an attribute value ends the match early.
        /// </summary>
        private static readonly Regex __linkTag = new Regex("<link\\b[^>]*>", RegexOptions.IgnoreCase);
        /// <summary>
        /// Group 1 is the attribute name, and the value is in group 3 if double-quoted, group 4 if
        /// single-quoted, or group 5 if unquoted.
        /// </summary>
        private static readonly Regex __attribute = new Regex("\\b(rel|href)\\s*=\\s*(\"([^\"]*)\"|'([^']*)'|([^\\s>]+))", RegexOptions.IgnoreCase);

        /// <summary>
        /// The url of the page's icon: the first &lt;link rel="...icon..." href&gt; of the document, else /favicon.ico of
        /// the page's server; null for a page without a server (about:, res:). The text is read now, the scan runs in the
        /// background.
        /// </summary>
        private Task<string> ScanDocumentForFavicon(string url)
        {
            string html = null;
            try
            {
                // Any exception from the read leaves html null.
                html = _axBrowserCtrl.GetDocumentText();
            }
            catch (Exception)
            {
            }
            return Task.Run(() => FindFaviconUrl(url, html));
        }

        private static string FindFaviconUrl(string url, string html)
        {
            // Only absolute http or https urls get an icon; about:blank, for example, returns
            // null.
            if (!Uri.TryCreate(url, UriKind.Absolute, out var page) || (page.Scheme != Uri.UriSchemeHttp && page.Scheme != Uri.UriSchemeHttps))
            {
                return null;
            }
            foreach (Match link in __linkTag.Matches(html ?? ""))
            {
                string rel = null, href = null;
                foreach (Match attribute in __attribute.Matches(link.Value))
                {
                    var value = attribute.Groups[3].Success ? attribute.Groups[3].Value : attribute.Groups[4].Success ? attribute.Groups[4].Value : attribute.Groups[5].Value;
                    // A later rel or href in the same tag overwrites an earlier one.
                    if (attribute.Groups[1].Value.Equals("rel", StringComparison.OrdinalIgnoreCase))
                        rel = value;
                    else
                        href = value;
                }
                // The rel test is a substring match, so "shortcut icon" and "apple-touch-icon"
                // both count; href resolves against the page, so for a page at /p/x.html,
                // "img/a.ico" becomes /p/img/a.ico on the same server.
                if (rel != null && href != null && rel.IndexOf("icon", StringComparison.OrdinalIgnoreCase) >= 0
                    && Uri.TryCreate(page, href, out var icon))
                {
                    return icon.AbsoluteUri;
                }
            }
            // The path is root-relative, so a page at /p/x.html yields /favicon.ico on the same
            // server and port.
            return new Uri(page, "/favicon.ico").AbsoluteUri;
        }
    }
}
