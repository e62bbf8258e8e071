namespace dramevel.nw.nwbc.browser
{
    using mshtml;
    using System.ComponentModel;
    using System.Runtime.CompilerServices;

    /// <summary>
    /// WebBrowser web debug tools 
    /// </summary>
    public interface IWebDebugTools : INotifyPropertyChanged
    {
        /// <summary>
        /// Enables or disables the sync between the HTML Inspector selected element and the browser.
        /// On IE: Please see: https://learn.microsoft.com/en-us/archive/msdn-magazine/2007/january/internet-explorer-scripting-transparent-web-page-overlays-with-ie7
        /// On Webview2:  Please see: https://learn.microsoft.com/en-us/microsoft-edge/webview2/samples/webview2sxsdemo
        /// </summary>
        bool SyncSelectedElement { get; set; }

        /// <summary>
        /// Gets the current browser Document 
        /// </summary>
        IHtmlDocument Document { get; }

        /// <summary>
        /// Sets the native document object (COM object). Supported COM type: IHTMLDocument2, ICoreWebView2,...
        /// </summary>
        object NativeDocument { set; }

        /// <summary>
        /// Invalidates the document after any changes.
        /// </summary>
        void InvalidateDocument();
    }
}
