namespace dramevel.nw.nwbc.util.cookiestore
{
    using System;
    using System.Globalization;
    using System.Net;

    /// <summary>
    /// The program's central cookie store (the browser controls keep theirs in step with it) and the parsing of
    /// Set-Cookie headers.
    /// </summary>
    public partial class CookieHandler
    {
        private static CookieHandler __instance;
        private readonly CookieStore _internalStore = new CookieStore("internal", true);

        public static CookieHandler Instance
        {
            get { return __instance ?? (__instance = new CookieHandler()); }
        }

        /// <summary>Raised when the user's browser session ends; session cookies are to be dropped then.</summary>
        public event EventHandler BrowserSessionEnded;

        /// <summary>The store of the cookies the program's own browsers share.</summary>
        public CookieStore GetInternalCookieStore()
        {
            return _internalStore;
        }

        /// <summary>
        /// The domain of the url's host made of its last <paramref name="labels"/> labels ("www.shop.example.com", 2:
        /// "example.com"); empty when the host has fewer labels.
        /// </summary>
        public static string GetCoverDomain(Uri url, int labels)
        {
            string[] parts = url.Host.Split('.');
            return parts.Length < labels ? "" : string.Join(".", parts, parts.Length - labels, labels);
        }

        /// <summary>
        /// Parses one Set-Cookie header value ("name=value; Path=/; Domain=.x; Expires=..; Max-Age=..; Secure; HttpOnly")
        /// sent by <paramref name="url"/>. Domain and path default to the url's host and path.
        /// </summary>
        public static Cookie ParseCookie(Uri url, string setCookieHeader)
        {
            string[] parts = setCookieHeader.Split(';');
            int eq = parts[0].IndexOf('=');
            var cookie = new Cookie
            {
                Name = (eq < 0 ? parts[0] : parts[0].Substring(0, eq)).Trim(),
                Value = eq < 0 ? "" : parts[0].Substring(eq + 1).Trim(),
                Domain = url.Host,
                Path = url.AbsolutePath.Substring(0, Math.Max(1, url.AbsolutePath.LastIndexOf('/'))),
            };
            for (int i = 1; i < parts.Length; i++)
            {
                string part = parts[i].Trim();
                int at = part.IndexOf('=');
                string name = (at < 0 ? part : part.Substring(0, at)).Trim().ToLowerInvariant();
                string value = at < 0 ? "" : part.Substring(at + 1).Trim();
                switch (name)
                {
                    case "path":
                        cookie.Path = value;
                        break;
                    case "domain":
                        cookie.Domain = value;
                        break;
                    case "secure":
                        cookie.Secure = true;
                        break;
                    case "httponly":
                        cookie.HttpOnly = true;
                        break;
                    case "max-age":
                        if (int.TryParse(value, out int seconds))
                        {
                            cookie.Expires = DateTime.Now.AddSeconds(seconds);
                        }
                        break;
                    case "expires":
                        if (cookie.Expires == DateTime.MinValue && DateTime.TryParse(value, CultureInfo.InvariantCulture,
                                DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out DateTime expires))
                        {
                            cookie.Expires = expires.ToLocalTime();
                        }
                        break;
                }
            }
            return cookie;
        }
    }
}
