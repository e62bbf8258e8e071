using System;
using System.Linq;
using System.Runtime.InteropServices;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.runtime.implementation
{
    /// <summary>
    /// Which pages the program trusts: a connection's list of URL prefixes (its white list) and the security zone
    /// of a URL (local machine, intranet, trusted, internet).
    /// </summary>
    public static class SecurityUtil
    {
        public enum Zone
        {
            LOCAL_MACHINE = 0,
            INTRANET = 1,
            TRUSTED = 2,
            INTERNET = 3,
            RESTRICTED = 4,
        }

        /// <summary>Finds the zone of a URL by its host: the local machine, a host without domain (intranet), else the internet.</summary>
        public static class InternetSecurityManager
        {
            public static Zone GetIeZone(string url)
            {
                Uri uri = ConvertUtils.CreateUriAndDotEscape(url);
                if (uri == null)
                {
                    return Zone.INTERNET;
                }

                if (uri.IsFile || uri.IsLoopback)
                {
                    return Zone.LOCAL_MACHINE;
                }

                return uri.Host.Contains('.') ? Zone.INTERNET : Zone.INTRANET;
            }
        }

        public static Zone GetZone(string url) => InternetSecurityManager.GetIeZone(url);

        /// <summary>True when the connection names no URL prefixes (every page is allowed then).</summary>
        public static bool IsWhiteListEmpty(Connection connection) =>
            connection?.BaseUrlPrefixes == null || !connection.BaseUrlPrefixes.Any(p => p.IsSet());

        /// <summary>A URL is allowed when the white list is empty, when it is on the connection's server, or when it starts with a listed prefix.</summary>
        public static bool IsUrlOkUsingNwbcWhitelist(string url, Connection connection)
        {
            if (IsWhiteListEmpty(connection) || !url.IsSet() || url.StartsWith("about:", StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }

            if (connection.Url.IsSet() && SameServer(url, connection.Url))
            {
                return true;
            }

            return connection.BaseUrlPrefixes.Any(p => p.IsSet() && url.StartsWith(p, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>A GUI link is accepted from the local machine, the intranet and trusted sites, and from the connection's own server.</summary>
        public static bool IsSapguiUrlOkUsingIeZoneModel(Connection connection, string url) =>
            GetZone(url) <= Zone.TRUSTED || (connection?.Url != null && SameServer(url, connection.Url));

        /// <summary>Whether both URLs are on one server (scheme, host and port).</summary>
        internal static bool SameServer(string url1, string url2)
        {
            Uri a = ConvertUtils.CreateUriAndDotEscape(url1);
            Uri b = ConvertUtils.CreateUriAndDotEscape(url2);
            return a != null && b != null && a.Scheme == b.Scheme && string.Equals(a.Authority, b.Authority, StringComparison.OrdinalIgnoreCase);
        }
    }

    /// <summary>Whether a screen reader runs (the views then announce their changes).</summary>
    public static class ScreenReader
    {
        private const int SPI_GETSCREENREADER = 0x0046;

        [DllImport("user32.dll")]
        private static extern bool SystemParametersInfo(int uiAction, int uiParam, ref bool pvParam, int fWinIni);

        public static bool IsRunning
        {
            get
            {
                bool running = false;
                try
                {
                    SystemParametersInfo(SPI_GETSCREENREADER, 0, ref running, 0);
                }
                catch (DllNotFoundException)
                {
                }
                catch (EntryPointNotFoundException)
                {
                }

                return running;
            }
        }
    }
}
