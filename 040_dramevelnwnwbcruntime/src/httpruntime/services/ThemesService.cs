using System.Collections.Generic;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.util;
using NwbcThemes;

namespace dramevel.nw.nwbc.httpruntime.services
{
    /// <summary>The themes a back-end system offers the shell.</summary>
    public static class ThemesService
    {
        /// <summary>
        /// The theme the system names in its theme parameter ("themeId@rootUrl"), with the URL of its shell style sheet
        /// (rootUrl/NWBC/baseLib/themeId/shellDesktop.css); empty when the system names none.
        /// </summary>
        public static List<BackendTheme> GetThemes(HttpConnection connection)
        {
            var themes = new List<BackendTheme>();
            string themeRoot = connection?.Backend.GetSysParamValue(SystemInfoParamT.SAP_SYSTEM_PARAM_NWBC_THEME_URL);
            int at = themeRoot?.IndexOf('@') ?? -1;
            if (at > 0)
            {
                string themeId = themeRoot.Substring(0, at);
                string rootUrl = themeRoot.Substring(at + 1);
                themes.Add(new BackendTheme(themeId, themeId, themeRoot) { CssUrl = rootUrl + "/NWBC/baseLib/" + themeId + "/shellDesktop.css" });
            }
            return themes;
        }
    }
}
