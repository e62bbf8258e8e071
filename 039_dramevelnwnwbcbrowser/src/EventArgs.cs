/*
 * Defines the event data the browser controls raise: a COM-visible interface for each kind of
 * event with a class implementing it, two argument classes without the COM attribute, and the
 * download item record. Each class takes its read-only values in the constructor. Settable members
 * such as Cancel, AbortMessage, ScriptToExecuteInScope, NewWebBrowserCtrl, User, Password,
 * WindowProxy and Handled are how a handler answers the code that raised the event. Because C#
 * classes have one base class, classes that need Cancel derive from CancellableEventArgs and
 * repeat Url and TopLevel instead of inheriting them from WebResourceEventArgs.
 */
namespace dramevel.nw.nwbc.browser
{
    using System;
    using System.IO;
    using System.Runtime.InteropServices;
    using System.Security;
    using System.Windows.Input;

    // The event data of the browser controls. The interfaces cross the process boundary of the external browser host
    // (017/023), so they and their classes are visible to COM.

    [ComVisible(true)]
    public interface ICancellableEventArgs
    {
        /// <summary>
        /// Every cancellable argument class below gets this from CancellableEventArgs. It starts
        /// false and only a handler changes it.
        /// </summary>
        bool Cancel { get; set; }
    }

    /// <summary>
    /// The shared shape of events about one resource: its url, and whether it belongs to the
    /// top-level document (false for a frame).
    /// </summary>
    [ComVisible(true)]
    public interface IWebResourceEventArgs
    {
        string Url { get; }
        bool TopLevel { get; }
    }

    [ComVisible(true)]
    public interface IScriptObjectAvailableEventArgs : IWebResourceEventArgs
    {
        string DocumentMode { get; }
        /// <summary>Script a handler hands back to run in the scope of the new script object.</summary>
        string ScriptToExecuteInScope { get; set; }
    }

    [ComVisible(true)]
    public interface INavigationStartingEventArgs : ICancellableEventArgs
    {
        INavigateData NavigationData { get; }
        /// <summary>
        /// Declared again because this interface extends ICancellableEventArgs, not
        /// IWebResourceEventArgs. The url comes from NavigationData.
        /// </summary>
        bool TopLevel { get; }
        /// <summary>A message shown (as an about: page) instead of the cancelled page.</summary>
        string AbortMessage { get; set; }
        /// <summary>
        /// Starts from the constructor's value, which is false unless given, and a handler may
        /// change it.
        /// </summary>
        bool HideNwbcInUseragent { get; set; }
    }

    [ComVisible(true)]
    public interface INavigationFailedEventArgs
    {
        /// <summary>
        /// Url and TopLevel are repeated rather than inherited, so code written against
        /// IWebResourceEventArgs cannot take this argument.
        /// </summary>
        string Url { get; }
        bool TopLevel { get; }
        /// <summary>The engine's error (HTTP status, error code or name), or the control that took the navigation over.</summary>
        object StatusCode { get; }
    }

    [ComVisible(true)]
    public interface IDomContentLoadedEventArgs : IWebResourceEventArgs
    {
        int ScrollHeight { get; }
        int ScrollWidth { get; }
        /// <summary>
        /// Holds the array reference passed to the constructor, not a copy, so the raiser and every
        /// handler share one array.
        /// </summary>
        byte[] PostData { get; }
    }

    [ComVisible(true)]
    public interface INewWindowRequestedEventArgs : ICancellableEventArgs
    {
        string Url { get; }
        bool EnforceWindow { get; }
        string Referrer { get; }
        bool SuggestWindow { get; }
        /// <summary>
        /// Height comes before Width here and in the constructor, while PopupResizeEventArgs takes
        /// width first. Check the argument order when creating either.
        /// </summary>
        int Height { get; }
        int Width { get; }
        bool IsCrossBrowser { get; }
        bool IsPopup { get; }
        /// <summary>The control a handler creates for the new window.</summary>
        IControlWrapper NewWebBrowserCtrl { get; set; }
    }

    [ComVisible(true)]
    public interface IRefreshEventArgs
    {
        /// <summary>
        /// Defaults to false through the constructor's optional parameter.
        /// </summary>
        bool Completely { get; }
    }

    [ComVisible(true)]
    public interface IFileDownloadEventArgs : ICancellableEventArgs
    {
        string Url { get; }
        string FileName { get; }
        /// <summary>0 started, 50 in progress, 100 finished.</summary>
        int Progress { get; }
    }

    [ComVisible(true)]
    public interface IResourceDownloadEventArgs : ICancellableEventArgs
    {
        string Url { get; }
        /// <summary>Request headers (ResourceDownloadStarting) or the response (ResourceDownloaded).</summary>
        string Headers { get; }
    }

