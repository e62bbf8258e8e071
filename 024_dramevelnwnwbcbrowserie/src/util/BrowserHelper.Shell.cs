namespace dramevel.nw.nwbc.browser.ie.util
{
    using dramevel.nw.nwbc.runtime.implementation;
    // The runtime's url helper (this namespace has a RuntimeUtil of its own).
    using RuntimeUrlUtil = dramevel.nw.nwbc.runtime.implementation.RuntimeUtil;

    public sealed partial class BrowserHelper
    {
        /// <summary>
        /// Adds a "name=value" parameter to the url's query ('?' for the first parameter, '&amp;' after others),
        /// ahead of any "#" fragment: ("http://h/p?a=1#x", "b=2") gives "http://h/p?a=1&amp;b=2#x".
        /// </summary>
        public static void AddUrlParameter(ref string url, string parameter) => RuntimeUrlUtil.AddUrlParameter(ref url, parameter);

        /// <summary>Whether the url is one of the portal's (its path runs through the portal runtime, /irj/).</summary>
        public static bool IsPortalUrl(string url) => FederatedRuntimeUtil.IsPortalUrl(url);
    }
}
