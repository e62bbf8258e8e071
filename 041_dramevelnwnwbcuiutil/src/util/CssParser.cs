using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using NwbcThemes.ColorMappingUtil;

namespace dramevel.nw.nwbc.util.CSSParser
{
    /// <summary>
    /// Reads a theme style sheet: each rule ".sapBrandColor { color: #0a6ed1; opacity: 0.5 }" gives a <see cref="Rule"/>
    /// per selector (Class without the leading dot) with its declarations as <see cref="Attribute"/>s.
    /// </summary>
    public class CssParser
    {
        private readonly string _fileName;

        public CssParser(string fileName)
        {
            _fileName = fileName;
        }

        public CssDocument Document { get; private set; }

        public void Parse()
        {
            Document = ParseText(File.ReadAllText(_fileName));
        }

        internal static CssDocument ParseText(string css)
        {
            var document = new CssDocument();
            css = RemoveComments(css);
            int position = 0;
            while (position < css.Length)
            {
                // With no further '{' only trailing text is left, and it is dropped.
                int open = css.IndexOf('{', position);
                if (open < 0)
                {
                    break;
                }
                // Looking outside parentheses keeps a '}' inside url(...) from ending the block; a
                // block with no closing brace runs to the end of the text.
                int close = IndexOutsideParentheses(css, '}', open);
                if (close < 0)
                {
                    close = css.Length;
                }
                var attributes = new List<Attribute>();
                foreach (string declaration in SplitOutsideParentheses(css.Substring(open + 1, close - open - 1), ';'))
                {
                    // Only the first colon splits, so a value with colons of its own stays whole;
                    // a declaration without a colon or starting with one is dropped.
                    int colon = declaration.IndexOf(':');
                    if (colon > 0)
                    {
                        attributes.Add(new Attribute(declaration.Substring(0, colon).Trim(), declaration.Substring(colon + 1)));
                    }
                }
                // ".a, .b { color: red }" gives the rules "a" and "b" with the same list object,
                // so a change to one rule's attributes shows in the other.
                foreach (string selector in css.Substring(position, open - position).Split(','))
                {
                    string name = selector.Trim();
                    if (name.Length > 0)
                    {
                        document.Rules.Add(new Rule(name.StartsWith(".") ? name.Substring(1) : name, attributes));
                    }
                }
                // When the block ran to the end, position becomes css.Length + 1 and the loop
                // ends.
                position = close + 1;
            }
            return document;
        }

        private static string RemoveComments(string css)
        {
            var sb = new StringBuilder();
            int position = 0;
            while (position < css.Length)
            {
                int start = css.IndexOf("/*", position, StringComparison.Ordinal);
                if (start < 0)
                {
                    sb.Append(css, position, css.Length - position);
                    break;
                }
                sb.Append(css, position, start - position);
                int end = css.IndexOf("*/", start + 2, StringComparison.Ordinal);
                position = end < 0 ? css.Length : end + 2;
            }
            return sb.ToString();
        }

        /// <summary>The next <paramref name="c"/> from <paramref name="start"/> that is not inside url(...) or other parentheses, -1 when none.</summary>
        private static int IndexOutsideParentheses(string text, char c, int start)
        {
            // The depth > 0 check ignores a ')' that has no matching '(' instead of letting the
            // depth go negative.
            int depth = 0;
            for (int i = start; i < text.Length; i++)
            {
                if (text[i] == '(')
                {
                    depth++;
                }
                else if (text[i] == ')' && depth > 0)
                {
                    depth--;
                }
                else if (text[i] == c && depth == 0)
                {
                    return i;
                }
            }
            return -1;
        }

        /// <summary>
        /// The last piece is always yielded, so "a;b;" gives "a", "b" and ""; the empty piece has
        /// no colon and is dropped by ParseText.
        /// </summary>
        private static IEnumerable<string> SplitOutsideParentheses(string text, char separator)
        {
            int start = 0;
            for (int end = IndexOutsideParentheses(text, separator, 0); end >= 0; end = IndexOutsideParentheses(text, separator, start))
            {
                yield return text.Substring(start, end - start);
                start = end + 1;
            }
            yield return text.Substring(start);
        }
    }

    public class CssDocument
    {
        public CssDocument()
        {
            Rules = new List<Rule>();
        }

        public List<Rule> Rules { get; private set; }
    }

    public class Rule
    {
        public Rule(string @class, List<Attribute> attributes)
        {
            Class = @class;
            Attributes = attributes;
        }

        /// <summary>The selector without its leading dot, e.g. "sapBrandColor".</summary>
        public string Class { get; private set; }

        public List<Attribute> Attributes { get; private set; }
    }

    /// <summary>
    /// One declaration. Its value is typed: a colour gives a WPF Color, a number (plain or in px) a double, url(...) the
    /// address in it, anything else the text.
    /// </summary>
    public class Attribute
    {
        public enum ValueType
        {
            String,
            Color,
            Number,
            URL
        }

        /// <summary>
        /// _argb is set only for colours, and _value stays null for them.
        /// </summary>
        private readonly uint _argb;
        private readonly object _value;

        public Attribute(string name, string text)
        {
            Name = name;
            text = text.Trim();
            if (text.EndsWith("!important", StringComparison.OrdinalIgnoreCase))
            {
                text = text.Substring(0, text.Length - "!important".Length).Trim();
            }
            double number;
            // The unit is cut only for the number check: "12px" gives 12.0, while "12em" fails the
            // check and stays text.
            string numberText = text.EndsWith("px", StringComparison.OrdinalIgnoreCase) ? text.Substring(0, text.Length - 2) : text;
            // The checks go in order and the first that fits decides the type.
            if (text.StartsWith("url(", StringComparison.OrdinalIgnoreCase) && text.EndsWith(")"))
            {
                Type = ValueType.URL;
                // "url('a.png')" gives a.png: the four characters of url( and the closing
                // parenthesis are cut, then spaces and quotes.
                _value = text.Substring(4, text.Length - 5).Trim().Trim('\'', '"');
            }
            else if (ThemeDataMapping.TryParseColor(text, out _argb))
            {
                Type = ValueType.Color;
            }
            else if (double.TryParse(numberText, NumberStyles.Float, CultureInfo.InvariantCulture, out number))
            {
                Type = ValueType.Number;
                _value = number;
            }
            else
            {
                Type = ValueType.String;
                _value = text.Trim('\'', '"');
            }
        }

        public string Name { get; private set; }

        public ValueType Type { get; private set; }

        public object Value
        {
            // A colour value is built as a new Color on each read.
            get { return Type == ValueType.Color ? ToColor() : _value; }
        }

        private object ToColor()
        {
            // Alpha comes from the top byte, then red, green and blue: 0xFF102030 gives A 255, R
            // 16, G 32, B 48.
            return System.Windows.Media.Color.FromArgb((byte)(_argb >> 24), (byte)(_argb >> 16), (byte)(_argb >> 8), (byte)_argb);
        }
    }
}
