// Stand-in for CefSharp: the browser, request and handler interfaces. A handler interface holds the calls the stand-in
// engine (WinForms/ChromiumWebBrowser) makes; a caller's handler class may carry further methods of its own.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using CefSharp.Structs;

namespace CefSharp
{
    public interface IWebBrowser : IDisposable
    {
        void Load(string url);
    }

    public interface IBrowser
    {
        bool IsDisposed { get; }
        bool IsLoading { get; }
        bool IsPopup { get; }
        IFrame MainFrame { get; }
        void CloseBrowser(bool forceClose);
        void StopLoad();
        /// <summary>
        /// ShowDevTools is declared on IBrowser in this stub, while in CefSharp it belongs to
        /// IBrowserHost and an IBrowser reaches it through an extension method.
        /// </summary>
        void ShowDevTools();
    }

    public interface IBrowserHost
    {
        void SetAccessibilityState(CefState accessibilityState);
    }

    public interface IFrame
    {
        bool IsMain { get; }
        bool IsValid { get; }
        string Url { get; }
        long Identifier { get; }
        IRequest CreateRequest();
        void LoadRequest(IRequest request);
        Task<string> GetTextAsync();
    }

    public interface IRequest
    {
        string Url { get; set; }
        string Method { get; set; }
        NameValueCollection Headers { get; set; }
        ResourceType ResourceType { get; }
        IPostData PostData { get; }
    }

    public interface IPostData
    {
        IList<IPostDataElement> Elements { get; }
        void AddData(string data, Encoding encoding);
    }

    public interface IPostDataElement
    {
        PostDataElementType Type { get; }
        byte[] Bytes { get; }
    }

    public interface IResponse
    {
        int StatusCode { get; set; }
        string StatusText { get; set; }
        string MimeType { get; set; }
        NameValueCollection ResponseHeaders { get; }
    }

    public interface ISslInfo
    {
        CertStatus CertStatus { get; }
    }

    public interface ICallback : IDisposable
    {
        void Continue();
    }

    public interface IRequestCallback : IDisposable
    {
        void Continue(bool allow);
        void Cancel();
    }

    public interface IAuthCallback : IDisposable
    {
        void Continue(string username, string password);
        void Cancel();
    }

    public interface IBeforeDownloadCallback : IDisposable
    {
        bool IsDisposed { get; }
        void Continue(string downloadPath, bool showDialog);
    }

    public interface IDownloadItemCallback
    {
        void Cancel();
    }

    public interface IJsDialogCallback : IDisposable
    {
        void Continue(bool success, string userInput);
    }

    /// <summary>
    /// Has no members in this stub, while CefSharp's version carries Select, which picks the client
    /// certificate to send.
    /// </summary>
    public interface ISelectClientCertificateCallback
    {
    }

    /// <summary>
    /// Empty in this stub, while CefSharp's version has Continue, taking a menu command and event
    /// flags, and Cancel.
    /// </summary>
    public interface IRunContextMenuCallback
    {
    }

    /// <summary>
    /// Has no members here, while CefSharp's filter answers CanSendCookie and CanSaveCookie for
    /// each cookie.
    /// </summary>
    public interface ICookieAccessFilter
    {
    }

    /// <summary>
    /// Has no members in this stub, whereas CefSharp's DOM node exposes its tag name and
    /// attributes.
    /// </summary>
    public interface IDomNode
    {
    }

    public interface IRequestContext
    {
        object GetPreference(string name);
    }

    public interface IPopupFeatures
    {
        int X { get; }
        bool XSet { get; }
        int Y { get; }
        bool YSet { get; }
        int Width { get; }
        bool WidthSet { get; }
        int Height { get; }
        bool HeightSet { get; }
        bool MenuBarVisible { get; }
        bool StatusBarVisible { get; }
        bool ToolBarVisible { get; }
        bool ScrollbarsVisible { get; }
    }

