using System;
using System.Linq;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.runtime;
using dramevel.nw.nwbc.nwbcruntime.util;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.canvas.browser
{
    /// <summary>How the shell prepares the URL of an application before a canvas opens it.</summary>
    public static class URLTools
    {
        /// <summary>Parameters that tie a URL to one server session.</summary>
        private static readonly string[] SessionParams = { "sap-contextid", "sap-sessioncmd", "sap-wd-cltwndid" };

        public static bool ContainsSessionParams(string url) =>
            url != null && SessionParams.Any(p => BaseUrlUtil.GetUrlParameterValue(url, p) != null);

        /// <summary>Drops the session parameters, so the URL opens a new session.</summary>
        public static void RemoveSessionParams(ref string url)
        {
            foreach (string name in SessionParams)
            {
                UrlTools.RemoveURLParamater(ref url, name);
            }
        }

        /// <summary>
        /// Completes a URL of a connection: a relative URL is taken relative to the connection's URL, and a URL of
        /// the connection's server gets the connection's client when it names none.
        /// </summary>
        public static void PimpSapUrl(ref string url, CanvasAppType canvasAppType, Connection connection)
        {
            if (url == null || connection == null || !Uri.TryCreate(connection.Url, UriKind.Absolute, out Uri baseUri))
            {
                return;
            }
            if (!Uri.TryCreate(url, UriKind.Absolute, out Uri uri))
            {
                if (!Uri.TryCreate(baseUri, url, out uri))
                {
                    return;
                }
                url = uri.AbsoluteUri;
            }
            if (uri.Scheme == baseUri.Scheme && uri.Port == baseUri.Port && string.Equals(uri.Host, baseUri.Host, StringComparison.OrdinalIgnoreCase)
                && connection.Client.IsSet() && BaseUrlUtil.GetUrlParameterValue(url, "sap-client") == null)
            {
                BaseUrlUtil.AddOrReplaceUrlParameter(ref url, "sap-client", connection.Client);
            }
        }

        /// <summary>
        /// Completes a URL of a connection known by its type and web path: a relative URL is taken relative to the web
        /// path, and a URL of an ABAP connection gets the theme of the web UI (the WUI mangling value) when it names none.
        /// </summary>
        public static void PimpSapUrl(ref string url, CanvasAppType canvasAppType, ConnectionType type, string webPath, string wuiMangling)
        {
            if (url == null)
            {
                return;
            }
            if (!Uri.TryCreate(url, UriKind.Absolute, out _) && Uri.TryCreate(webPath, UriKind.Absolute, out Uri baseUri)
                && Uri.TryCreate(baseUri, url, out Uri uri))
            {
                url = uri.AbsoluteUri;
            }
            if (type == ConnectionType.ABAP && wuiMangling.IsSet() && BaseUrlUtil.GetUrlParameterValue(url, "sap-theme") == null)
            {
                BaseUrlUtil.AddOrReplaceUrlParameter(ref url, "sap-theme", Uri.EscapeDataString(wuiMangling));
            }
        }

        /// <summary>Whether the URL is a javascript: URL that closes its window (window.close()).</summary>
        public static bool IsJavascriptWndClosingUrl(string url) =>
            url != null && url.StartsWith("javascript:", StringComparison.OrdinalIgnoreCase) && url.IndexOf("close(", StringComparison.OrdinalIgnoreCase) >= 0;

        /// <summary>
        /// Gives the time stamps in a URL's parameters (values of 13 digits: milliseconds since 1970) the current time,
        /// so a URL sent again is not answered from a cache.
        /// </summary>
        public static void UpdateTimestamps(ref string url)
        {
            if (url == null)
            {
                return;
            }
            string now = ((long)(DateTime.UtcNow - new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalMilliseconds).ToString();
            url = System.Text.RegularExpressions.Regex.Replace(url, @"(?<=[?&;][^=&#]+=)\d{13}(?=[&;#]|$)", now);
        }

        /// <summary>The theme, right-to-left and accessibility parameters of the shell's settings (ThemeManager.PrepareUrlForAcc).</summary>
        public static string PrepareUrlForAcc(string url, CanvasAppType canvasAppType, Connection connection, bool isIndexOrNewTabPage = false) =>
            ThemeManager.PrepareUrlForAcc(url, canvasAppType, connection, isIndexOrNewTabPage);

        /// <summary>Adds the logon language (the given one, else the connection's) to an HTTP URL that names none.</summary>
        public static string AddLanguageToUrl(string url, CanvasAppType canvasAppType, Connection connection, string language)
        {
            if (!language.IsSet())
            {
                language = connection?.Language;
            }
            if (language.IsSet() && url != null && url.StartsWith("http", StringComparison.OrdinalIgnoreCase)
                && BaseUrlUtil.GetUrlParameterValue(url, "sap-language") == null)
            {
                BaseUrlUtil.AddOrReplaceUrlParameter(ref url, "sap-language", Uri.EscapeDataString(language));
            }
            return url;
        }
    }
}
