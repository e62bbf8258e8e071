// Stand-in for the document object of BrowserUtil's NativeBrowser control (an mshtml document): the loaded page's
// url, title and body as the IE control reads them when a document completes. There is no DOM below the body and no
// script engine (Script is null); the body's size is not laid out (0).
using System.Collections.Generic;
using System.Net;
using System.Text.RegularExpressions;
using mshtml;

namespace AxBrowserUtil
{
    internal class HtmlDocument : IHTMLDocument2
    {
        public HtmlDocument(string url, string html, string title)
        {
            this.url = url;
            this.title = title;
            var body = Regex.Match(html ?? "", "<body[^>]*>(.*?)(</body>|$)", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            this.body = new HtmlElement("BODY", body.Success ? body.Groups[1].Value : html ?? "");
        }

        public object Script => null;
        public IHTMLElement body { get; }
        public string readyState => "complete";
        public string title { get; set; }
        public string url { get; set; }
    }

    internal class HtmlElement : IHTMLElement, IHTMLElement2
    {
        public HtmlElement(string tagName, string innerHtml)
        {
            this.tagName = tagName;
            innerHTML = innerHtml;
        }

        public string className { get; set; }
        public string id { get; set; }
        public string tagName { get; }
        public IHTMLElement parentElement => null;
        public IHTMLStyle style { get; } = new HtmlStyle();
        public string innerHTML { get; set; }
        public string innerText
        {
            get => WebUtility.HtmlDecode(Regex.Replace(innerHTML, "<[^>]*>", "")).Trim();
            set => innerHTML = WebUtility.HtmlEncode(value);
        }
        public string outerHTML
        {
            get => "<" + tagName + ">" + innerHTML + "</" + tagName + ">";
            set => innerHTML = value;
        }
        public string outerText
        {
            get => innerText;
            set => innerText = value;
        }
        public object children => new List<IHTMLElement>();
        public int scrollHeight => 0;
        public int scrollWidth => 0;
    }

    internal class HtmlStyle : IHTMLStyle
    {
        public string borderStyle { get; set; }
        public string borderWidth { get; set; }
        public string borderColor { get; set; }
    }
}
