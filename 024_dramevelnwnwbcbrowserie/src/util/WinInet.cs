namespace dramevel.nw.nwbc.browser.ie.util
{
    using System;
    using System.Net;
    using dramevel.nw.nwbc.util.win32;

    /// <summary>The cookie jar of the IE engine (WinINet).</summary>
    internal static class WinInetHelper
    {
        /// <summary>Puts the cookie into the engine's jar for <paramref name="uri"/>, so the engine sends it.</summary>
        public static bool SetCookie(Uri uri, Cookie cookie)
        {
            var data = cookie.Value + "; path=" + (string.IsNullOrEmpty(cookie.Path) ? "/" : cookie.Path);
            if (!string.IsNullOrEmpty(cookie.Domain))
            {
                data += "; domain=" + cookie.Domain;
            }
            if (cookie.Expires != DateTime.MinValue)
            {
                data += "; expires=" + cookie.Expires.ToUniversalTime().ToString("R");
            }
            if (cookie.Secure)
            {
                data += "; secure";
            }
            return Native.InternetSetCookie(uri.GetLeftPart(UriPartial.Path), cookie.Name, data);
        }
    }

    internal static class RuntimeUtil
    {
        /// <summary>
        /// A url cut down to its path for a POST keeps the intent (the "#..." fragment) of the full url it came from:
        /// the fragment is added to <paramref name="url"/>, and <paramref name="intent"/> becomes the fragment's text
        /// (empty when the full url has none).
        /// </summary>
        public static void AddIntentIfNeeded(ref string url, ref string intent)
        {
            var hash = intent?.IndexOf('#') ?? -1;
            if (hash < 0)
            {
                intent = "";
                return;
            }
            if (url.IndexOf('#') < 0)
            {
                url += intent.Substring(hash);
            }
            intent = intent.Substring(hash + 1);
        }
    }

    internal static class FlagExtensions
    {
        /// <summary>Whether all bits of <paramref name="flag"/> are set in <paramref name="flags"/>.</summary>
        public static bool IsFlagSet(this uint flags, Enum flag)
        {
            var bits = Convert.ToUInt32(flag);
            return (flags & bits) == bits;
        }
    }
}
