// Stand-in for the KW HTML parser COM server (SAPKWHTMLPARSER.HTMLParser). Reads an HTML file and returns its
// hyperlinks (href of a/area), the component files it references (src of img/script/frame/iframe/embed/input,
// href of link) and its title.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace SAPKWHTMLPARSER
{
    public interface IHTMLParser
    {
        /// <summary>Both results are string arrays. Links to '#' fragments are kept only with includeFragments;
        /// components are collected only with includeComponents.</summary>
        void getURLReferences(string path, ref object urlReferences, ref object componentReferences, bool includeFragments, bool includeComponents);
    }

    [Guid("A809FC66-C8FF-11D3-96D5-0004AC964532")]
    public class HTMLParser : IHTMLParser
    {
        private static readonly Regex Tag = new Regex(@"<(a|area|img|script|frame|iframe|embed|input|link)\b[^>]*>", RegexOptions.IgnoreCase);
        private static readonly Regex Attr = new Regex(@"\b(href|src)\s*=\s*(""([^""]*)""|'([^']*)'|([^\s>]+))", RegexOptions.IgnoreCase);
        private static readonly Regex Title = new Regex(@"<title[^>]*>(.*?)</title>", RegexOptions.IgnoreCase | RegexOptions.Singleline);

        private string title;

        public void getURLReferences(string path, ref object urlReferences, ref object componentReferences, bool includeFragments, bool includeComponents)
        {
            string html = File.ReadAllText(path);
            var links = new List<string>();
            var components = new List<string>();
            foreach (Match tag in Tag.Matches(html))
            {
                string name = tag.Groups[1].Value.ToLowerInvariant();
                foreach (Match attr in Attr.Matches(tag.Value))
                {
                    string value = WebUtility.HtmlDecode(attr.Groups[3].Success ? attr.Groups[3].Value : attr.Groups[4].Success ? attr.Groups[4].Value : attr.Groups[5].Value);
                    bool href = attr.Groups[1].Value.Equals("href", StringComparison.OrdinalIgnoreCase);
                    if ((name == "a" || name == "area") && href)
                    {
                        if (includeFragments || !value.StartsWith("#"))
                            links.Add(value);
                    }
                    else if (includeComponents && (name == "link" ? href : !href))
                        components.Add(value);
                }
            }
            Match t = Title.Match(html);
            title = t.Success ? WebUtility.HtmlDecode(t.Groups[1].Value.Trim()) : "";
            urlReferences = links.ToArray();
            componentReferences = components.ToArray();
        }

        /// <summary>Title of the file last given to getURLReferences.</summary>
        public string getTitle()
        {
            return title;
        }
    }
}
