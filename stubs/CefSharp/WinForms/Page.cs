// Stand-in for CefSharp's renderer: a loaded document reduced to what the stand-in shows and loads - its title, its words
// and links and images in reading order, and the resources it names (scripts, images, style sheets, frames, icon).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;

namespace CefSharp.WinForms
{
    /// <summary>
    /// Turns a loaded document into a flat list of tokens (words, links, images and line breaks)
    /// and a list of the resources it names, using regular expressions. Finish then joins the
    /// tokens into Text and records where each token starts in it. Unlike Chromium, which parses
    /// HTML into a tree and runs scripts and style sheets, nothing here runs a script or applies a
    /// style; scripts and styles are only listed as resources.
    /// </summary>
    internal class PageToken
    {
        public string Text;
        public string Link;
        public string Target;
        public string Image;
        public bool Break;
        public int Offset;
        public Rectangle Bounds;
    }

    internal class Page
    {
        private const RegexOptions Options = RegexOptions.IgnoreCase | RegexOptions.Singleline;
        private static readonly Regex TitleElement = new Regex(@"<title\b[^>]*>(.*?)</title\s*>", Options);
        private static readonly Regex Hidden = new Regex(@"<(script|style|head|title)\b[^>]*>.*?</\1\s*>|<!--.*?-->", Options);
        private static readonly Regex Part = new Regex(@"<a\b([^>]*)>(.*?)</a\s*>|<img\b([^>]*)>|<(/?)(\w+)[^>]*>", Options);
        private static readonly Regex Element = new Regex(@"<(script|img|iframe|frame|link)\b([^>]*)>", Options);
        private static readonly Regex Attribute = new Regex(@"([\w-]+)\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s>]+))", Options);
        private static readonly Regex AnyTag = new Regex(@"<[^>]*>", Options);
        private static readonly HashSet<string> Blocks = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
            { "br", "p", "div", "h1", "h2", "h3", "h4", "h5", "h6", "li", "tr", "table", "ul", "ol", "hr", "form", "pre" };

        public static readonly Page Empty = FromText("", "");

        public string Url { get; private set; } = "";
        public string Html { get; private set; } = "";
        public string Title { get; private set; } = "";
        public string Text { get; private set; } = "";
        public bool HasBeforeUnload { get; private set; }
        public string FaviconUrl { get; private set; }
        public List<PageToken> Tokens { get; } = new List<PageToken>();
        public List<KeyValuePair<string, ResourceType>> Resources { get; } = new List<KeyValuePair<string, ResourceType>>();

        /// <summary>A document that is plain text (or an error or a file the stand-in cannot show).</summary>
        public static Page FromText(string url, string text)
        {
            var page = new Page { Url = url, Html = text, Title = url };
            page.AddWords(text, true);
            page.Finish();
            return page;
        }

