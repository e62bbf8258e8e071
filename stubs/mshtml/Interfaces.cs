// Stand-in for the HTML document object library of the IE engine (mshtml): the document and element interfaces with
// the members the browser controls read. There is no engine behind them here; the AxBrowserUtil stand-in implements
// the document of the page it loaded.
using System.Runtime.InteropServices;

namespace mshtml
{
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IHTMLDocument
    {
        /// <summary>The page's script engine object (window).</summary>
        object Script { get; }
    }

    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IHTMLDocument2 : IHTMLDocument
    {
        IHTMLElement body { get; }
        string readyState { get; }
        string title { get; set; }
        string url { get; set; }
    }

    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IHTMLElement
    {
        string className { get; set; }
        string id { get; set; }
        string tagName { get; }
        IHTMLElement parentElement { get; }
        IHTMLStyle style { get; }
        string innerHTML { get; set; }
        string innerText { get; set; }
        string outerHTML { get; set; }
        string outerText { get; set; }
        /// <summary>The child elements (enumerable of IHTMLElement).</summary>
        object children { get; }
    }

    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IHTMLElement2
    {
        int scrollHeight { get; }
        int scrollWidth { get; }
    }

    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IHTMLStyle
    {
        string borderStyle { get; set; }
        string borderWidth { get; set; }
        string borderColor { get; set; }
    }

    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IHTMLMetaElement
    {
        string charset { get; set; }
        string content { get; set; }
        string httpEquiv { get; set; }
        string name { get; set; }
        string url { get; set; }
    }

    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IHTMLCommentElement
    {
        string text { get; set; }
    }
}
