namespace dramevel.nw.nwbc.browser.ie.util
{
    using System;

    public sealed partial class BrowserHelper
    {
        /// <summary>
        /// Adds a "name=value" parameter to the url's query ('?' for the first parameter, '&amp;' after others),
        /// ahead of any "#" fragment: ("http://h/p?a=1#x", "b=2") gives "http://h/p?a=1&amp;b=2#x".
        /// </summary>
        public static void AddUrlParameter(ref string url, string parameter)
        {
            var hash = url.IndexOf('#');
            var fragment = hash >= 0 ? url.Substring(hash) : "";
            var head = hash >= 0 ? url.Substring(0, hash) : url;
            var separator = head.IndexOf('?') < 0 ? "?" : head.EndsWith("?") || head.EndsWith("&") ? "" : "&";
            url = head + separator + parameter + fragment;
        }

        /// <summary>Whether the url is one of the portal's (its path runs through the portal runtime, /irj/).</summary>
        public static bool IsPortalUrl(string url)
        {
            return Uri.TryCreate(url, UriKind.Absolute, out var uri)
                   && uri.AbsolutePath.IndexOf("/irj/", StringComparison.OrdinalIgnoreCase) >= 0;
        }
    }
}
