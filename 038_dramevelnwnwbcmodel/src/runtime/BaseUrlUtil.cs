using System;
using System.Linq;

namespace dramevel.nw.nwbc.model.runtime
{
    public static class BaseUrlUtil
    {
        /// <summary>Appends query text ("name=value", possibly several) to a URL; the fragment stays at the end.</summary>
        public static void AddUrlParameter(ref string url, string parameter)
        {
            if (url == null || !parameter.IsSet())
            {
                return;
            }
            int hash = url.IndexOf('#');
            string fragment = hash >= 0 ? url.Substring(hash) : "";
            string head = hash >= 0 ? url.Substring(0, hash) : url;
            string separator = head.IndexOf('?') < 0 ? "?" : head.EndsWith("?") || head.EndsWith("&") ? "" : "&";
            url = head + separator + parameter + fragment;
        }

        /// <summary>Whether the url is one of a portal's (its path runs through the portal runtime, /irj/).</summary>
        public static bool IsPortalUrl(string url) =>
            Uri.TryCreate(url, UriKind.Absolute, out Uri uri) && uri.AbsolutePath.IndexOf("/irj/", StringComparison.OrdinalIgnoreCase) >= 0;

        /// <summary>
        /// Sets a query parameter of a URL: replaces the value of the first parameter of that name, or appends
        /// the parameter. The fragment stays at the end. The value is taken as given (already encoded).
        /// </summary>
        public static void AddOrReplaceUrlParameter(ref string url, string name, string value)
        {
            if (url == null)
            {
                return;
            }

            string fragment = "";
            int hash = url.IndexOf('#');
            if (hash >= 0)
            {
                fragment = url.Substring(hash);
                url = url.Substring(0, hash);
            }

            string parameter = name + "=" + value;
            int question = url.IndexOf('?');
            if (question < 0)
            {
                url = url + "?" + parameter + fragment;
                return;
            }

            string[] parameters = url.Substring(question + 1).Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries);
            int index = Array.FindIndex(parameters, p => p.Split('=')[0].Equals(name, StringComparison.OrdinalIgnoreCase));
            parameters = index >= 0
                ? parameters.Select((p, i) => i == index ? parameter : p).ToArray()
                : parameters.Concat(new[] { parameter }).ToArray();
            url = url.Substring(0, question + 1) + string.Join("&", parameters) + fragment;
        }

        /// <summary>
        /// The (still encoded) value of the first query parameter of that name, in the query or in a query of the
        /// fragment; null when the URL has none.
        /// </summary>
        public static string GetUrlParameterValue(string url, string name)
        {
            if (url == null)
            {
                return null;
            }

            foreach (string parameter in url.Split('?', '&', '#').Skip(1))
            {
                int eq = parameter.IndexOf('=');
                if (eq > 0 && parameter.Substring(0, eq).Equals(name, StringComparison.OrdinalIgnoreCase))
                {
                    return parameter.Substring(eq + 1);
                }
            }
            return null;
        }
    }
}
