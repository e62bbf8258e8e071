using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.runtime;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.cache;
using dramevel.nw.nwbc.util.trace;
using NwbcThemes;

namespace dramevel.nw.nwbc.uiutil.api
{
    public static partial class WebServiceUtil
    {
        /// <summary>The cache key under which the style sheet of the theme used last is kept (for the next start).</summary>
        internal const string LastUsedThemeCssKey = "LAST_USED_THEME_CSS";

        /// <summary>Months a downloaded theme style sheet is kept.</summary>
        private const int ThemeCacheMonths = 1;

        /// <summary>
        /// Downloads the style sheet of the first of the back end's themes that has one and keeps it in the theme cache
        /// (also as the theme used last). Returns the path of the kept file; null when no theme could be loaded.
        /// </summary>
        public static string LoadBackendThemeCss(List<BackendTheme> themes)
        {
            BackendTheme theme = themes?.FirstOrDefault(t => t.CssUrl.IsSet());
            if (theme == null)
            {
                return null;
            }

            Connection connection = RuntimeServices.Connections?.ActiveConnection;
            try
            {
                using (WebUtil.ResponseData response = WebUtil.SendHttpRequest(theme.CssUrl, connection))
                {
                    if (!response.IsSuccessful)
                    {
                        Log.Warn("Theme style sheet not loaded: ", theme.CssUrl, " HTTP ", (int)response.StatusCode);
                        return null;
                    }
                    string css = response.ContentString;
                    UpdateCache(css, LastUsedThemeCssKey, null, CacheManagerType.ThemeCache, ThemeCacheMonths, NWBCCacheType.THEME, connection);
                    theme.LocalThemeFilePath = UpdateCache(css, theme.CssUrl, null, CacheManagerType.ThemeCache, ThemeCacheMonths, NWBCCacheType.THEME, connection);
                    return theme.LocalThemeFilePath;
                }
            }
            catch (Exception e)
            {
                Log.LogException(e, "Theme style sheet not loaded: ", theme.CssUrl);
                return null;
            }
        }

        /// <summary>The style sheet of the theme used last (kept by <see cref="LoadBackendThemeCss"/>); null when none is kept.</summary>
        public static string LoadLastUsedThemeCss()
        {
            CacheManager cacheManager = CacheManagerFactory.GetCacheManager(CacheManagerType.ThemeCache, true);
            NWBCCacheEntry entry = cacheManager.GetCacheEntry(LastUsedThemeCssKey);
            return cacheManager.IsCacheFileExistsForEntry(entry) ? File.ReadAllText(cacheManager.GetFileName(entry)) : null;
        }

        /// <summary>
        /// The folder URL of the theme of the active connection's system, from its theme parameter "themeId@rootUrl":
        /// rootUrl/NWBC/baseLib/themeId/. Null when the parameter is no such value, empty without an active connection.
        /// </summary>
        public static string GetThemeRoot()
        {
            Connection connection = RuntimeServices.Connections?.ActiveConnection;
            if (connection == null)
            {
                return string.Empty;
            }
            string themeRoot = connection.Backend.GetSysParamValue(SystemInfoParamT.SAP_SYSTEM_PARAM_NWBC_THEME_URL);
            int at = themeRoot?.IndexOf('@') ?? -1;
            if (at <= 0)
            {
                return null;
            }
            string url = themeRoot.Substring(at + 1) + "/NWBC/baseLib/" + themeRoot.Substring(0, at) + "/";
            return Uri.IsWellFormedUriString(url, UriKind.Absolute) ? url : null;
        }
    }
}
