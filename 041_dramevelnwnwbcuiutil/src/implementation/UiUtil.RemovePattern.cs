namespace dramevel.nw.nwbc.uiutil.implementation
{
    public static partial class UiUtil
    {
        /// <summary>
        /// Removes the URL parameter that <paramref name="pattern"/> starts, given with its separator ("&amp;name=" or
        /// "?name="), with its value, as <see cref="RemovePattern(string, string, string)"/> does.
        /// </summary>
        public static string RemovePattern(string url, string pattern)
        {
            return pattern.Length > 0 && (pattern[0] == '&' || pattern[0] == '?')
                ? RemovePattern(url, pattern.Substring(1), pattern.Substring(0, 1))
                : RemovePattern(url, pattern, "");
        }
    }
}
