namespace dramevel.nw.nwbc.browser
{
    using System;
    using System.Collections.Generic;
    using System.Threading.Tasks;
    using System.Windows.Forms;

    /// <summary>
    /// A browser control of any engine (IE, Edge, Chromium or one hosted in another process), as the shell drives it.
    /// </summary>
    public interface IWebBrowserCtrl : IDisposable
    {
        object ActiveX { get; }
        string BrowserEngine { get; }
        string BrowserVersion { get; }
        bool Busy { get; }
        bool CanGoBack { get; }
        IWebDebugTools DebugTools { get; }
        bool DisplayDeveloperTools { get; set; }
        string DocumentTitle { get; }
        double DpiScaleFactor { get; set; }
        bool EnableElementEvents { get; set; }
        FontSize FontSize { set; }
        bool IgnoreScriptErrors { get; set; }
        object JavascriptObject { get; }
        string LocationUrl { get; }
        IWebBrowserCtrl Opener { get; set; }
        object OpenerProxy { set; }
        int OpticalZoom { get; set; }
        WebBrowserReadyState ReadyState { get; }
        SecurityEncryptionLevel SecurityLevel { get; }

        void Navigate(string urlString);
        void Navigate(INavigateData navData);
        void Refresh(bool completely);
        void Back();
        void Stop();
        void ExecuteScript(string script);
        IJavascriptResponse EvaluateScript(string name, object[] parameters);
        Task<IJavascriptResponse> EvaluateScriptAsync(string name, params object[] parameters);
        IJavascriptResponse InvokeJsObjectMethod(object jsObject, string methodName, object[] methodParams);
        Task<string> GetDocumentTextAsync();
        void SetExternal(object windowExternal);
        void TryLeavePage(Action<bool> completedCallback);

        event EventHandler<INavigationStartingEventArgs> NavigationStarting;
        event EventHandler<IWebResourceEventArgs> NavigationCompleted;
        event EventHandler<IDomContentLoadedEventArgs> DomContentLoaded;
        event EventHandler<INavigationFailedEventArgs> NavigationFailed;
        event EventHandler<INewWindowRequestedEventArgs> NewWindowRequested;
        event EventHandler<ICancellableEventArgs> Closing;
        event EventHandler<EventArgs> InstanceCrashed;
        event EventHandler<IRefreshEventArgs> UserRefresh;
        event EventHandler<EventArgs> UserNewWindow;
        event EventHandler<IFileDownloadEventArgs> FileDownload;
        event EventHandler<IWebResourceEventArgs> FaviconUrlChanged;
        event EventHandler<IWebResourceEventArgs> ScriptObjectAvailable;
        event EventHandler<IBasicAuthenticationRequestedEventArgs> BasicAuthenticationRequested;
        event EventHandler<IResourceDownloadEventArgs> ResourceDownloadStarting;
        event EventHandler<IResourceDownloadEventArgs> ResourceDownloaded;
        event EventHandler<ITabOutEventArgs> UserTabOut;
        event EventHandler<IOpenUrlWithTargetDispositionEventArgs> OpenUrlWithTargetDisposition;
        event EventHandler<ICertificateIssueEventArgs> CertificateIssue;
        event EventHandler<EventArgs> JsBeforeUnload;
    }

    /// <summary>The UI element behind a browser control (a WinForms Control or a WPF element) and the canvas that shows it.</summary>
    public interface IControlWrapper
    {
        object Control { get; }
        object Canvas { get; set; }
    }

    /// <summary>A control that can run inside the external browser host process.</summary>
    public interface IRemotableWebBrowserCtrl
    {
        bool IsRunningInRemoteContext { get; set; }
        string NativeBrowserMonikerName { get; }
        string DocumentMonikerName { get; }
        Type DebugToolsType { get; }
        bool UseOriginalUserAgentForStandardmodes { get; set; }
    }

    /// <summary>A control that reports the key gestures its engine keeps from the shell.</summary>
    public interface IRemoteInputGestureTransmitter
    {
        event EventHandler<InputGestureEventArgs> RemoteInputGesture;
    }

    /// <summary>A control whose documents get an IE document mode (X-UA-Compatible) injected or adapted.</summary>
    public interface IEmulationModeHandler
    {
        string EmulationMode { get; set; }
        void SetDefaultEmulationMode(string mode);
    }

    /// <summary>A control whose popup pages may ask to be resized (window.resizeTo).</summary>
    public interface IPopupResizeHandler
    {
        event EventHandler<IPopupResizeEventArgs> PopupResize;
    }

    /// <summary>
    /// A browser window that takes part in window.open/postMessage across browser controls: the windows it opened or
    /// was opened by (by name), and the calls they make on it.
    /// </summary>
    public interface IWindowStub
    {
        Dictionary<string, IWindowStub> ReferencedWindows { get; }
        string WindowName { get; set; }
        string OpenerName { get; set; }
        void PostMessage(string message, string targetOrigin, string origin, string sourceWindowId, string targetWindowId);
        void ExecuteWindowMethod(string method, string windowName);
        void SetLocationUrl(string url, bool noHistory, string windowName);
        void OnLocationChanged(string newLocationUrl, string windowName);
        void OnWindowClosed(string windowName);
    }

    /// <summary>Engines that keep their own cookie store (Edge).</summary>
    public interface ICookieProvider
    {
        Task UpdateCookiesAsync();
        Task ClearSessionCookiesAsync();
    }

    /// <summary>Engines that can take a picture of the shown page.</summary>
    public interface IScreenCaptureProvider
    {
        Task<System.Drawing.Image> CaptureScreen();
    }

    /// <summary>Engines that run downloads themselves (Chromium).</summary>
    public interface IDownloadItemHandler
    {
        event EventHandler<IDownloadItemEventArgs> BeforeDownloadStarted;
        event EventHandler<IDownloadItemEventArgs> DownloadItemUpdated;
    }
}
