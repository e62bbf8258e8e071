namespace dramevel.nw.nwbc.browser
{
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.ComponentModel;

    /// <summary>The page's document as the web debug tools show it: a tree of elements and the one selected.</summary>
    public interface IHtmlDocument : INotifyPropertyChanged, IDisposable
    {
        string LocationUrl { get; }
        IHtmlElement RootElement { get; }
        IHtmlElement SelectedElement { get; set; }
        /// <summary>Whether selecting an element in the tree marks it in the page.</summary>
        bool SyncSelectedElement { get; set; }
        /// <summary>A script error of the page, for the tools' console.</summary>
        void OnScriptError(string errorMessage);
    }

    /// <summary>A node of the debug tools' element tree.</summary>
    public interface IDomTreeNode
    {
        bool Expanded { get; set; }
        bool Selected { get; set; }
        bool Highlighted { get; set; }
    }

    /// <summary>One element of the page as the debug tools show it.</summary>
    public interface IHtmlElement : IDomTreeNode
    {
        string ClassName { get; }
        string Id { get; }
        string TagName { get; }
        IHtmlElement ParentElement { get; }
        string InnerHtml { get; }
        string InnerText { get; }
        string OuterHtml { get; }
        string OuterText { get; }
        string Markup { get; }
        IHtmlDocument Document { get; }
        ObservableCollection<IHtmlElement> Children { get; }
        Dictionary<string, string> Attributes { get; }
        List<Detail> Details { get; }
    }

    /// <summary>A titled piece of information on an element (its attributes, its content or its script source), shown
    /// by the debug tools according to its content type; property lists hold their entries as sub details.</summary>
    public class Detail
    {
        public enum ContentTypes
        {
            PLAIN_TEXT,
            PROPERTY_LIST,
            SOURCE_CODE
        }

        public Detail(string title, ContentTypes contentType, string content = null, string source = null)
        {
            Title = title;
            ContentType = contentType;
            Content = content;
            Source = source;
        }

        public string Title { get; }
        public ContentTypes ContentType { get; }
        public string Content { get; }
        /// <summary>Where the content comes from (a script's absolute url), if known.</summary>
        public string Source { get; }
        public List<Detail> SubDetails { get; } = new List<Detail>();
    }
}
