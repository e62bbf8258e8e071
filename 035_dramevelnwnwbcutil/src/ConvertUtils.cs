namespace dramevel.nw.nwbc.util
{
    using System;
    using System.Collections.Specialized;
    using System.Security;
    using System.Text;
    using System.Web;

    /// <summary>
    /// Conversions shared by the NWBC parts: URL and XML encoding, Base64, query strings.
    /// </summary>
    public static class ConvertUtils
    {
        public static string UrlEncode(string value)
        {
            return value == null ? null : HttpUtility.UrlEncode(value);
        }

        public static string UrlDecode(string value)
        {
            return value == null ? null : HttpUtility.UrlDecode(value);
        }

        /// <summary>Escapes the five XML special characters; null gives an empty string.</summary>
        public static string EncodeForXml(string value)
        {
            return value == null ? "" : SecurityElement.Escape(value);
        }

        public static string EncodeForXml(SecureString value)
        {
            return EncodeForXml(value.AsString());
        }

        public static string Base64Encode(string value)
        {
            return value == null ? null : Convert.ToBase64String(Encoding.UTF8.GetBytes(value));
        }

        public static string Base64Decode(string value)
        {
            return value == null ? null : Encoding.UTF8.GetString(Convert.FromBase64String(value));
        }

        /// <summary>
        /// An absolute Uri for the text, or null when the text is no valid absolute URL. Dots in the path stay
        /// as they are written (the original string is kept for ToString).
        /// </summary>
        public static Uri CreateUriAndDotEscape(string url)
        {
            Uri uri;
            return Uri.TryCreate(url, UriKind.Absolute, out uri) ? uri : null;
        }

        /// <summary>
        /// Splits a query ("?a=1&amp;b=2", the leading '?' is optional) into name/value pairs, URL-decoded
        /// when <paramref name="urlDecode"/> is set.
        /// </summary>
        public static NameValueCollection ParseQueryString(string query, bool urlDecode)
        {
            var result = new NameValueCollection();
            if (string.IsNullOrEmpty(query))
            {
                return result;
            }
            if (query[0] == '?')
            {
                query = query.Substring(1);
            }
            foreach (string pair in query.Split('&'))
            {
                if (pair.Length == 0)
                {
                    continue;
                }
                int eq = pair.IndexOf('=');
                string name = eq < 0 ? pair : pair.Substring(0, eq);
                string value = eq < 0 ? "" : pair.Substring(eq + 1);
                if (urlDecode)
                {
                    name = UrlDecode(name);
                    value = UrlDecode(value);
                }
                result.Add(name, value);
            }
            return result;
        }
    }
}