    public interface IWindowInfo
    {
        int X { get; set; }
        int Y { get; set; }
        int Width { get; set; }
        int Height { get; set; }
        uint Style { get; set; }
        uint ExStyle { get; set; }
        bool WindowlessRenderingEnabled { get; set; }
        IntPtr ParentWindowHandle { get; set; }
        void SetAsChild(IntPtr parentHandle, int left, int top, int right, int bottom);
    }

    public interface IBrowserSettings
    {
        CefState ImageLoading { get; set; }
        CefState Javascript { get; set; }
        int DefaultFontSize { get; set; }
    }

    public interface IMenuModel
    {
        bool Clear();
        bool AddSeparator();
        bool AddItem(CefMenuCommand commandId, string label);
        int GetIndexOf(CefMenuCommand commandId);
        bool InsertItemAt(int index, CefMenuCommand commandId, string label);
        bool InsertSeparatorAt(int index);
    }

    public interface IContextMenuParams
    {
        ContextMenuType TypeFlags { get; }
        string LinkUrl { get; }
        ContextMenuMediaType MediaType { get; }
        string SourceUrl { get; }
    }

    public interface ICookieVisitor : IDisposable
    {
        bool Visit(Cookie cookie, int count, int total, ref bool deleteCookie);
    }

    public interface ICookieManager
    {
        bool VisitAllCookies(ICookieVisitor visitor);
        bool VisitUrlCookies(string url, bool includeHttpOnly, ICookieVisitor visitor);
        bool SetCookie(string url, Cookie cookie);
    }

    public interface IJavascriptObjectRepository
    {
        void RegisterChromeExternalProxy(object proxy);
    }

    public interface ISchemeHandlerFactory
    {
        IResourceHandler Create(IBrowser browser, IFrame frame, string schemeName, IRequest request);
    }

    public interface IResourceHandler : IDisposable
    {
        bool ProcessRequest(IRequest request, ICallback callback);
        void GetResponseHeaders(IResponse response, out long responseLength, out string redirectUrl);
        bool ReadResponse(Stream dataOut, out int bytesRead, ICallback callback);
        void Cancel();
    }

    public interface IResponseFilter : IDisposable
    {
        bool InitFilter();
        FilterStatus Filter(Stream dataIn, out long dataInRead, Stream dataOut, out long dataOutWritten);
    }

    public interface IRequestHandler
    {
        bool OnBeforeBrowse(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, bool userGesture, bool isRedirect);
        bool OnOpenUrlFromTab(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, string targetUrl, WindowOpenDisposition targetDisposition, bool userGesture);
        IResourceRequestHandler GetResourceRequestHandler(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, bool isNavigation, bool isDownload, string requestInitiator, ref bool disableDefaultHandling);
        bool OnCertificateError(IWebBrowser chromiumWebBrowser, IBrowser browser, CefErrorCode errorCode, string requestUrl, ISslInfo sslInfo, IRequestCallback callback);
        bool GetAuthCredentials(IWebBrowser chromiumWebBrowser, IBrowser browser, string originUrl, bool isProxy, string host, int port, string realm, string scheme, IAuthCallback callback);
    }

    public interface IResourceRequestHandler
    {
        CefReturnValue OnBeforeResourceLoad(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IRequestCallback callback);
        IResourceHandler GetResourceHandler(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request);
        void OnResourceRedirect(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response, ref string newUrl);
        bool OnResourceResponse(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response);
        IResponseFilter GetResourceResponseFilter(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response);
        void OnResourceLoadComplete(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response, UrlRequestStatus status, long receivedContentLength);
        bool OnProtocolExecution(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request);
    }

