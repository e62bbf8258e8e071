/*
 * Wraps one MSHTML element as a node for an HTML inspector tree, reading tag, id, class and HTML
 * text straight from the native element on each access. Markup builds a shortened one-line view of
 * the element, and ParseAttributes tokenizes the opening tag of that view into a cached attribute
 * dictionary. FillDetails turns those attributes into Detail entries. Highlighted draws a dashed
 * border on the live page and later restores the border values captured at construction. Expanded,
 * Selected and Highlighted raise PropertyChanged, and Selected also reports the element to its
 * parent document.
 */
namespace dramevel.nw.nwbc.browser.ie.util
{
    using mshtml;
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.ComponentModel;
    using System.Linq;
    using System.Runtime.CompilerServices;
    using System.Windows.Data;

    using dramevel.nw.nwbc.util;

    internal class IeHtmlElement : IHtmlElement, IDomTreeNode, INotifyPropertyChanged
    {
        private IHTMLElement _nativeElement;
        private ObservableCollection<IHtmlElement> _children = new ObservableCollection<IHtmlElement>();
        private IeHtmlDocument _parentDocument = null;
        private bool _expanded;
        private bool _selected;
        /// <summary>
        /// Inline border values as they were when the wrapper was built; turning Highlighted off
        /// writes these back, so later style edits made by the page are overwritten.
        /// </summary>
        private string _oldBorderStyle;
        private string _oldBorderWidth;
        private string _oldBorderColor;

        // Fields are initialized when parsed for the first time.
        private bool _highlighted;
        /// <summary>
        /// Stays null until the first read of Attributes or the first highlight, then holds the
        /// parsed attribute values with their quotes still on.
        /// </summary>
        private Dictionary<string, string> _attributes;
        private List<Detail> _details;
        /// <summary>
        /// Lock that WPF bindings take when they read _children; code that changes the collection
        /// from another thread has to hold the same lock.
        /// </summary>
        private object _syncLockChildren = new object();

        internal IeHtmlElement(IHTMLElement nativeElement, IeHtmlDocument parentDocument)
        {
            _nativeElement = nativeElement;
            _parentDocument = parentDocument;
            // Without this registration, a bound view would reject changes to _children made off
            // the thread that owns it.
            BindingOperations.EnableCollectionSynchronization(_children, _syncLockChildren);
            _oldBorderStyle = _nativeElement.style.borderStyle;
            _oldBorderWidth = _nativeElement.style.borderWidth;
            _oldBorderColor = _nativeElement.style.borderColor;
        }

        public string ClassName { get { return _nativeElement?.className; } }
        public string Id { get { return _nativeElement?.id; } }
        public string TagName
        {
            get
            {
                // MSHTML reports comment nodes with tag name "!"; the substitute "COMMENT" is what
                // ParseAttributes checks to skip parsing.
                if (_nativeElement.tagName == "!")
                    return "COMMENT";
                return _nativeElement?.tagName;
            }
        }
        public IHtmlElement ParentElement { get; internal set; }

        public string InnerHtml { get { return _nativeElement?.innerHTML; } }
        public string InnerText { get { return _nativeElement?.innerText; } }
        public string OuterHtml
        {
            get
            {
                // An element with no outer HTML is treated as a comment and returns its text; any
                // other element then yields null.
                if (_nativeElement?.outerHTML.IsSet() ?? false)
                {
                    string outerHtml = _nativeElement.outerHTML;
                    // Meta attribute values can come back unquoted. Each value that is set and
                    // still appears as "=value" gets quoted. For example, name=viewport becomes
                    // name="viewport". A value already quoted does not match "=value", so the loop
                    // stops there and later attributes are left as they are.
                    var metaEl = _nativeElement as IHTMLMetaElement;
                    if(metaEl != null)
                    {
                        string[] metaEleAttr = { metaEl.charset, metaEl.content, metaEl.httpEquiv, metaEl.name, metaEl.url };
                        foreach (string attr in metaEleAttr)
                        {
                            if (attr.IsSet())
                            {
                                if(!outerHtml.Contains("="+attr))
                                {
                                    // if the attribute is not found inside the outerHtml within the metaElemen, 
                                    // the loop is canceld, because some IE versions return inconsistent outerHtml.
                                    break;
                                }

                                // Replace changes every "=value" in the markup, so an equal value
                                // on another attribute is quoted as well.
                                outerHtml = outerHtml.Replace("="+attr, "=\"" + attr + "\"");
                            }
                        }
                    }
                    return outerHtml;
                }
                else
                {
                    return (_nativeElement as IHTMLCommentElement)?.text;
                }
            }
        }
        public string OuterText { get { return _nativeElement?.outerText; } }
        public IHtmlDocument Document { get { return _parentDocument; } }

