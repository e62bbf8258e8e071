namespace dramevel.nw.nwbc.browser.api
{
    using System;
    using System.Runtime.InteropServices;
    using System.Windows.Forms;
    using dramevel.nw.nwbc.browser.events;

    /// <summary>
    /// The browser object of a page or frame as the IE engine hands it out (the top browser, a frame's browser, the
    /// browser a new window loads in), with the calls the shell makes on it.
    /// </summary>
    [Guid("D30C1661-CDAF-11D0-8A3E-00C04FC9E26E")]
    public interface IWebBrowser2
    {
        bool Busy { get; }
        string LocationURL { get; }
        object Document { get; }
        void Stop();
        void Navigate(string url, ref object flags, ref object targetFrameName, ref object postData, ref object headers);
        void Navigate2(object url, object flags, object targetFrameName, object postData, object headers);
    }

    /// <summary>
    /// The IE-style surface of a browser control as the older web canvas (SapBrowser host) drives it: the WinForms
    /// control, the native browser's properties, navigation and script calls, and its events.
    /// </summary>
    public interface IWebBrowserCtrl : IWebBrowser2
    {
        Control Ctrl { get; }
        object Application { get; }
        bool EnableElementEvents { get; set; }
        bool IgnoreScriptErrors { get; set; }
        bool RegisterAsBrowser { get; set; }
        IServiceProvider ServiceProvider { get; set; }
        WebBrowserReadyState ReadyState { get; }
        int OpticalZoom { get; set; }
        string Scrollbars { get; set; }
        object Console { get; set; }
        Array ExtraHeaders { get; set; }

        object GetOcx();
        void CleanUp();
        void Navigate(string url);
        void Navigate2(ref object url, ref object flags, ref object targetFrameName, ref object postData, ref object headers);
        void Refresh();
        void ExecWB(dramevel.nw.nwbc.util.win32.Native.OLECMDID cmdID, dramevel.nw.nwbc.util.win32.Native.OLECMDEXECOPT cmdexecopt, ref object pvaIn, ref object pvaOut);
        void SetExternal(object external);
        void ExecScript(string script);
        object InvokeScript(string name, object[] args);
        object GetScript();
        string GetDocumentText();
        void GetScrollSize(out int scrollWidth, out int scrollHeight);

        event EventHandler<beforeNavigate2EventArgs> BeforeNavigate2;
        event EventHandler<navigateComplete2EventArgs> NavigateComplete2;
        event EventHandler<documentCompleteEventArgs> DocumentComplete;
        event EventHandler<navigateErrorEventArgs> NavigateError;
        event EventHandler<newWindow3EventArgs> NewWindow3;
        event EventHandler<fileDownloadEventArgs> FileDownloadEx;
        event EventHandler<titleChangeEventArgs> TitleChange;
        event EventHandler<setSecureLockIconEventArgs> SetSecureLockIcon;
        event EventHandler<privacyImpactedStateChangeEventArgs> PrivacyImpactedStateChange;
        event EventHandler<windowClosingEventArgs> WindowClosing;
        event EventHandler<onScriptErrorEventArgs> OnScriptError;
        event EventHandler<onUserZoomChangedEventArgs> OnUserZoomChanged;
        event EventHandler<MSHtmlEventArgs> DocumentKeyUp;
        event EventHandler<MSHtmlEventArgs> DocumentMouseUp;
        event EventHandler<MSHtmlEventArgs> DocumentClick;
        event EventHandler DownloadBegin;
        event EventHandler DownloadComplete;
        event EventHandler OnQuit;
        event EventHandler OnUserRefresh;
        event EventHandler OnUserNewWindow;
    }

    /// <summary>
    /// Where the navigation the shell started on a browser stands: started but no request yet, its first request sent
    /// and not yet answered, or done (answered, failed, stopped or the document complete).
    /// </summary>
    public class SAPWebBrowserState
    {
        private string _url;

        /// <summary>The shell started a navigation and the browser has not sent its request yet.</summary>
        public bool NavigationStartedBeforeRequest { get; private set; }

        /// <summary>The browser sent the first request of the started navigation and has no answer yet.</summary>
        public bool FirstRequestPending { get; private set; }

        public void OnNavigationStarted(string url)
        {
            _url = url;
            NavigationStartedBeforeRequest = true;
            FirstRequestPending = false;
        }

        public void OnBeforeNavigate2()
        {
            if (NavigationStartedBeforeRequest)
            {
                NavigationStartedBeforeRequest = false;
                FirstRequestPending = true;
            }
        }

        public void OnNavigateComplete2()
        {
            FirstRequestPending = false;
        }

        public void OnNavigateError()
        {
            NavigationStartedBeforeRequest = false;
            FirstRequestPending = false;
        }

        public void OnDocumentComplete()
        {
            NavigationStartedBeforeRequest = false;
            FirstRequestPending = false;
        }

        public void OnNavigationStopped()
        {
            NavigationStartedBeforeRequest = false;
            FirstRequestPending = false;
        }

        public void Reset()
        {
            _url = null;
            NavigationStartedBeforeRequest = false;
            FirstRequestPending = false;
        }

        public override string ToString()
        {
            return "SAPWebBrowserState(url=" + _url + ", startedBeforeRequest=" + NavigationStartedBeforeRequest + ", firstRequestPending=" + FirstRequestPending + ")";
        }
    }
}
