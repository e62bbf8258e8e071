using System;

namespace dramevel.nw.nwbc.model.api.runtime
{
    /// <summary>Small text helpers of the back-end communication.</summary>
    public static partial class BcUtility
    {
        /// <summary>The text up to the first NUL character (native strings keep their buffer's rest after it).</summary>
        public static string FromZeroTerminatedString(string text)
        {
            if (text == null)
            {
                return null;
            }
            int end = text.IndexOf('\0');
            return end >= 0 ? text.Substring(0, end) : text;
        }

        /// <summary>
        /// Whether two URLs name the same page: scheme and host compare without case, a default port equals none,
        /// and a trailing '/' of the path and the fragment do not count.
        /// </summary>
        public static bool CompareUrls(string url1, string url2)
        {
            if (url1 == null || url2 == null)
            {
                return url1 == url2;
            }
            if (!Uri.TryCreate(url1, UriKind.Absolute, out Uri a) || !Uri.TryCreate(url2, UriKind.Absolute, out Uri b))
            {
                return string.Equals(url1, url2, StringComparison.OrdinalIgnoreCase);
            }
            return Uri.Compare(a, b, UriComponents.SchemeAndServer, UriFormat.Unescaped, StringComparison.OrdinalIgnoreCase) == 0
                   && string.Equals(a.AbsolutePath.TrimEnd('/'), b.AbsolutePath.TrimEnd('/'), StringComparison.Ordinal)
                   && string.Equals(a.Query, b.Query, StringComparison.Ordinal);
        }
    }
}