    public interface ILoadHandler
    {
        void OnLoadingStateChange(IWebBrowser chromiumWebBrowser, LoadingStateChangedEventArgs loadingStateChangedArgs);
        void OnFrameLoadStart(IWebBrowser chromiumWebBrowser, FrameLoadStartEventArgs frameLoadStartArgs);
        void OnFrameLoadEnd(IWebBrowser chromiumWebBrowser, FrameLoadEndEventArgs frameLoadEndArgs);
        void OnLoadError(IWebBrowser chromiumWebBrowser, LoadErrorEventArgs loadErrorArgs);
    }

    public interface IDisplayHandler
    {
        void OnAddressChanged(IWebBrowser chromiumWebBrowser, AddressChangedEventArgs addressChangedArgs);
        void OnTitleChanged(IWebBrowser chromiumWebBrowser, TitleChangedEventArgs titleChangedArgs);
        void OnFaviconUrlChange(IWebBrowser chromiumWebBrowser, IBrowser browser, IList<string> urls);
    }

    public interface IDownloadHandler
    {
        void OnBeforeDownload(IWebBrowser chromiumWebBrowser, IBrowser browser, DownloadItem downloadItem, IBeforeDownloadCallback callback);
        void OnDownloadUpdated(IWebBrowser chromiumWebBrowser, IBrowser browser, DownloadItem downloadItem, IDownloadItemCallback callback);
    }

    public interface IFindHandler
    {
        void OnFindResult(IWebBrowser chromiumWebBrowser, IBrowser browser, int identifier, int count, Rect selectionRect, int activeMatchOrdinal, bool finalUpdate);
    }

    public interface IKeyboardHandler
    {
        bool OnPreKeyEvent(IWebBrowser chromiumWebBrowser, IBrowser browser, KeyType type, int windowsKeyCode, int nativeKeyCode, CefEventFlags modifiers, bool isSystemKey, ref bool isKeyboardShortcut);
        bool OnKeyEvent(IWebBrowser chromiumWebBrowser, IBrowser browser, KeyType type, int windowsKeyCode, int nativeKeyCode, CefEventFlags modifiers, bool isSystemKey);
    }

    public interface IFocusHandler
    {
        void OnGotFocus(IWebBrowser chromiumWebBrowser, IBrowser browser);
        bool OnSetFocus(IWebBrowser chromiumWebBrowser, IBrowser browser, CefFocusSource source);
        void OnTakeFocus(IWebBrowser chromiumWebBrowser, IBrowser browser, bool next);
    }

    public interface IContextMenuHandler
    {
        void OnBeforeContextMenu(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IContextMenuParams parameters, IMenuModel model);
        bool OnContextMenuCommand(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IContextMenuParams parameters, CefMenuCommand commandId, CefEventFlags eventFlags);
        void OnContextMenuDismissed(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame);
        bool RunContextMenu(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IContextMenuParams parameters, IMenuModel model, IRunContextMenuCallback callback);
    }

    public interface IJsDialogHandler
    {
        bool OnBeforeUnloadDialog(IWebBrowser chromiumWebBrowser, IBrowser browser, string messageText, bool isReload, IJsDialogCallback callback);
    }

    public interface ILifeSpanHandler
    {
        bool OnBeforePopup(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, string targetUrl, string targetFrameName, WindowOpenDisposition targetDisposition, bool userGesture, IPopupFeatures popupFeatures, IWindowInfo windowInfo, IBrowserSettings browserSettings, ref bool noJavascriptAccess, out IWebBrowser newBrowser);
        void OnAfterCreated(IWebBrowser chromiumWebBrowser, IBrowser browser);
        bool DoClose(IWebBrowser chromiumWebBrowser, IBrowser browser);
        void OnBeforeClose(IWebBrowser chromiumWebBrowser, IBrowser browser);
    }

    /// <summary>Not called by the stand-in: it has no render process.</summary>
    public interface IRenderProcessMessageHandler
    {
    }

    /// <summary>Not called by the stand-in: it makes no request contexts of its own.</summary>
    public interface IRequestContextHandler
    {
    }

    public interface IBrowserProcessHandler
    {
        void OnContextInitialized();
    }
}