        public static Page FromHtml(string url, string html)
        {
            // HasBeforeUnload is true whenever the word onbeforeunload appears anywhere in the
            // HTML, even in a comment or in plain text. A browser only runs such a handler when
            // the page actually registers one.
            var page = new Page { Url = url, Html = html, HasBeforeUnload = html.IndexOf("onbeforeunload", StringComparison.OrdinalIgnoreCase) >= 0 };
            var title = TitleElement.Match(html);
            page.Title = title.Success ? Decode(title.Groups[1].Value).Trim() : url;

            foreach (Match element in Element.Matches(html))
            {
                var attributes = Attributes(element.Groups[2].Value);
                var name = element.Groups[1].Value.ToLowerInvariant();
                if (name == "link")
                {
                    attributes.TryGetValue("rel", out var rel);
                    if (rel != null && rel.IndexOf("icon", StringComparison.OrdinalIgnoreCase) >= 0 && attributes.ContainsKey("href"))
                    {
                        page.FaviconUrl = Resolve(url, attributes["href"]);
                        page.Resources.Add(new KeyValuePair<string, ResourceType>(page.FaviconUrl, ResourceType.Favicon));
                    }
                    else if (rel != null && rel.Equals("stylesheet", StringComparison.OrdinalIgnoreCase) && attributes.ContainsKey("href"))
                    {
                        page.Resources.Add(new KeyValuePair<string, ResourceType>(Resolve(url, attributes["href"]), ResourceType.Stylesheet));
                    }
                }
                else if (attributes.TryGetValue("src", out var src))
                {
                    var type = name == "script" ? ResourceType.Script : name == "img" ? ResourceType.Image : ResourceType.SubFrame;
                    page.Resources.Add(new KeyValuePair<string, ResourceType>(Resolve(url, src), type));
                }
            }

            var body = Hidden.Replace(html, " ");
            int at = 0;
            foreach (Match part in Part.Matches(body))
            {
                page.AddWords(Decode(body.Substring(at, part.Index - at)), false);
                at = part.Index + part.Length;
                if (part.Groups[1].Success)
                {
                    var attributes = Attributes(part.Groups[1].Value);
                    var text = Decode(AnyTag.Replace(part.Groups[2].Value, " ")).Trim();
                    if (attributes.TryGetValue("href", out var href))
                    {
                        attributes.TryGetValue("target", out var target);
                        page.Tokens.Add(new PageToken { Text = text.Length > 0 ? Regex.Replace(text, @"\s+", " ") : href, Link = Resolve(url, href), Target = target });
                    }
                    else
                    {
                        page.AddWords(text, false);
                    }
                }
                else if (part.Groups[3].Success)
                {
                    var attributes = Attributes(part.Groups[3].Value);
                    attributes.TryGetValue("src", out var src);
                    attributes.TryGetValue("alt", out var alt);
                    page.Tokens.Add(new PageToken { Text = "[" + (alt ?? "image") + "]", Image = src == null ? "" : Resolve(url, src) });
                }
                else if (Blocks.Contains(part.Groups[5].Value))
                {
                    page.Tokens.Add(new PageToken { Text = "", Break = true });
                }
            }
            page.AddWords(Decode(body.Substring(at)), false);
            page.Finish();
            return page;
        }

        private void AddWords(string text, bool keepLines)
        {
            var lines = text.Replace("\r\n", "\n").Split('\n');
            for (int i = 0; i < lines.Length; i++)
            {
                if (i > 0 && keepLines)
                {
                    Tokens.Add(new PageToken { Text = "", Break = true });
                }
                foreach (var word in lines[i].Split(new[] { ' ', '\t', '\u00a0' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    Tokens.Add(new PageToken { Text = word });
                }
            }
        }

        /// <summary>Gives every token its place in Text: words joined by blanks, one line per break.</summary>
        private void Finish()
        {
            var text = new StringBuilder();
            foreach (var token in Tokens)
            {
                if (token.Break)
                {
                    if (text.Length > 0)
                    {
                        text.Append('\n');
                    }
                    continue;
                }
                if (text.Length > 0 && text[text.Length - 1] != '\n')
                {
                    text.Append(' ');
                }
                token.Offset = text.Length;
                text.Append(token.Text);
            }
            Text = text.ToString();
        }

        private static Dictionary<string, string> Attributes(string text)
        {
            var attributes = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (Match match in Attribute.Matches(text))
            {
                var value = match.Groups[2].Success ? match.Groups[2].Value : match.Groups[3].Success ? match.Groups[3].Value : match.Groups[4].Value;
                attributes[match.Groups[1].Value] = WebUtility.HtmlDecode(value);
            }
            return attributes;
        }

        private static string Decode(string text) => WebUtility.HtmlDecode(text);

        public static string Resolve(string baseUrl, string url)
        {
            return Uri.TryCreate(baseUrl, UriKind.Absolute, out var baseUri) && Uri.TryCreate(baseUri, url, out var absolute)
                ? absolute.ToString()
                : url;
        }
    }
}
