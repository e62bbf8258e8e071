using System.Collections.Specialized;
using System.Text;
using System.Text.RegularExpressions;

namespace dramevel.nw.nwbc.browser.chromium.util
{
    /// <summary>Finds the character set of a response, from its Content-Type header or the document's meta tags.</summary>
    internal static class CharsetHelper
    {
        private static readonly Regex MetaCharset = new Regex(@"<meta\b[^>]*?charset\s*=\s*[""']?\s*([\w:.-]+)", RegexOptions.IgnoreCase);
        private static readonly Regex HeaderCharset = new Regex(@"charset\s*=\s*[""']?([\w:.-]+)", RegexOptions.IgnoreCase);

        /// <summary>Whether the response filters decode documents in their own character set (else always UTF-8).</summary>
        public static bool UseDynamicEncoding { get; set; } = true;

        /// <summary>The charset named in a document's meta charset or http-equiv Content-Type tag; null when none.</summary>
        public static string GetCharsetFromHtmlDocument(string html)
        {
            var match = MetaCharset.Match(html ?? "");
            return match.Success ? match.Groups[1].Value : null;
        }

        /// <summary>The charset of the response's Content-Type header; null when it names none.</summary>
        public static string GetCharsetFromResponseHeader(NameValueCollection headers)
        {
            var match = HeaderCharset.Match(headers?["Content-Type"] ?? "");
            return match.Success ? match.Groups[1].Value : null;
        }

        /// <summary>The encoding of the charset; UTF-8 when it is empty or unknown.</summary>
        public static Encoding GetEncodingWithFallback(string charset)
        {
            if (!string.IsNullOrEmpty(charset))
            {
                try
                {
                    return Encoding.GetEncoding(charset);
                }
                catch (System.ArgumentException)
                {
                }
            }
            return Encoding.UTF8;
        }
    }
}
