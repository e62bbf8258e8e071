/*
 * Finds start tags in the text of the page a browser control shows, and lists them in a window.
 * DomAccessor asks the control for its document text, matches start tags with one regular
 * expression, splits each tag's attribute text with a second one, and keeps the tags whose name
 * and attribute values pass the caller's filter. DomExplorer calls it with no name and no filter,
 * so every start tag it finds becomes one line of the list. Dispose only drops the control, after
 * which both accessor members return empty or null.
 */
namespace dramevel.nw.nwbc.browser.html
{
    using System;
    using System.Collections.Generic;
    using System.Text.RegularExpressions;
    using System.Windows.Forms;
    using dramevel.nw.nwbc.browser.api;

    /// <summary>Attributes of an HTML tag by name (names compared without case).</summary>
    public class HtmlAttributeCollection : Dictionary<string, string>
    {
        /// <summary>
        /// Keys compare without case, so "ID" and "id" are one entry, and a later duplicate
        /// attribute overwrites the earlier value.
        /// </summary>
        public HtmlAttributeCollection() : base(StringComparer.OrdinalIgnoreCase) { }
    }

    /// <summary>A start tag of the shown document with its attributes.</summary>
    public class HtmlTag
    {
        public HtmlTag(string name, HtmlAttributeCollection attributes)
        {
            Name = name;
            Attributes = attributes;
        }

        public string Name { get; }
        public HtmlAttributeCollection Attributes { get; }

        public override string ToString()
        {
            var text = "<" + Name;
            foreach (var attribute in Attributes)
            {
                text += " " + attribute.Key + "=\"" + attribute.Value + "\"";
            }
            return text + ">";
        }
    }

    public class HtmlTagCollection : List<HtmlTag> { }

    /// <summary>Reads the document a browser control shows: its document object and its tags.</summary>
    public class DomAccessor : IDisposable
    {
        /// <summary>
        /// Group 1 is the tag name and group 2 is all the attribute text; a name must start with a
        /// letter, so end tags, comments and doctypes never match. For &lt;input type=text
        /// disabled/&gt;, group 1 is "input" and group 2 is " type=text disabled".
        /// </summary>
        private static readonly Regex TagPattern = new Regex(@"<([A-Za-z][\w:-]*)((?:\s+[^\s=>/]+(?:\s*=\s*(?:""[^""]*""|'[^']*'|[^\s>]+))?)*)\s*/?>", RegexOptions.Compiled);
        private static readonly Regex AttributePattern = new Regex(@"([^\s=>/]+)(?:\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s>]+)))?", RegexOptions.Compiled);

        private IWebBrowserCtrl _browser;

        public DomAccessor(IWebBrowserCtrl browser)
        {
            _browser = browser;
        }

        public mshtml.IHTMLDocument2 Document2 => _browser?.Document as mshtml.IHTMLDocument2;

        /// <summary>The document's tags named tagName (any tag when null) that carry all the given attribute values.</summary>
        public HtmlTagCollection GetFilteredTags(string tagName, HtmlAttributeCollection filter)
        {
            var tags = new HtmlTagCollection();
            string text = _browser?.GetDocumentText();
            if (string.IsNullOrEmpty(text))
            {
                return tags;
            }
            foreach (Match match in TagPattern.Matches(text))
            {
                string name = match.Groups[1].Value;
                if (tagName != null && !name.Equals(tagName, StringComparison.OrdinalIgnoreCase))
                {
                    continue;
                }
                var attributes = new HtmlAttributeCollection();
                foreach (Match attribute in AttributePattern.Matches(match.Groups[2].Value))
                {
                    // The value comes from the double-quoted, single-quoted or unquoted group,
                    // whichever matched; a bare attribute such as disabled gets "". Entities are
                    // decoded: title='a &amp; b' is stored as "a & b".
                    attributes[attribute.Groups[1].Value] = System.Net.WebUtility.HtmlDecode(
                        attribute.Groups[2].Success ? attribute.Groups[2].Value : attribute.Groups[3].Success ? attribute.Groups[3].Value : attribute.Groups[4].Value);
                }
                bool matches = true;
                // A null filter acts as an empty one and passes every tag; otherwise each wanted
                // attribute must exist and be equal ignoring case, so {type: "TEXT"} matches
                // type=text.
                foreach (var wanted in filter ?? new HtmlAttributeCollection())
                {
                    matches &= attributes.TryGetValue(wanted.Key, out string value) && value.Equals(wanted.Value, StringComparison.OrdinalIgnoreCase);
                }
                if (matches)
                {
                    tags.Add(new HtmlTag(name, attributes));
                }
            }
            return tags;
        }

        public void Dispose()
        {
            _browser = null;
        }
    }

    /// <summary>A window listing the tags of the document a DOM accessor reads.</summary>
    public class DomExplorer : Form
    {
        private readonly ListBox _tags = new ListBox { Dock = DockStyle.Fill, HorizontalScrollbar = true };

        public DomExplorer()
        {
            Width = 600;
            Height = 400;
            Controls.Add(_tags);
        }

        public DomAccessor DomAccessor { get; set; }

        /// <summary>
        /// The list is filled once, on load, so DomAccessor must be set before the form is shown;
        /// each item shows through HtmlTag.ToString.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            if (DomAccessor != null)
            {
                foreach (var tag in DomAccessor.GetFilteredTags(null, null))
                {
                    _tags.Items.Add(tag);
                }
            }
        }
    }
}