        public ObservableCollection<IHtmlElement> Children { get { return _children; } }

        public bool Expanded
        {
            get
            {
                return _expanded;
            }
            set
            {
                _expanded = value;
                OnPropertyChanged("Expanded");
            }
        }

        public bool Selected
        {
            get
            {
                return _selected;
            }
            set
            {
                _selected = value;
                OnPropertyChanged("Selected");
                // Any assignment, true or false, makes this element the document's
                // SelectedElement.
                _parentDocument.SelectedElement = this;
            }
        }

        /// <summary>
        /// Example: outer &lt;p class="a"&gt;Hi&lt;/p&gt; with inner text equal to inner HTML "Hi"
        /// gives &lt;p class="a"&gt;Hi&lt;/p&gt;. If the inner HTML holds tags, the inner text
        /// differs, so the content shows as "...". Text over 128 characters is cut to 128 and
        /// followed by "...".
        /// </summary>
        public string Markup
        {
            get
            {
                // Empty elements, and elements whose inner HTML equals their outer HTML, skip
                // shortening and return the trimmed outer HTML.
                if (InnerHtml.IsSet() && !InnerHtml.Equals(OuterHtml))
                {
                    string innerContent = "...";
                    if (InnerText.IsSet() && InnerText.Equals(InnerHtml))
                    {
                        innerContent = InnerText.Length <= 128 ? InnerText : InnerText.Substring(0, 128) + "...";
                    }

                    // A result of 0 or -1 means the inner HTML was not found after the opening
                    // tag. The fallback then cuts between the first '>' and the last '<'.
                    int innerHtmlIndex = OuterHtml.IndexOf(InnerHtml);
                    if (innerHtmlIndex > 0)
                    {
                        return OuterHtml.Substring(0, innerHtmlIndex)?.Trim() + innerContent?.Trim() + OuterHtml.Substring(innerHtmlIndex + InnerHtml.Length)?.Trim();
                    }
                    else
                    {
                        int openingTagClosingIndex = OuterHtml.IndexOf(">");
                        int closingTag = OuterHtml.LastIndexOf("<");
                        // If no '>' comes before the last '<', the full trimmed outer HTML is
                        // returned.
                        if (openingTagClosingIndex > 0 && openingTagClosingIndex < closingTag)
                        {
                            return OuterHtml.Substring(0, openingTagClosingIndex + 1)?.Trim() + "..." + OuterHtml.Substring(closingTag)?.Trim();
                        }
                    }
                }
                return OuterHtml?.Trim();
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }


        public bool Highlighted
        {
            get
            {
                return _highlighted;
            }
            set
            {
                _highlighted = value;
                // Attributes are parsed before the border below is written, so the cache reflects
                // the element's markup without the highlight style.
                if (_highlighted && _attributes == null)
                {
                    ParseAttributes();
                }


                // Highlighting twice does not capture anything new, so unhighlighting always
                // restores the values taken in the constructor.
                _nativeElement.style.borderStyle = _highlighted ? "dashed" : _oldBorderStyle;
                _nativeElement.style.borderWidth = _highlighted ? "2px" : _oldBorderWidth;
                _nativeElement.style.borderColor = _highlighted ? "#7070df" : _oldBorderColor;
                OnPropertyChanged("Highlighted");
            }
        }

        public Dictionary<string, String> Attributes {
            get
            {
                if (_attributes == null)
                {
                    ParseAttributes();
                }
                return _attributes;
            }
        }
        public List<Detail> Details
        {
            get
            {
                if (_details == null)
                {
                    FillDetails();
                }
                return _details;
            }
        }

        /// <summary>
        /// The first detail is always "Attributes", listing Tag and then each parsed attribute with
        /// its quotes removed. A SCRIPT adds a source-code detail holding its inner HTML and
        /// resolved src. Any other element with inner HTML adds a plain-text "Content" detail.
        /// </summary>
        private void FillDetails()
        {
            _details = new List<Detail>();

            Detail attributes = new Detail("Attributes", Detail.ContentTypes.PROPERTY_LIST);            
            attributes.SubDetails.Add(new Detail("Tag", Detail.ContentTypes.PLAIN_TEXT, TagName));

            foreach (var attributePair in this.Attributes)
            {
                attributes.SubDetails.Add(new Detail(attributePair.Key, Detail.ContentTypes.PLAIN_TEXT, RemoveQuotes(attributePair.Value)));
            }

            _details.Add(attributes);

            if (TagName == "SCRIPT")
            {               
                var src = RemoveQuotes(this.Attributes.ContainsKey("src") ? this.Attributes["src"] : null);
                if(src.IsSet() && !Uri.IsWellFormedUriString(src, UriKind.Absolute))
                {
                    if(Uri.IsWellFormedUriString(src, UriKind.Relative) && this.Document.LocationUrl.IsSet())
                    {
                        var docURI = new Uri(this.Document.LocationUrl);
                        var jsURI = new Uri(docURI, src);
                        src = jsURI.AbsoluteUri;
                    }
                    else
                    {
                        src = null;
                    }
                }
                _details.Add(new Detail("Source", Detail.ContentTypes.SOURCE_CODE, InnerHtml, src));                
            }
            else if (InnerHtml.IsSet())
            {
                _details.Add(new Detail("Content", Detail.ContentTypes.PLAIN_TEXT, InnerHtml));
            }
        }


        /// <summary>
        /// Drops the first and last character when the value is longer than two and starts with "
        /// or '. The last character is not checked: "abc" gives abc, while "" (length 2) is
        /// returned unchanged.
        /// </summary>
        private static string RemoveQuotes(string value)
        {
            if (value.IsSet() && value.Length > 2)
            {
                if (value[0] == '"' || value[0] == '\'')
                {
                    return value.Substring(1, value.Length - 2);
                }
            }
            return value;
        }

        private void ParseAttributes()
        {
            _attributes = new Dictionary<string, string>();
            // Comments get an empty dictionary, which also keeps the Attributes getter from
            // parsing again.
            if (TagName == "COMMENT") return;
            string res = Markup;

            // The slice runs from the end of the first case-insensitive match of the tag name to
            // the first '>'. For <div id="a"> that is index 4 to 11, giving ' id="a"'.
            int tagEndIndex = res.IndexOf(TagName, StringComparison.InvariantCultureIgnoreCase) + TagName.Length;
            int attributeEndIndex = res.IndexOf('>');

            res = res.Substring(tagEndIndex, attributeEndIndex - tagEndIndex);

            List<string> strings = new List<string>();
            string currentString = "";

            bool isQuoted = false;
            char quote = '"';
            // Only checked inside quotes, and a quote always sets it before then, so the start
            // value is never compared.
            char previous = ' '; //inital, not important
            // Outside quotes, '=' ends the current token and emits "=", a space ends a token, and
            // a quote starts a quoted token that keeps its quote characters. Inside quotes, only
            // the same quote mark ends the token, and not when a backslash comes right before it.
            // Tabs and newlines are not separators.
            foreach (char c in res)
            {
                if (!isQuoted)
                {
                    if (c == '=')
                    {
                        if (currentString.IsSet())
                        {
                            strings.Add(currentString);                            
                        }
                        currentString = "";
                        strings.Add("=");
                    }
                    else if (c == '"' || c == '\'')
                    {
                        isQuoted = true;
                        quote = c;
                        currentString += c.ToString();
                    }
                    else if(c == ' ')
                    {
                        if(currentString.IsSet())
                        {
                            strings.Add(currentString);
                        }
                        currentString = "";
                    }
                    else
                    {
                        currentString += c.ToString();
                    }
                }
                else
                {
                    if (c == quote && previous != '\\')
                    {
                        currentString += c.ToString();
                        strings.Add(currentString);
                        currentString = "";
                        isQuoted = false;
                    }
                    else
                    {
                        currentString += c.ToString();
                    }
                }
                previous = c;
            }
            if (currentString.IsSet())
            {
                strings.Add(currentString);
            }
            // Key Value Pairs
            bool wasEquals = false;
            string key = null;
            {
                // The token after "=" becomes the value of the pending key. For id, =, "a", hidden
                // this gives id → "a" and hidden → "Unary Attribute". A key that is repeated with
                // a value makes Dictionary.Add throw ArgumentException.
                foreach (var token in strings)
                {
                    if(token == "=")
                    {
                        wasEquals = true;
                    }
                    else if(wasEquals)
                    {
                        _attributes.Add(key, token);

                        key = null;
                        wasEquals = false;
                    }
                    else
                    {
                        // A key followed by another name instead of "=" had no value, so it is
                        // stored as a unary attribute unless it is already present.
                        if(key != null)
                        {
                            if(!_attributes.ContainsKey(key))
                            {
                                _attributes.Add(key, "Unary Attribute");
                            }
                        }
                        key = token;
                    }
                }
                // A trailing key with no "=" after it is stored the same way.
                if (key != null && !_attributes.ContainsKey(key))
                {
                    _attributes.Add(key, "Unary Attribute");
                }
            }
        }

    }
}
