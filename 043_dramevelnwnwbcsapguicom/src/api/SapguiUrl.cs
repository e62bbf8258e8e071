using System;
using System.Collections.Specialized;
using dramevel.nw.nwbc.util;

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
            NameValueCollection query = ConvertUtils.ParseQueryString(uri.Query, true);
            Client = query["sap-client"];
            Language = query["sap-language"];
            User = query["sap-user"];
            SystemId = query["sap-system"];
            Service = query["sap-service"];
            string transaction = query["~transaction"];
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

        public override string ToString() => Url;
    }
}