    [ComVisible(true)]
    public interface IBasicAuthenticationRequestedEventArgs : ICancellableEventArgs
    {
        string OriginUrl { get; }
        string Scheme { get; }
        string Host { get; }
        string Realm { get; }
        string User { get; set; }
        /// <summary>
        /// User and Password start null and are filled by a handler. SecureString keeps the
        /// password out of a plain string.
        /// </summary>
        SecureString Password { get; set; }
    }

    [ComVisible(true)]
    public interface ICertificateIssueEventArgs : ICancellableEventArgs
    {
        string Url { get; }
        /// <summary>
        /// Carried unchanged from the engine.
        /// </summary>
        uint CertStatus { get; }
        /// <summary>
        /// Fixed at construction, unlike Cancel, so a handler cannot change it.
        /// </summary>
        bool MustBlockNavigation { get; }
    }

    [ComVisible(true)]
    public interface ITabOutEventArgs
    {
        bool Forward { get; }
    }

    [ComVisible(true)]
    public interface IOpenUrlWithTargetDispositionEventArgs : ICancellableEventArgs
    {
        string Url { get; }
        /// <summary>
        /// BrowserNavigationMode has alias names (TAB equals Tab, NEW_WINDOW equals Window), so a
        /// comparison with either spelling matches.
        /// </summary>
        BrowserNavigationMode NavigationMode { get; }
    }

    [ComVisible(true)]
    public interface IPopupResizeEventArgs
    {
        int Width { get; }
        int Height { get; }
    }

    [ComVisible(true)]
    public interface IWindowOpeningEventArgs
    {
        string WindowId { get; }
        string OpenerWindowId { get; }
        string Features { get; }
        object OpenerProxy { get; }
    }

    [ComVisible(true)]
    public interface IWindowProxyRequestedEventArgs
    {
        string WindowName { get; }
        string OpenerLocation { get; }
        /// <summary>
        /// The handler's answer; it stays null until a handler sets it.
        /// </summary>
        IWindowProxy WindowProxy { get; set; }
    }

    [ComVisible(true)]
    public interface IMessagePostedEventArgs
    {
        object Message { get; }
        string TargetOrigin { get; }
        string TargetWindowId { get; }
        string Origin { get; }
        string SourceWindowId { get; }
    }

    [ComVisible(true)]
    public interface IMessageReceiverRegisteredEventArgs
    {
        object Receiver { get; }
        string WindowId { get; }
        string CurrentLocation { get; }
    }

    /// <summary>
    /// Unlike the interfaces above, this one has no ComVisible attribute, so its COM visibility
    /// falls to the assembly's default.
    /// </summary>
    public interface IDownloadItemEventArgs
    {
        BrowserDownloadItem DownloadItem { get; }
    }

