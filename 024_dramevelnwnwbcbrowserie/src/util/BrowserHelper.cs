namespace dramevel.nw.nwbc.browser.ie.util
{
    using SHDocVw;
    using System;
    using System.Collections.Specialized;
    using System.Diagnostics.CodeAnalysis;
    using System.Text;

    using dramevel.nw.nwbc.util;
    using dramevel.nw.nwbc.util.trace;

    /// <summary>
    /// Browser Helper Functions
    /// </summary>
    public sealed partial class BrowserHelper
    {

        /// <summary>
        /// Content Type URL Encoded
        /// </summary>
        public const string CONTENT_TYPE_URL_ENCODED = "Content-Type: application/x-www-form-urlencoded";

        /// <summary>
        /// SAP User Agent
        /// </summary>
        public const string SAP_USER_AGENT_HEADER = "sap-user-agent: nwbc/3.0";

        /// <summary>
        /// Create Headers
        /// </summary>
        /// <param name="headers"></param>
        /// <returns>headers string</returns>
        public static String CreateHeaders(params string[] headers)
        {
            // Null or empty entries are skipped. Any other entry gets CRLF unless it already ends
            // in "\n", e.g. ("a: 1", null, "b: 2\r\n") gives "a: 1\r\nb: 2\r\n".
            StringBuilder sb = new StringBuilder();
            foreach (string header in headers)
            {
                if (!string.IsNullOrEmpty(header))
                {
                    sb.Append(header);
                    if (!header.EndsWith("\n"))
                    {
                        sb.Append("\r\n");
                    }
                }
            }

            string headerString = sb.ToString();
            if (!string.IsNullOrEmpty(headerString))
            {
                return headerString;
            }
            // Returns null rather than an empty string when no header was added.
            return null;
        }

        /// <summary>
        /// Stops the navigation and rendering of the browser::
        /// </summary>
        public static void StopOnWrappedBrowser(object shdocvw_browser)
        {
            // The cast throws InvalidCastException unless the object is an SHDocVw
            // InternetExplorer.
            InternetExplorer ctrl = (InternetExplorer)shdocvw_browser;

            ctrl.Stop();
        }

        /// <summary>
        /// Methods removes the passed URL parameter (paramName). 
        /// </summary>
        /// <param name="url">The target URL</param>
        /// <param name="paramName">The Url parameter which should be removed.</param>
        public static void RemoveUrlParameter(ref string url, string paramName)
        {
            try
            {
                Uri uri = ConvertUtils.CreateUriAndDotEscape(url);
                if (uri == null)
                {
                    return;
                }

                NameValueCollection queryParams = ConvertUtils.ParseQueryString(uri.Query, false);
                string paramValue = queryParams.Get(paramName);
                // The first query key has no "&" in front of it. An empty query makes GetKey(0)
                // throw, which the catch below logs, and url keeps its value.
                string secondParam = queryParams.GetKey(0);
                string separator = "&";
                if (secondParam != null && secondParam.Equals(paramName))
                {
                    separator = "";
                }
                if (!string.IsNullOrEmpty(paramValue))
                {
                    // Example: "?a=1&b=2" without "b" removes "&b=2", and without "a" removes
                    // "a=1". Replace removes every occurrence of this text in the whole URL. An
                    // empty value removes nothing.
                    string searchSt = separator + paramName + "=" + paramValue;
                    url = url.Replace(searchSt, "");
                }
            }
            catch (Exception ex)
            {
                Log.LogException(ex, "Failed replace parameter in the URL in BrowserStuff.RemoveUrlParameter");
            }
        }

        /// <summary>
        /// Check if the url contains the value 'true' for the parameter paramName
        /// </summary>
        /// <param name="url"></param>
        /// <param name="paramName"></param>
        /// <returns></returns>
        public static bool IsUrlParameter(string url, string paramName)
        {
            try
            {
                // Only well-formed absolute URLs are inspected; anything else yields false.
                if (Uri.IsWellFormedUriString(url, UriKind.Absolute))
                {
                    Uri uri = ConvertUtils.CreateUriAndDotEscape(url);
                    if (uri != null)
                    {
                        NameValueCollection queryParams = ConvertUtils.ParseQueryString(uri.Query, false);
                        string paramValue = queryParams.Get(paramName);
                        if (paramValue.IsSet())
                        {
                            // "true" or "x" in any letter case counts as set, e.g. "X" gives true;
                            // other values give false.
                            if (paramValue.ToLowerInvariant() == "true" ||
                                paramValue.ToLowerInvariant() == "x")
                            {
                                return true;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.LogException(ex, "Failed searching parameter in the URL in BrowserStuff.ContainsUrlParameter");
            }
            return false;
        }

        /// <summary>
        /// Unescape a file URL that has been set
        /// </summary>
        /// <param name="url"></param>
        /// <returns>True if the URL has been changed, false if not</returns>
        public static bool UnescapeFileUrl(ref string url)
        {
            // A relative or malformed URL makes this throw, and nothing here catches it.
            Uri currentUri = new Uri(url);
            if (currentUri.Scheme == Uri.UriSchemeFile)
            {
                // Unescapes the whole string, so "%20" becomes a space.
                url = Uri.UnescapeDataString(url);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns Absolute URI that corresponds to the URI instance
        /// </summary>
        public static void EncodeAbsoluteUrl(ref string url)
        {
            try
            {
                // AbsoluteUri is the escaped form. On failure the error is logged and url keeps
                // its input value.
                var uri = new Uri(url, UriKind.Absolute);
                url = uri.AbsoluteUri;
            }
            catch (Exception ex)
            {
                Log.LogException(ex, "Failed encode absolute url in BrowserUtil");
            }
        }

        /// <summary>
        /// Computes the the Browser Emulation Value for a given Internet Explorer Version 
        /// </summary>
        /// <param name="ieVersion">Example: 8.0.7600.16385</param>
        /// <returns>8000 or, on unknown version, 0</returns>
        public static int GetBrowserEmulationValueFromIeVersion(string ieVersion)
        {
            // Takes the one- or two-digit major version and appends "000": "8.0.7600.16385" gives
            // 8000 and "11.0.9600" gives 11000. A dot at index 0, past index 2, or no dot at all
            // gives 0.
            if (ieVersion == "<unknown>")
            {
                return 0;
            }

            int dotPosition = ieVersion.IndexOf(".");
            if (dotPosition > 2 || dotPosition < 1)
            {
                return 0;
            }
            else
            {
                ieVersion = ieVersion.Substring(0, dotPosition);
                ieVersion = ieVersion + "000";
                // Throws FormatException if the major part is not digits, e.g. "a.1". ieVersion
                // must not be null.
                return Convert.ToInt32(ieVersion);
            }
        }
    }
}
