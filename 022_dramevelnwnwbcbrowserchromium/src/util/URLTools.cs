namespace dramevel.nw.nwbc.browser.chromium.util
{
    internal static class URLTools
    {
        /// <summary>
        /// Appends a query parameter: <paramref name="key"/> is the name with its '=' ("sid="), so "a.js" becomes
        /// "a.js?sid=x" and "a.js?sid=x" becomes "a.js?sid=x&amp;type=y". The value goes in as it is.
        /// </summary>
        public static void AppendToUrl(string key, string value, ref string url)
        {
            url += (url.Contains("?") ? "&" : "?") + key + value;
        }
    }
}