    /// <summary>
    /// ClassInterfaceType.None stops COM from generating a class interface. COM callers then reach
    /// these objects only through the interfaces each class implements.
    /// </summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class CancellableEventArgs : EventArgs, ICancellableEventArgs
    {
        public bool Cancel { get; set; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class WebResourceEventArgs : EventArgs, IWebResourceEventArgs
    {
        /// <summary>
        /// Base of ScriptObjectAvailableEventArgs and DomContentLoadedEventArgs. Neither value can
        /// change after construction.
        /// </summary>
        public WebResourceEventArgs(string url, bool topLevel)
        {
            Url = url;
            TopLevel = topLevel;
        }

        public string Url { get; }
        public bool TopLevel { get; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class ScriptObjectAvailableEventArgs : WebResourceEventArgs, IScriptObjectAvailableEventArgs
    {
        /// <summary>
        /// Passes url and top-level flag to the base. DocumentMode is fixed, while
        /// ScriptToExecuteInScope stays null for a handler to fill.
        /// </summary>
        public ScriptObjectAvailableEventArgs(string url, bool topLevel, string documentMode) : base(url, topLevel)
        {
            DocumentMode = documentMode;
        }

        public string DocumentMode { get; }
        public string ScriptToExecuteInScope { get; set; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class NavigationStartingEventArgs : CancellableEventArgs, INavigationStartingEventArgs
    {
        /// <summary>
        /// NavigationData is stored as given, and nothing here checks it for null.
        /// </summary>
        public NavigationStartingEventArgs(INavigateData navigationData, bool topLevel, bool hideNwbcInUseragent = false)
        {
            NavigationData = navigationData;
            TopLevel = topLevel;
            HideNwbcInUseragent = hideNwbcInUseragent;
        }

        public INavigateData NavigationData { get; }
        public bool TopLevel { get; }
        public string AbortMessage { get; set; }
        public bool HideNwbcInUseragent { get; set; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class NavigationFailedEventArgs : EventArgs, INavigationFailedEventArgs
    {
        public NavigationFailedEventArgs(string url, bool topLevel, object statusCode)
        {
            Url = url;
            TopLevel = topLevel;
            StatusCode = statusCode;
        }

        public string Url { get; }
        public bool TopLevel { get; }
        public object StatusCode { get; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class DomContentLoadedEventArgs : WebResourceEventArgs, IDomContentLoadedEventArgs
    {
        /// <summary>
        /// The scroll sizes are stored as given, with no check of range or sign.
        /// </summary>
        public DomContentLoadedEventArgs(string url, bool topLevel, int scrollHeight, int scrollWidth, byte[] postData) : base(url, topLevel)
        {
            ScrollHeight = scrollHeight;
            ScrollWidth = scrollWidth;
            PostData = postData;
        }

        public int ScrollHeight { get; }
        public int ScrollWidth { get; }
        public byte[] PostData { get; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class NewWindowRequestedEventArgs : CancellableEventArgs, INewWindowRequestedEventArgs
    {
        /// <summary>
        /// All eight values are read-only afterwards. Only Cancel and NewWebBrowserCtrl can change
        /// once the argument is raised.
        /// </summary>
        public NewWindowRequestedEventArgs(string url, bool enforceWindow, string referrer, bool suggestWindow, int height, int width, bool isCrossBrowser, bool isPopup)
        {
            Url = url;
            EnforceWindow = enforceWindow;
            Referrer = referrer;
            SuggestWindow = suggestWindow;
            Height = height;
            Width = width;
            IsCrossBrowser = isCrossBrowser;
            IsPopup = isPopup;
        }

        public string Url { get; }
        public bool EnforceWindow { get; }
        public string Referrer { get; }
        public bool SuggestWindow { get; }
        public int Height { get; }
        public int Width { get; }
        public bool IsCrossBrowser { get; }
        public bool IsPopup { get; }
        public IControlWrapper NewWebBrowserCtrl { get; set; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class RefreshEventArgs : EventArgs, IRefreshEventArgs
    {
        public RefreshEventArgs(bool completely = false)
        {
            Completely = completely;
        }

        public bool Completely { get; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class FileDownloadEventArgs : CancellableEventArgs, IFileDownloadEventArgs
    {
        public FileDownloadEventArgs(string url, string fileName, int progress)
        {
            Url = url;
            FileName = fileName;
            Progress = progress;
        }

        public string Url { get; }
        public string FileName { get; }
        public int Progress { get; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class ResourceDownloadEventArgs : CancellableEventArgs, IResourceDownloadEventArgs
    {
        public ResourceDownloadEventArgs(string url, string headers)
        {
            Url = url;
            Headers = headers;
        }

        public string Url { get; }
        public string Headers { get; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class BasicAuthenticationRequestedEventArgs : CancellableEventArgs, IBasicAuthenticationRequestedEventArgs
    {
        /// <summary>
        /// The credentials are not constructor parameters. The origin and challenge fields are
        /// fixed, and User and Password are left for a handler to supply.
        /// </summary>
        public BasicAuthenticationRequestedEventArgs(string originUrl, string scheme, string host, string realm)
        {
            OriginUrl = originUrl;
            Scheme = scheme;
            Host = host;
            Realm = realm;
        }

        public string OriginUrl { get; }
        public string Scheme { get; }
        public string Host { get; }
        public string Realm { get; }
        public string User { get; set; }
        public SecureString Password { get; set; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class CertificateIssueEventArgs : CancellableEventArgs, ICertificateIssueEventArgs
    {
        public CertificateIssueEventArgs(string url, uint certStatus, bool mustBlockNavigation)
        {
            Url = url;
            CertStatus = certStatus;
            MustBlockNavigation = mustBlockNavigation;
        }

        public string Url { get; }
        public uint CertStatus { get; }
        public bool MustBlockNavigation { get; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class TabOutEventArgs : EventArgs, ITabOutEventArgs
    {
        public TabOutEventArgs(bool forward)
        {
            Forward = forward;
        }

        public bool Forward { get; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class OpenUrlWithTargetDispositionEventArgs : CancellableEventArgs, IOpenUrlWithTargetDispositionEventArgs
    {
        /// <summary>
        /// The mode is fixed, so a handler can only accept or cancel the request.
        /// </summary>
        public OpenUrlWithTargetDispositionEventArgs(string url, BrowserNavigationMode navigationMode)
        {
            Url = url;
            NavigationMode = navigationMode;
        }

        public string Url { get; }
        public BrowserNavigationMode NavigationMode { get; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class PopupResizeEventArgs : EventArgs, IPopupResizeEventArgs
    {
        /// <summary>
        /// Takes width first, the reverse of NewWindowRequestedEventArgs.
        /// </summary>
        public PopupResizeEventArgs(int width, int height)
        {
            Width = width;
            Height = height;
        }

        public int Width { get; }
        public int Height { get; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class WindowOpeningEventArgs : EventArgs, IWindowOpeningEventArgs
    {
        public WindowOpeningEventArgs(string windowId, string openerWindowId, string features, object openerProxy)
        {
            WindowId = windowId;
            OpenerWindowId = openerWindowId;
            Features = features;
            OpenerProxy = openerProxy;
        }

        public string WindowId { get; }
        public string OpenerWindowId { get; }
        public string Features { get; }
        public object OpenerProxy { get; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class WindowProxyRequestedEventArgs : EventArgs, IWindowProxyRequestedEventArgs
    {
        /// <summary>
        /// WindowProxy is not a parameter; it starts null and is filled by a handler.
        /// </summary>
        public WindowProxyRequestedEventArgs(string windowName, string openerLocation)
        {
            WindowName = windowName;
            OpenerLocation = openerLocation;
        }

        public string WindowName { get; }
        public string OpenerLocation { get; }
        public IWindowProxy WindowProxy { get; set; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class MessagePostedEventArgs : EventArgs, IMessagePostedEventArgs
    {
        /// <summary>
        /// All five values are fixed, and none is checked for null.
        /// </summary>
        public MessagePostedEventArgs(object message, string targetOrigin, string targetWindowId, string origin, string sourceWindowId)
        {
            Message = message;
            TargetOrigin = targetOrigin;
            TargetWindowId = targetWindowId;
            Origin = origin;
            SourceWindowId = sourceWindowId;
        }

        public object Message { get; }
        public string TargetOrigin { get; }
        public string TargetWindowId { get; }
        public string Origin { get; }
        public string SourceWindowId { get; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class MessageReceiverRegisteredEventArgs : EventArgs, IMessageReceiverRegisteredEventArgs
    {
        public MessageReceiverRegisteredEventArgs(object receiver, string windowId, string currentLocation)
        {
            Receiver = receiver;
            WindowId = windowId;
            CurrentLocation = currentLocation;
        }

        public object Receiver { get; }
        public string WindowId { get; }
        public string CurrentLocation { get; }
    }

    /// <summary>A key gesture the engine passes on; a handler that runs it as a shell command sets Handled.</summary>
    public class InputGestureEventArgs : EventArgs
    {
        /// <summary>
        /// A WPF KeyGesture. This class implements no interface and has no COM attribute, unlike
        /// the COM-visible arguments above.
        /// </summary>
        public KeyGesture InputGesture { get; set; }
        public bool Handled { get; set; }
    }

    public class DownloadItemEventArgs : EventArgs, IDownloadItemEventArgs
    {
        public DownloadItemEventArgs(BrowserDownloadItem downloadItem)
        {
            // Keeps the item reference without copying it. Every property of the item is settable,
            // so a reader sees the object's values as they are when read.
            DownloadItem = downloadItem;
        }

        public BrowserDownloadItem DownloadItem { get; }
    }

    /// <summary>A download run by the engine, as the shell's download list shows it.</summary>
    public class BrowserDownloadItem
    {
        public int Id { get; set; }
        public string Url { get; set; }
        public string OriginalUrl { get; set; }
        public string SuggestedFileName { get; set; }
        public string FullPath { get; set; }
        public string MimeType { get; set; }
        public long TotalBytes { get; set; }
        /// <summary>
        /// ReceivedBytes, TotalBytes and PercentComplete are set separately, and nothing here
        /// derives one from another.
        /// </summary>
        public long ReceivedBytes { get; set; }
        public int PercentComplete { get; set; }
        public long CurrentSpeed { get; set; }
        /// <summary>
        /// Nullable: StartTime and EndTime stay null until a value is assigned.
        /// </summary>
        public DateTime? StartTime { get; set; }
        public DateTime? EndTime { get; set; }
        /// <summary>
        /// IsInProgress, IsComplete and IsCancelled are independent flags, and nothing here keeps
        /// them exclusive.
        /// </summary>
        public bool IsInProgress { get; set; }
        public bool IsComplete { get; set; }
        public bool IsCancelled { get; set; }

        /// <summary>The file's name: that of the saved file, else the suggested one.</summary>
        public string FileName => Path.GetFileName(FullPath ?? SuggestedFileName ?? "");
    }
}
