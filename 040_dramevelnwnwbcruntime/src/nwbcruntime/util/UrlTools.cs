using System;
using System.Linq;

namespace dramevel.nw.nwbc.nwbcruntime.util
{
    /// <summary>Edits of URL query parameters.</summary>
    public static class UrlTools
    {
        /// <summary>Parameters that change from request to request (session context, time stamps), so two URLs of one page differ only by them.</summary>
        private static readonly string[] DynamicParams = { "sap-contextid", "sap-sessioncmd", "sap-wd-cltwndid", "sap-ie", "sap-ts" };

        public static void RemoveURLParamater(ref string url, string name)
        {
            if (url == null)
            {
                return;
            }

            int hash = url.IndexOf('#');
            string fragment = hash >= 0 ? url.Substring(hash) : "";
            string rest = hash >= 0 ? url.Substring(0, hash) : url;
            int question = rest.IndexOf('?');
            if (question < 0)
            {
                return;
            }

            string[] parameters = rest.Substring(question + 1).Split('&')
                .Where(p => p.Length > 0 && !p.Split('=')[0].Equals(name, StringComparison.OrdinalIgnoreCase))
                .ToArray();
            url = rest.Substring(0, question) + (parameters.Length > 0 ? "?" + string.Join("&", parameters) : "") + fragment;
        }

        public static void RemoveDynamicParams(ref string url)
        {
            foreach (string name in DynamicParams)
            {
                RemoveURLParamater(ref url, name);
            }
        }

        /// <summary>Drops surrounding blanks and a trailing '?', '&amp;' or '#'.</summary>
        public static void TrimUrl(ref string url) => url = url?.Trim().TrimEnd('?', '&', '#');
    }
}
