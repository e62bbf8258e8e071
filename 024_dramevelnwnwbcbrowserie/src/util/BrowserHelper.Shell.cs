namespace dramevel.nw.nwbc.browser.ie.util
{
    using dramevel.nw.nwbc.model.runtime;

    public sealed partial class BrowserHelper
    {
        /// <summary>
        /// Adds a "name=value" parameter to the url's query ('?' for the first parameter, '&amp;' after others),
        /// ahead of any "#" fragment: ("http://h/p?a=1#x", "b=2") gives "http://h/p?a=1&amp;b=2#x".
        /// </summary>
        public static void AddUrlParameter(ref string url, string parameter) => BaseUrlUtil.AddUrlParameter(ref url, parameter);

        /// <summary>Whether the url is one of the portal's (its path runs through the portal runtime, /irj/).</summary>
        public static bool IsPortalUrl(string url) => BaseUrlUtil.IsPortalUrl(url);
    }
}
