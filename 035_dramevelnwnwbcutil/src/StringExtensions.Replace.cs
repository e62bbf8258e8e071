/*
 * Adds a Replace overload that takes a StringComparison, building the result by copying the text
 * between matches and then each replacement.
 */
namespace dramevel.nw.nwbc.util
{
    using System;
    using System.Text;

    public static partial class StringExtensions
    {
        /// <summary>Replaces every occurrence of <paramref name="oldValue"/>, compared as <paramref name="comparison"/> says.</summary>
        public static string Replace(this string s, string oldValue, string newValue, StringComparison comparison)
        {
            var sb = new StringBuilder();
            var start = 0;
            int at;
            while ((at = s.IndexOf(oldValue, start, comparison)) >= 0)
            {
                sb.Append(s, start, at - start).Append(newValue);
                // Searching resumes after the match, so replaced text is never matched again:
                // "aaa" with "aa"→"b" gives "ba".
                start = at + oldValue.Length;
            }
            // Appends the tail after the last match, which is the whole string when nothing
            // matched.
            return sb.Append(s, start, s.Length - start).ToString();
        }
    }
}
