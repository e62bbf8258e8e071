using System.Collections.Generic;
using System.Net;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace dramevel.nw.nwbc.browser.external
{
    /// <summary>
    ///   COM browser event interface. Remote browser uses to notify client about events in the WebView.
    /// </summary>
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [ComVisible(true)]
    public interface IRemoteBrowserEvents
    {
        /// <summary>
        ///   Notification that client application must handle tab out
        /// </summary>
        /// <param name="forward">True tab key is pressed, otherwise shift + tab key is pressed</param>
        /// <returns>True if application handles this</returns>
        [DispId(1)]
        bool OnTabOut(bool forward);

        /// <summary>
        ///   Keydown came through javascript, allows controlling the environment,
        ///   like dialog-closing on Esc (IE doesn't route them to activex by default).
        /// </summary>
        /// <param name="key">Key</param>
        /// <param name="modifiers">Modifiers</param>
        [DispId(18)]
        void OnKeyGesture(Keys key, Keys modifiers);

        /// <summary>
        ///   Focus is lost
        /// </summary>
        /// <param name="newOwnerHwnd">New owner handle</param>
        [DispId(20)]
        void OnFocusLost(int newOwnerHwnd);

        /// <summary>
        ///   Focus is received
        /// </summary>
        [DispId(21)]
        void OnFocusReceived();

        /// <summary>
        ///   Menu shortcut
        /// </summary>
        [DispId(25)]
        void OnMenuShortcut();

        /// <summary>
        ///   UI blocked
        /// </summary>
        [DispId(23)]
        void OnUiBlocked();

        /// <summary>
        ///   UI unblocked
        /// </summary>
        [DispId(24)]
        void OnUiUnblocked();

        /// <summary>
        ///   User interaction event
        /// </summary>
        [DispId(28)]
        void OnUserInteraction();

        /// <summary>
        ///   Favicon url has been updated
        /// </summary>
        /// <param name="args">Event args</param>
        [DispId(2)]
        void OnFaviconUrlChanged(IWebResourceEventArgs args);

        /// <summary>
        ///   Navigation starting
        /// </summary>
        /// <param name="args">Event args</param>
        [DispId(3)]
        void OnNavigationStarting(INavigationStartingEventArgs args);

        /// <summary>
        ///   Navigation completed.
        /// </summary>
        /// <param name="args">Event args</param>
        [DispId(4)]
        void OnNavigationCompleted(IWebResourceEventArgs args);

        /// <summary>
        ///   Dom content has been loaded
        /// </summary>
        /// <param name="args">Event args</param>
        [DispId(5)]
        void OnDomContentLoaded(IDomContentLoadedEventArgs args);

        /// <summary>
        ///   Web view 2: window closing (forced by window.close): cancel or return handle for the main window
        ///   Give uw the cancel to set e.handle to window handle or handle browser child window if required.
        /// </summary>
        /// <param name="args">Event args</param>
        [DispId(6)]
        void OnClosing(ICancellableEventArgs args);

        /// <summary>
        ///   Navigation failed
        /// </summary>
        /// <param name="args">Event args</param>
        [DispId(7)]
        void OnNavigationFailed(INavigationFailedEventArgs args);

        /// <summary>
        ///   New window requested. Give uw the cancel to handle browser child window if required.
        /// </summary>
        [DispId(8)]
        void OnNewWindowRequested(INewWindowRequestedEventArgs args, ref string nativeBrowserMonikerName);

        /// <summary>
        ///   An external object is available
        /// </summary>
        /// <param name="args">Control name selector</param>
        [DispId(9)]
        void OnScriptObjectAvailable(IWebResourceEventArgs args);

        /// <summary>
        ///   A full page reload was requested.
        /// </summary>
        /// <param name="args">Event args</param>
        [DispId(10)]
        void OnUserRefresh(IRefreshEventArgs args);

        /// <summary>
        ///   Synchronous window.open was requested, this is blocked by webview 2, but to site
        ///   the call will look like it worked.
        /// </summary>
        [DispId(11)]
        void OnUserNewWindow();

        /// <summary>
        ///   Notification that a file download (through webview 2,) is about to occur.  The file to be downloaded should be
        ///   considered final and will not change.  However, the file may not actually be downloaded if the server responds
        ///   with content-disposition:attachment header.
        /// </summary>
        /// <param name="args">Event args</param>
        [DispId(12)]
        void OnFileDownload(IFileDownloadEventArgs args);

        /// <summary>
        ///   Authentication request raised by base browser
        /// </summary>
        /// <param name="args">Event args</param>
        [DispId(13)]
        void OnBasicAuthenticationRequested(IBasicAuthenticationRequestedEventArgs args);

        /// <summary>
        ///   Browser property changed
        /// </summary>
        [DispId(14)]
        void OnPropertyChanged(string propertyName);

        /// <summary>
        ///   Try leave has been completed
        /// </summary>
        /// <param name="succeeded">Succeeded</param>
        [DispId(15)]
        void OnTryLeaveComplete(bool succeeded);

        /// <summary>
        ///   To allow processing by other plugins
        /// </summary>
        /// <param name="args">Event args</param>
        [DispId(26)]
        void OnResourceDownloadStarting(IResourceDownloadEventArgs args);

        /// <summary>
        ///   A resource was download complete notification
        /// </summary>
        /// <param name="args">Event args</param>
        [DispId(16)]
        void OnResourceDownloaded(IResourceDownloadEventArgs args);

        /// <summary>
        ///   Called when cookies aren't found for url to amend them to architecture cookie by plugins
        ///   Needs to return new list of cookies
        /// </summary>
        /// <param name="url">Requested url</param>
        /// <param name="presentCookies">Cookies known already</param>
        /// <returns>Cookies merged from client and parameters</returns>
        [DispId(17)]
        List<Cookie> OnMissingCookiesRequested(string url, List<Cookie> presentCookies);

        /// <summary>
        ///   Navigation in existing frame, otherwise new window would be created. Apps can handle navigation and
        ///   return true that new window not created
        /// </summary>
        /// <param name="navData">Navigate data</param>
        /// <returns>True if NWBC is not needed to create new window</returns>
        [DispId(19)]
        bool OnTryNavigateInExistingFrame(INavigateData navData);

        /// <summary>
        ///   JavaScript errors in web page
        /// </summary>
        /// <param name="errorMessage">JavaScript error</param>
        [DispId(22)]
        void OnJavascriptError(string errorMessage);

        /// <summary>
        ///   Certificate error occurs, needed for the certificate dialog UI.
        /// </summary>
        /// <param name="args">full args</param>
        [DispId(27)]
        void OnCertificateIssue(ICertificateIssueEventArgs args);

        /// <summary>
        ///   Cookies has been set by web content
        /// </summary>
        /// <param name="url">Url</param>
        /// <param name="cookieHeaders">Cookies</param>
        [DispId(29)]
        void OnCookiesSet(string url, string cookieHeaders);
    }
}
