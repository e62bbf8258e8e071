using System;
using System.Collections.Generic;

namespace dramevel.nw.nwbc.sapgui_com.api
{
    /// <summary>
    /// A URL that starts a GUI transaction: the host of the back-end and the query values sap-client,
    /// sap-language, sap-user, sap-system (system ID), sap-service (instance number) and ~transaction
    /// (a leading '*' and everything from the first blank, the transaction's parameters, are dropped).
    /// </summary>
    public class SapguiUrl
    {
        public enum Theme
        {
            Default,
            Belize,
            Quartz,
            QuartzDark,
            Horizon,
            HorizonDark,
            HighContrastBlack,
            HighContrastWhite,
        }

        public SapguiUrl(string url)
        {
            Url = url ?? "";
            Uri uri;
            if (!Uri.TryCreate(Url, UriKind.Absolute, out uri))
            {
                return;
            }
            Host = uri.Host;
            Dictionary<string, string> query = ParseQuery(uri.Query);
            Client = Get(query, "sap-client");
            Language = Get(query, "sap-language");
            User = Get(query, "sap-user");
            SystemId = Get(query, "sap-system");
            Service = Get(query, "sap-service");
            string transaction = Get(query, "~transaction");
            if (transaction != null)
            {
                transaction = transaction.TrimStart('*');
                int blank = transaction.IndexOf(' ');
                Transaction = blank < 0 ? transaction : transaction.Substring(0, blank);
            }
        }

        /// <summary>The URL as given.</summary>
        public string Url { get; }

        /// <summary>The back-end host; it may be set to another host than the URL's (a virtual host).</summary>
        public string Host { get; set; } = "";

        public string Client { get; set; }

        public string Language { get; set; }

        public string User { get; set; }

        public string SystemId { get; set; }

        public string Service { get; set; }

        public string Transaction { get; set; }

        /// <summary>The GUI theme for a shell theme name; unknown names give the default.</summary>
        public static Theme ThemeFromString(string theme)
        {
            string t = (theme ?? "").ToLowerInvariant();
            if (t.Contains("hcb") || t.Contains("high_contrast_black") || t.Contains("high_contrast"))
                return Theme.HighContrastBlack;
            if (t.Contains("hcw"))
                return Theme.HighContrastWhite;
            if (t.Contains("quartz_dark") || t.Contains("dark"))
                return t.Contains("horizon") ? Theme.HorizonDark : Theme.QuartzDark;
            if (t.Contains("quartz") || t.Contains("light"))
                return Theme.Quartz;
            if (t.Contains("horizon"))
                return Theme.Horizon;
            if (t.Contains("belize"))
                return Theme.Belize;
            return Theme.Default;
        }

        private static string Get(Dictionary<string, string> query, string key) => query.TryGetValue(key, out string v) ? v : null;

        private static Dictionary<string, string> ParseQuery(string query)
        {
            var result = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string pair in query.TrimStart('?').Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries))
            {
                int eq = pair.IndexOf('=');
                string key = Uri.UnescapeDataString(eq < 0 ? pair : pair.Substring(0, eq));
                string value = eq < 0 ? "" : Uri.UnescapeDataString(pair.Substring(eq + 1).Replace('+', ' '));
                result[key] = value;
            }
            return result;
        }

        public override string ToString() => Url;
    }
}
