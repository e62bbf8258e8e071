using System;
using System.Collections.Generic;
using System.Linq;
using dramevel.nw.nwbc.util.cookiestore;
using dramevel.nw.nwbc.util.win32;

namespace dramevel.nw.nwbc.model.api.runtime
{
    public static partial class BcUtility
    {
        /// <summary>The cookies as one Cookie request header value ("a=1; b=2"); null when there are none.</summary>
        public static string AsCookieString(this List<ICookieData> cookies)
        {
            return cookies == null || cookies.Count == 0 ? null : string.Join("; ", cookies.Select(c => c.CookieHeader));
        }

        /// <summary>
        /// Hands the program's stored cookies for <paramref name="url"/> of the connection to the IE engine's cookie
        /// jar (WinINet), so the engine sends them with the connection's pages.
        /// </summary>
        public static void RefreshCookies(Connection connection, string url)
        {
            foreach (ICookieData cookie in connection.GetCookies(url) ?? new List<ICookieData>())
            {
                Native.InternetSetCookie(url, null, cookie.CookieHeader);
            }
        }
    }

    public abstract partial class Connection
    {
        /// <summary>The stored cookies the program's browsers send to <paramref name="url"/> of this connection.</summary>
        public List<ICookieData> GetCookies(string url)
        {
            return GetStoredCookies(url);
        }

        /// <summary>The program's stored cookies for <paramref name="url"/>, for a request that names no connection.</summary>
        public static List<ICookieData> GetStoredCookies(string url)
        {
            return CookieHandler.Instance.GetInternalCookieStore().GetCookieDatasForUrl(new Uri(url));
        }
    }
}
