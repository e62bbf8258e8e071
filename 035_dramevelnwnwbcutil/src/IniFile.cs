namespace dramevel.nw.nwbc.util
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Text;

    /// <summary>
    /// Reads INI files (<c>[Category]</c> lines and <c>key=value</c> lines) in managed code, like the Windows profile
    /// functions: names are listed as often as they are written, lookups compare names without case and take the
    /// first match, values are trimmed and one pair of enclosing quotes is removed, lines starting with ';' are comments.
    /// </summary>
    public static class IniFile
    {
        /// <summary>The category names in file order.</summary>
        public static List<string> GetCategories(string file)
        {
            return Read(file).Select(category => category.Key).ToList();
        }

        /// <summary>The key names of a category in file order (empty when the category is missing).</summary>
        public static List<string> GetKeys(string file, string category)
        {
            return Find(Read(file), category).Select(pair => pair.Key).ToList();
        }

        /// <summary>The value of a key, or <paramref name="defaultValue"/> when the category or key is missing.</summary>
        public static string GetIniFileString(string file, string category, string key, string defaultValue)
        {
            var pair = Find(Read(file), category).FirstOrDefault(p => string.Equals(p.Key, key, StringComparison.OrdinalIgnoreCase));
            return pair.Key == null ? defaultValue : pair.Value;
        }

        /// <summary>The keys of the first category of that name (empty when there is none).</summary>
        private static List<KeyValuePair<string, string>> Find(List<KeyValuePair<string, List<KeyValuePair<string, string>>>> categories, string category)
        {
            return categories.FirstOrDefault(pair => string.Equals(pair.Key, category, StringComparison.OrdinalIgnoreCase)).Value
                   ?? new List<KeyValuePair<string, string>>();
        }

        private static List<KeyValuePair<string, List<KeyValuePair<string, string>>>> Read(string file)
        {
            var result = new List<KeyValuePair<string, List<KeyValuePair<string, string>>>>();
            List<KeyValuePair<string, string>> current = null;
            foreach (string raw in File.ReadAllLines(file, Encoding.Default))
            {
                string line = raw.Trim();
                if (line.Length == 0 || line[0] == ';')
                {
                    continue;
                }
                if (line[0] == '[')
                {
                    int end = line.IndexOf(']');
                    string name = (end < 0 ? line.Substring(1) : line.Substring(1, end - 1)).Trim();
                    current = new List<KeyValuePair<string, string>>();
                    result.Add(new KeyValuePair<string, List<KeyValuePair<string, string>>>(name, current));
                    continue;
                }
                int eq = line.IndexOf('=');
                if (current == null || eq <= 0)
                {
                    continue;
                }
                string key = line.Substring(0, eq).Trim();
                string value = line.Substring(eq + 1).Trim();
                if (value.Length >= 2 && (value[0] == '"' || value[0] == '\'') && value[value.Length - 1] == value[0])
                {
                    value = value.Substring(1, value.Length - 2);
                }
                current.Add(new KeyValuePair<string, string>(key, value));
            }
            return result;
        }
    }
}
