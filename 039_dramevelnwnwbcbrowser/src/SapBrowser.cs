/*
 * Keeps, for every in-process engine, the observable state of a browser control, while the engine
 * subclass supplies navigation, scripting, search and the events. Engines report state through the
 * protected setters, and the shell sets options through the public ones. Every setter goes through
 * Set, which stores a value only if it differs and then calls OnPropertyChanged. That method
 * raises PropertyChanged and is the one hook where a subclass can react to a change. Dispose drops
 * the references to opener, proxy and canvas.
 */
namespace dramevel.nw.nwbc.browser
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Threading.Tasks;
    using System.Windows.Forms;
    using dramevel.nw.nwbc.browser.search;

    /// <summary>
    /// The common base of the in-process browser controls (IE, Edge, Chromium). Each engine supplies the abstract
    /// members; the state the engines report (busy, ready state, title, url, security, zoom, opener) is kept here and
    /// every change of it is announced through PropertyChanged.
    /// </summary>
    public abstract class SapBrowser : IWebBrowserCtrl, IControlWrapper, ISearchUiHandler, INotifyPropertyChanged
    {
        private bool _busy;
        /// <summary>
        /// Starts as Uninitialized, so the engine's first report of any other state raises
        /// ReadyState.
        /// </summary>
        private WebBrowserReadyState _readyState = WebBrowserReadyState.Uninitialized;
        private string _documentTitle;
        private string _locationUrl;
        private SecurityEncryptionLevel _securityLevel;
        private bool _enableElementEvents;
        private bool _ignoreScriptErrors;
        private IWebBrowserCtrl _opener;
        private object _openerProxy;
        private object _canvas;
        /// <summary>
        /// Starts at 100, so setting 100 on a new control raises nothing.
        /// </summary>
        private int _opticalZoom = 100;

        public event PropertyChangedEventHandler PropertyChanged;

        public bool Busy
        {
            get => _busy;
            // The setter is protected, so only the engine subclass reports Busy; outside code can
            // only read it.
            protected set => Set(ref _busy, value, nameof(Busy));
        }

        public WebBrowserReadyState ReadyState
        {
            get => _readyState;
            protected set => Set(ref _readyState, value, nameof(ReadyState));
        }

        public string DocumentTitle
        {
            get => _documentTitle;
            protected set => Set(ref _documentTitle, value, nameof(DocumentTitle));
        }

        public string LocationUrl
        {
            get => _locationUrl;
            protected set => Set(ref _locationUrl, value, nameof(LocationUrl));
        }

        public SecurityEncryptionLevel SecurityLevel
        {
            get => _securityLevel;
            protected set => Set(ref _securityLevel, value, nameof(SecurityLevel));
        }

        public bool EnableElementEvents
        {
            get => _enableElementEvents;
            // Public setter: the shell sets this option directly. Setting the value it already
            // holds raises no PropertyChanged.
            set => Set(ref _enableElementEvents, value, nameof(EnableElementEvents));
        }

        public bool IgnoreScriptErrors
        {
            get => _ignoreScriptErrors;
            set => Set(ref _ignoreScriptErrors, value, nameof(IgnoreScriptErrors));
        }

        public IWebBrowserCtrl Opener
        {
            get => _opener;
            set => Set(ref _opener, value, nameof(Opener));
        }

        /// <summary>The opener's script window a popup's page reaches as window.opener.</summary>
        public object OpenerProxy
        {
            // The getter is protected, so only the engine subclass reads the proxy; outside code
            // can only hand it in.
            protected get => _openerProxy;
            set => Set(ref _openerProxy, value, nameof(OpenerProxy));
        }

        public object Canvas
        {
            get => _canvas;
            set => Set(ref _canvas, value, nameof(Canvas));
        }

        /// <summary>The zoom in percent (100 = unzoomed).</summary>
        public virtual int OpticalZoom
        {
            get => _opticalZoom;
            // Virtual, so an engine may override it. The base setter only stores the value and
            // announces it.
            set => Set(ref _opticalZoom, value, nameof(OpticalZoom));
        }

        /// <summary>
        /// Shared by every setter. It compares with EqualityComparer&lt;T&gt;.Default, so strings
        /// compare by value and null against null counts as equal. For example, if LocationUrl is
        /// "a", setting "a" does nothing. Setting "b" first stores "b" and then raises
        /// "LocationUrl", so handlers read the new value.
        /// </summary>
        private void Set<T>(ref T field, T value, string propertyName)
        {
            if (!EqualityComparer<T>.Default.Equals(field, value))
            {
                field = value;
                // The field is already written here, so a handler that reads the property sees the
                // value that was just set.
                OnPropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>Announces a changed property; controls override it to apply a change (zoom) to their engine.</summary>
        protected virtual void OnPropertyChanged(object sender, PropertyChangedEventArgs args)
        {
            // Without subscribers nothing is raised. An override that skips the base call hides
            // the change from every listener.
            PropertyChanged?.Invoke(sender, args);
        }

        /// <summary>Lets go of the windows and canvas this control was tied to.</summary>
        public virtual void Dispose()
        {
            // The fields are written directly, not through the setters, so Dispose raises no
            // PropertyChanged for Opener, OpenerProxy or Canvas. The objects they point to are not
            // disposed here.
            _opener = null;
            _openerProxy = null;
            _canvas = null;
        }

        /// <summary>
        /// Each engine implements these with its own engine calls; the base class keeps no state
        /// for them.
        /// </summary>
        public abstract object ActiveX { get; }
        public abstract string BrowserEngine { get; }
        public abstract string BrowserVersion { get; }
        public abstract bool CanGoBack { get; }
        public abstract object Control { get; }
        public abstract IWebDebugTools DebugTools { get; }
        public abstract bool DisplayDeveloperTools { get; set; }
        /// <summary>
        /// DisplaySearchBar and SearchFeatures, like Find and StopFinding below, are not members of
        /// IWebBrowserCtrl.
        /// </summary>
        public abstract bool DisplaySearchBar { get; }
        public abstract double DpiScaleFactor { get; set; }
        public abstract FontSize FontSize { set; }
        public abstract object JavascriptObject { get; }
        public abstract List<SearchFeatures> SearchFeatures { get; }

        public abstract void Navigate(string urlString);
        public abstract void Navigate(INavigateData navData);
        public abstract void Refresh(bool completely);
        public abstract void Back();
        public abstract void Stop();
        public abstract void ExecuteScript(string script);
        public abstract IJavascriptResponse EvaluateScript(string name, object[] parameters);
        public abstract Task<IJavascriptResponse> EvaluateScriptAsync(string name, params object[] parameters);
        public abstract IJavascriptResponse InvokeJsObjectMethod(object jsObject, string methodName, object[] methodParams);
        public abstract Task<string> GetDocumentTextAsync();
        public abstract void SetExternal(object windowExternal);
        public abstract void TryLeavePage(Action<bool> completedCallback);
        /// <summary>
        /// forward chooses the search direction, and findNext continues from the current match.
        /// </summary>
        public abstract void Find(string searchText, List<MatchOptions> matchOptions, bool forward, bool findNext);
        public abstract void StopFinding();

        /// <summary>
        /// The events are abstract, so each engine keeps its own handler lists and decides when to
        /// raise them.
        /// </summary>
        public abstract event EventHandler<INavigationStartingEventArgs> NavigationStarting;
        public abstract event EventHandler<IWebResourceEventArgs> NavigationCompleted;
        public abstract event EventHandler<IDomContentLoadedEventArgs> DomContentLoaded;
        public abstract event EventHandler<INavigationFailedEventArgs> NavigationFailed;
        public abstract event EventHandler<INewWindowRequestedEventArgs> NewWindowRequested;
        public abstract event EventHandler<ICancellableEventArgs> Closing;
        public abstract event EventHandler<EventArgs> InstanceCrashed;
        public abstract event EventHandler<IRefreshEventArgs> UserRefresh;
        public abstract event EventHandler<EventArgs> UserNewWindow;
        public abstract event EventHandler<IFileDownloadEventArgs> FileDownload;
        public abstract event EventHandler<IWebResourceEventArgs> FaviconUrlChanged;
        public abstract event EventHandler<IWebResourceEventArgs> ScriptObjectAvailable;
        public abstract event EventHandler<IBasicAuthenticationRequestedEventArgs> BasicAuthenticationRequested;
        public abstract event EventHandler<IResourceDownloadEventArgs> ResourceDownloadStarting;
        public abstract event EventHandler<IResourceDownloadEventArgs> ResourceDownloaded;
        public abstract event EventHandler<ITabOutEventArgs> UserTabOut;
        public abstract event EventHandler<IOpenUrlWithTargetDispositionEventArgs> OpenUrlWithTargetDisposition;
        public abstract event EventHandler<ICertificateIssueEventArgs> CertificateIssue;
        public abstract event EventHandler<EventArgs> JsBeforeUnload;
        /// <summary>
        /// MatchCountChanged and SelectionChanged report the state of a search started by Find.
        /// </summary>
        public abstract event EventHandler<ISearchMatchCountEventArgs> MatchCountChanged;
        public abstract event EventHandler<ISearchSelectionChangedEventArgs> SelectionChanged;
    }
}
