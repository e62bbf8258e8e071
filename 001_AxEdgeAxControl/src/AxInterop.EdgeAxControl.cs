/*
 * Forwards callbacks that arrive through the EdgeAxControl.IEdgeControlEvents interface to one
 * AxEdgeControl instance. Each multicaster callback first builds an argument object: one of the
 * argument classes below when the callback carries data, or a new System.EventArgs when it carries
 * none. It then calls the parent's matching RaiseOnOn… method, passing the parent as both the
 * receiver and the sender. For callbacks with ref parameters, the multicaster copies the argument
 * object's fields back into those parameters after the raise call, so any change made to the
 * object reaches the caller. The delegates at the end pair each argument class with an (object
 * sender, argument) handler signature.
 */
namespace AxEdgeAxControl {
    
    
    /// <summary>
    /// ClassInterfaceType.None keeps COM from building a class interface out of this type's public
    /// members, so COM sees only the implemented IEdgeControlEvents interface.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public class AxEdgeControlEventMulticaster : EdgeAxControl.IEdgeControlEvents {
        /// <summary>
        /// Set once by the constructor and read by every callback, which all go through it to reach
        /// the raise method. A null parent therefore makes each callback throw
        /// NullReferenceException at its raise call.
        /// </summary>
        private AxEdgeControl parent;
        
        public AxEdgeControlEventMulticaster(AxEdgeControl parent) {
            this.parent = parent;
        }
        
        /// <summary>
        /// Only input values here: the argument object is built, passed on, and then dropped.
        /// Nothing is read back from it, so changing its fields has no effect on the caller.
        /// </summary>
        public virtual void OnScriptFinished(string executedScript, string result, bool scriptError) {
            IEdgeControlEvents_OnScriptFinishedEvent e = new IEdgeControlEvents_OnScriptFinishedEvent(executedScript, result, scriptError);
            parent.RaiseOnOnScriptFinished(parent, e);
        }
        
        /// <summary>
        /// Shows the ref round trip used by every callback with ref parameters. The incoming cancel
        /// is stored in e.cancel before the raise, and e.cancel is copied back afterwards. If the
        /// caller passes false and e.cancel is set to true during the raise, the caller sees true.
        /// If no one touches the object, the original value simply comes back.
        /// </summary>
        public virtual void OnNavigationStarting(string uri, bool isTopLevel, bool isUserInitiated, bool isRedirected, string headers, ref bool cancel) {
            IEdgeControlEvents_OnNavigationStartingEvent e = new IEdgeControlEvents_OnNavigationStartingEvent(uri, isTopLevel, isUserInitiated, isRedirected, headers, cancel);
            parent.RaiseOnOnNavigationStarting(parent, e);
            // This copy-back must come after the raise call. Moved above it, the line would return
            // the caller's own input and drop any change made during the raise.
            cancel = e.cancel;
        }
        
        public virtual void OnSourceChanged(bool isNewDocument) {
            IEdgeControlEvents_OnSourceChangedEvent e = new IEdgeControlEvents_OnSourceChangedEvent(isNewDocument);
            parent.RaiseOnOnSourceChanged(parent, e);
        }
        
        /// <summary>
        /// webErrorStatus is forwarded as a raw int, with no check or mapping here.
        /// </summary>
        public virtual void OnNavigationComplete(bool isSuccess, int webErrorStatus) {
            IEdgeControlEvents_OnNavigationCompleteEvent e = new IEdgeControlEvents_OnNavigationCompleteEvent(isSuccess, webErrorStatus);
            parent.RaiseOnOnNavigationComplete(parent, e);
        }
        
        /// <summary>
        /// Only handled is returned. forward is input only, so a change to e.forward does not reach
        /// the caller.
        /// </summary>
        public virtual void OnTabOut(bool forward, ref bool handled) {
            IEdgeControlEvents_OnTabOutEvent e = new IEdgeControlEvents_OnTabOutEvent(forward, handled);
            parent.RaiseOnOnTabOut(parent, e);
            handled = e.handled;
        }
        
        public virtual void OnGotFocus() {
            // Callbacks without data get a new System.EventArgs on every call; nothing comes back
            // from it.
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnOnGotFocus(parent, e);
        }
        
        public virtual void OnLostFocus() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnOnLostFocus(parent, e);
        }
        
        public virtual void OnDocumentTitleChanged(string newTitle) {
            IEdgeControlEvents_OnDocumentTitleChangedEvent e = new IEdgeControlEvents_OnDocumentTitleChangedEvent(newTitle);
            parent.RaiseOnOnDocumentTitleChanged(parent, e);
        }
        
        public virtual void OnZoomFactorChanged(int newZoomFactor) {
            IEdgeControlEvents_OnZoomFactorChangedEvent e = new IEdgeControlEvents_OnZoomFactorChangedEvent(newZoomFactor);
            parent.RaiseOnOnZoomFactorChanged(parent, e);
        }
        
        /// <summary>
        /// reason is passed through as an int without being interpreted.
        /// </summary>
        public virtual void OnProcessFailed(int reason) {
            IEdgeControlEvents_OnProcessFailedEvent e = new IEdgeControlEvents_OnProcessFailedEvent(reason);
            parent.RaiseOnOnProcessFailed(parent, e);
        }
        
        /// <summary>
        /// Both strings are forwarded exactly as received; the JSON is not parsed or checked here.
        /// </summary>
        public virtual void OnWebMessageReceived(string uri, string messageAsJson) {
            IEdgeControlEvents_OnWebMessageReceivedEvent e = new IEdgeControlEvents_OnWebMessageReceivedEvent(uri, messageAsJson);
            parent.RaiseOnOnWebMessageReceived(parent, e);
        }
        
        /// <summary>
        /// permissionState travels in both directions as a plain int, and this code never
        /// interprets its value. uri and permissionType are input only.
        /// </summary>
        public virtual void OnPermissionRequested(string uri, int permissionType, ref int permissionState) {
            IEdgeControlEvents_OnPermissionRequestedEvent e = new IEdgeControlEvents_OnPermissionRequestedEvent(uri, permissionType, permissionState);
            parent.RaiseOnOnPermissionRequested(parent, e);
            permissionState = e.permissionState;
        }
        
        /// <summary>
        /// Two values come back, prompt and then accept, and both are read from the same argument
        /// object after the raise. uri, dialogKind and message are input only, so changes to them
        /// are not returned.
        /// </summary>
        public virtual void OnScriptDialogOpening(string uri, int dialogKind, string message, ref string prompt, ref bool accept) {
            IEdgeControlEvents_OnScriptDialogOpeningEvent e = new IEdgeControlEvents_OnScriptDialogOpeningEvent(uri, dialogKind, message, prompt, accept);
            parent.RaiseOnOnScriptDialogOpening(parent, e);
            prompt = e.prompt;
            accept = e.accept;
        }
        
        /// <summary>
        /// deferToken is handed over as the same object reference, and it is not written back. Only
        /// handled returns to the caller.
        /// </summary>
        public virtual void OnNewWindowRequested(string uri, bool isUserInitiated, object deferToken, ref bool handled) {
            IEdgeControlEvents_OnNewWindowRequestedEvent e = new IEdgeControlEvents_OnNewWindowRequestedEvent(uri, isUserInitiated, deferToken, handled);
            parent.RaiseOnOnNewWindowRequested(parent, e);
            handled = e.handled;
        }
        
        public virtual void OnWebViewCreated() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnOnWebViewCreated(parent, e);
        }
        
        /// <summary>
        /// Input only: result and error are reported to the raise method, and nothing is returned.
        /// </summary>
        public virtual void OnQueryFinished(string result, bool error) {
            IEdgeControlEvents_OnQueryFinishedEvent e = new IEdgeControlEvents_OnQueryFinishedEvent(result, error);
            parent.RaiseOnOnQueryFinished(parent, e);
        }
        
        /// <summary>
        /// Six of the eight parameters are ref and are copied back in the order they are declared.
        /// resourceContext and deferToken are input only. If requestMethod comes in as one string
        /// and e.requestMethod is replaced during the raise, the caller receives the new string.
        /// Fields left untouched return their incoming values, including null.
        /// </summary>
        public virtual void OnWebResourceRequested(int resourceContext, ref string requestUri, ref string requestHeaders, ref string requestMethod, ref string requestPostbody, ref bool modifyRequest, ref bool provideCustomResponse, object deferToken) {
            IEdgeControlEvents_OnWebResourceRequestedEvent e = new IEdgeControlEvents_OnWebResourceRequestedEvent(resourceContext, requestUri, requestHeaders, requestMethod, requestPostbody, modifyRequest, provideCustomResponse, deferToken);
            parent.RaiseOnOnWebResourceRequested(parent, e);
            requestUri = e.requestUri;
            requestHeaders = e.requestHeaders;
            requestMethod = e.requestMethod;
            requestPostbody = e.requestPostbody;
            modifyRequest = e.modifyRequest;
            provideCustomResponse = e.provideCustomResponse;
        }
        
        /// <summary>
        /// Both strings are forwarded unparsed. eventName is not matched against anything here.
        /// </summary>
        public virtual void OnDevtoolsEvent(string eventName, string eventParamsAsJson) {
            IEdgeControlEvents_OnDevtoolsEventEvent e = new IEdgeControlEvents_OnDevtoolsEventEvent(eventName, eventParamsAsJson);
            parent.RaiseOnOnDevtoolsEvent(parent, e);
        }
        
        public virtual void OnContainsFullScreenElementChanged(bool containsFullScreenElement) {
            IEdgeControlEvents_OnContainsFullScreenElementChangedEvent e = new IEdgeControlEvents_OnContainsFullScreenElementChangedEvent(containsFullScreenElement);
            parent.RaiseOnOnContainsFullScreenElementChanged(parent, e);
        }
        
        /// <summary>
        /// virtualKey stays a uint and modifiers an int, both forwarded unchanged as input only.
        /// The only value returned is handled.
        /// </summary>
        public virtual void OnAcceleratorKeyPressed(uint virtualKey, int modifiers, ref bool handled) {
            IEdgeControlEvents_OnAcceleratorKeyPressedEvent e = new IEdgeControlEvents_OnAcceleratorKeyPressedEvent(virtualKey, modifiers, handled);
            parent.RaiseOnOnAcceleratorKeyPressed(parent, e);
            handled = e.handled;
        }
        
        public virtual void OnMenuShortcut() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnOnMenuShortcut(parent, e);
        }
        
        public virtual void OnUserRefresh() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnOnUserRefresh(parent, e);
        }
        
        /// <summary>
        /// imageData is forwarded as an opaque object reference; its contents are not inspected or
        /// copied.
        /// </summary>
        public virtual void OnScreenCaptured(object imageData) {
            IEdgeControlEvents_OnScreenCapturedEvent e = new IEdgeControlEvents_OnScreenCapturedEvent(imageData);
            parent.RaiseOnOnScreenCaptured(parent, e);
        }
        
        /// <summary>
        /// Both flags are reported together in one argument object, so a handler sees them as a
        /// pair.
        /// </summary>
        public virtual void OnHistoryChanged(bool canGoBack, bool canGoForward) {
            IEdgeControlEvents_OnHistoryChangedEvent e = new IEdgeControlEvents_OnHistoryChangedEvent(canGoBack, canGoForward);
            parent.RaiseOnOnHistoryChanged(parent, e);
        }
        
        public virtual void OnContentLoading(bool isErrorPage) {
            IEdgeControlEvents_OnContentLoadingEvent e = new IEdgeControlEvents_OnContentLoadingEvent(isErrorPage);
            parent.RaiseOnOnContentLoading(parent, e);
        }
        
        public virtual void OnWindowCloseRequested() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnOnWindowCloseRequested(parent, e);
        }
        
        /// <summary>
        /// task and hresult are forwarded as received; the hresult is not translated into an
        /// exception here.
        /// </summary>
        public virtual void OnErrorInAsyncTask(string task, int hresult) {
            IEdgeControlEvents_OnErrorInAsyncTaskEvent e = new IEdgeControlEvents_OnErrorInAsyncTaskEvent(task, hresult);
            parent.RaiseOnOnErrorInAsyncTask(parent, e);
        }
        
        /// <summary>
        /// All five parameters are ref and all five are copied back after the raise, so the raise
        /// step can replace any of them, for example e.userDataFolder or e.chromiumSwitches. Values
        /// left unchanged round-trip as they came in, null included.
        /// </summary>
        public virtual void OnCreatingWebViewEnvironment(ref string browserExecutableFolder, ref string userDataFolder, ref string language, ref string chromiumSwitches, ref bool allowSingleSignOnUsingOSPrimaryAccount) {
            IEdgeControlEvents_OnCreatingWebViewEnvironmentEvent e = new IEdgeControlEvents_OnCreatingWebViewEnvironmentEvent(browserExecutableFolder, userDataFolder, language, chromiumSwitches, allowSingleSignOnUsingOSPrimaryAccount);
            parent.RaiseOnOnCreatingWebViewEnvironment(parent, e);
            browserExecutableFolder = e.browserExecutableFolder;
            userDataFolder = e.userDataFolder;
            language = e.language;
            chromiumSwitches = e.chromiumSwitches;
            allowSingleSignOnUsingOSPrimaryAccount = e.allowSingleSignOnUsingOSPrimaryAccount;
        }
    }
    
    /// <summary>
    /// The argument classes are plain holders with public, writable fields and a constructor that
    /// copies each parameter into the field of the same name. The multicaster reads fields back
    /// only for values that are ref parameters.
    /// </summary>
    public class IEdgeControlEvents_OnScriptFinishedEvent {
        
        #pragma warning disable 1591
        
        public string executedScript;
        
        public string result;
        
        public bool scriptError;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnScriptFinishedEvent(string executedScript, string result, bool scriptError) {
            this.executedScript = executedScript;
            this.result = result;
            this.scriptError = scriptError;
        }
    }
    
    /// <summary>
    /// cancel is the only field in this class that the multicaster reads back after the raise.
    /// </summary>
    public class IEdgeControlEvents_OnNavigationStartingEvent {
        
        #pragma warning disable 1591
        
        public string uri;
        
        public bool isTopLevel;
        
        public bool isUserInitiated;
        
        public bool isRedirected;
        
        public string headers;
        
        /// <summary>
        /// Starts as the caller's incoming cancel value and is returned to the caller after the
        /// raise.
        /// </summary>
        public bool cancel;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnNavigationStartingEvent(string uri, bool isTopLevel, bool isUserInitiated, bool isRedirected, string headers, bool cancel) {
            this.uri = uri;
            this.isTopLevel = isTopLevel;
            this.isUserInitiated = isUserInitiated;
            this.isRedirected = isRedirected;
            this.headers = headers;
            this.cancel = cancel;
        }
    }
    
    public class IEdgeControlEvents_OnSourceChangedEvent {
        
        #pragma warning disable 1591
        
        /// <summary>
        /// Reported only; this value is not read back.
        /// </summary>
        public bool isNewDocument;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnSourceChangedEvent(bool isNewDocument) {
            this.isNewDocument = isNewDocument;
        }
    }
    
    public class IEdgeControlEvents_OnNavigationCompleteEvent {
        
        #pragma warning disable 1591
        
        public bool isSuccess;
        
        /// <summary>
        /// The raw int from the callback, stored without interpretation.
        /// </summary>
        public int webErrorStatus;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnNavigationCompleteEvent(bool isSuccess, int webErrorStatus) {
            this.isSuccess = isSuccess;
            this.webErrorStatus = webErrorStatus;
        }
    }
    
    public class IEdgeControlEvents_OnTabOutEvent {
        
        #pragma warning disable 1591
        
        public bool forward;
        
        /// <summary>
        /// handled is read back after the raise; forward is not.
        /// </summary>
        public bool handled;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnTabOutEvent(bool forward, bool handled) {
            this.forward = forward;
            this.handled = handled;
        }
    }
    
    public class IEdgeControlEvents_OnDocumentTitleChangedEvent {
        
        #pragma warning disable 1591
        
        public string newTitle;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnDocumentTitleChangedEvent(string newTitle) {
            this.newTitle = newTitle;
        }
    }
    
    public class IEdgeControlEvents_OnZoomFactorChangedEvent {
        
        #pragma warning disable 1591
        
        /// <summary>
        /// Stored as the int received, with no range check.
        /// </summary>
        public int newZoomFactor;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnZoomFactorChangedEvent(int newZoomFactor) {
            this.newZoomFactor = newZoomFactor;
        }
    }
    
    public class IEdgeControlEvents_OnProcessFailedEvent {
        
        #pragma warning disable 1591
        
        /// <summary>
        /// A raw int reason, stored without interpretation.
        /// </summary>
        public int reason;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnProcessFailedEvent(int reason) {
            this.reason = reason;
        }
    }
    
    public class IEdgeControlEvents_OnWebMessageReceivedEvent {
        
        #pragma warning disable 1591
        
        public string uri;
        
        /// <summary>
        /// Kept as a JSON string; no parsing happens in this class.
        /// </summary>
        public string messageAsJson;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnWebMessageReceivedEvent(string uri, string messageAsJson) {
            this.uri = uri;
            this.messageAsJson = messageAsJson;
        }
    }
    
    public class IEdgeControlEvents_OnPermissionRequestedEvent {
        
        #pragma warning disable 1591
        
        public string uri;
        
        public int permissionType;
        
        /// <summary>
        /// The only field of this class that is copied back to the caller's ref parameter.
        /// </summary>
        public int permissionState;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnPermissionRequestedEvent(string uri, int permissionType, int permissionState) {
            this.uri = uri;
            this.permissionType = permissionType;
            this.permissionState = permissionState;
        }
    }
    
    public class IEdgeControlEvents_OnScriptDialogOpeningEvent {
        
        #pragma warning disable 1591
        
        public string uri;
        
        public int dialogKind;
        
        public string message;
        
        /// <summary>
        /// prompt and accept are copied back to the caller. uri, dialogKind and message are not.
        /// </summary>
        public string prompt;
        
        public bool accept;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnScriptDialogOpeningEvent(string uri, int dialogKind, string message, string prompt, bool accept) {
            this.uri = uri;
            this.dialogKind = dialogKind;
            this.message = message;
            this.prompt = prompt;
            this.accept = accept;
        }
    }
    
    public class IEdgeControlEvents_OnNewWindowRequestedEvent {
        
        #pragma warning disable 1591
        
        public string uri;
        
        public bool isUserInitiated;
        
        /// <summary>
        /// Holds the same object reference the callback received. It is not copied back, since the
        /// parameter is not ref.
        /// </summary>
        public object deferToken;
        
        /// <summary>
        /// Copied back to the caller's ref handled after the raise.
        /// </summary>
        public bool handled;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnNewWindowRequestedEvent(string uri, bool isUserInitiated, object deferToken, bool handled) {
            this.uri = uri;
            this.isUserInitiated = isUserInitiated;
            this.deferToken = deferToken;
            this.handled = handled;
        }
    }
    
    public class IEdgeControlEvents_OnQueryFinishedEvent {
        
        #pragma warning disable 1591
        
        public string result;
        
        /// <summary>
        /// Reported only; not read back.
        /// </summary>
        public bool error;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnQueryFinishedEvent(string result, bool error) {
            this.result = result;
            this.error = error;
        }
    }
    
    public class IEdgeControlEvents_OnWebResourceRequestedEvent {
        
        #pragma warning disable 1591
        
        /// <summary>
        /// Input only, like deferToken. The six fields between them are copied back to the caller's
        /// ref parameters.
        /// </summary>
        public int resourceContext;
        
        public string requestUri;
        
        public string requestHeaders;
        
        public string requestMethod;
        
        public string requestPostbody;
        
        /// <summary>
        /// modifyRequest and provideCustomResponse start as the caller's values and are returned
        /// after the raise, together with the four request strings.
        /// </summary>
        public bool modifyRequest;
        
        public bool provideCustomResponse;
        
        /// <summary>
        /// Carries the callback's object reference unchanged; the multicaster does not read it
        /// back.
        /// </summary>
        public object deferToken;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnWebResourceRequestedEvent(int resourceContext, string requestUri, string requestHeaders, string requestMethod, string requestPostbody, bool modifyRequest, bool provideCustomResponse, object deferToken) {
            this.resourceContext = resourceContext;
            this.requestUri = requestUri;
            this.requestHeaders = requestHeaders;
            this.requestMethod = requestMethod;
            this.requestPostbody = requestPostbody;
            this.modifyRequest = modifyRequest;
            this.provideCustomResponse = provideCustomResponse;
            this.deferToken = deferToken;
        }
    }
    
    public class IEdgeControlEvents_OnDevtoolsEventEvent {
        
        #pragma warning disable 1591
        
        public string eventName;
        
        /// <summary>
        /// Kept as a JSON string, not parsed here.
        /// </summary>
        public string eventParamsAsJson;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnDevtoolsEventEvent(string eventName, string eventParamsAsJson) {
            this.eventName = eventName;
            this.eventParamsAsJson = eventParamsAsJson;
        }
    }
    
    public class IEdgeControlEvents_OnContainsFullScreenElementChangedEvent {
        
        #pragma warning disable 1591
        
        /// <summary>
        /// Reported only; not read back.
        /// </summary>
        public bool containsFullScreenElement;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnContainsFullScreenElementChangedEvent(bool containsFullScreenElement) {
            this.containsFullScreenElement = containsFullScreenElement;
        }
    }
    
    public class IEdgeControlEvents_OnAcceleratorKeyPressedEvent {
        
        #pragma warning disable 1591
        
        /// <summary>
        /// virtualKey and modifiers are input only. handled is the one value the multicaster
        /// returns.
        /// </summary>
        public uint virtualKey;
        
        public int modifiers;
        
        public bool handled;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnAcceleratorKeyPressedEvent(uint virtualKey, int modifiers, bool handled) {
            this.virtualKey = virtualKey;
            this.modifiers = modifiers;
            this.handled = handled;
        }
    }
    
    public class IEdgeControlEvents_OnScreenCapturedEvent {
        
        #pragma warning disable 1591
        
        /// <summary>
        /// An untyped reference to whatever the callback passed, stored without a copy or type
        /// check.
        /// </summary>
        public object imageData;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnScreenCapturedEvent(object imageData) {
            this.imageData = imageData;
        }
    }
    
    public class IEdgeControlEvents_OnHistoryChangedEvent {
        
        #pragma warning disable 1591
        
        /// <summary>
        /// canGoBack and canGoForward are reported only; neither is read back.
        /// </summary>
        public bool canGoBack;
        
        public bool canGoForward;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnHistoryChangedEvent(bool canGoBack, bool canGoForward) {
            this.canGoBack = canGoBack;
            this.canGoForward = canGoForward;
        }
    }
    
    public class IEdgeControlEvents_OnContentLoadingEvent {
        
        #pragma warning disable 1591
        
        /// <summary>
        /// Reported only; not read back.
        /// </summary>
        public bool isErrorPage;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnContentLoadingEvent(bool isErrorPage) {
            this.isErrorPage = isErrorPage;
        }
    }
    
    public class IEdgeControlEvents_OnErrorInAsyncTaskEvent {
        
        #pragma warning disable 1591
        
        public string task;
        
        /// <summary>
        /// Stored as the int received; it is not turned into an exception.
        /// </summary>
        public int hresult;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnErrorInAsyncTaskEvent(string task, int hresult) {
            this.task = task;
            this.hresult = hresult;
        }
    }
    
    /// <summary>
    /// Every field in this class is copied back to the caller's matching ref parameter after the
    /// raise.
    /// </summary>
    public class IEdgeControlEvents_OnCreatingWebViewEnvironmentEvent {
        
        #pragma warning disable 1591
        
        public string browserExecutableFolder;
        
        public string userDataFolder;
        
        public string language;
        
        public string chromiumSwitches;
        
        /// <summary>
        /// Starts as the caller's incoming flag and is returned after the raise, like the four
        /// folder, language and switch strings.
        /// </summary>
        public bool allowSingleSignOnUsingOSPrimaryAccount;
        #pragma warning restore 1591
        
        public IEdgeControlEvents_OnCreatingWebViewEnvironmentEvent(string browserExecutableFolder, string userDataFolder, string language, string chromiumSwitches, bool allowSingleSignOnUsingOSPrimaryAccount) {
            this.browserExecutableFolder = browserExecutableFolder;
            this.userDataFolder = userDataFolder;
            this.language = language;
            this.chromiumSwitches = chromiumSwitches;
            this.allowSingleSignOnUsingOSPrimaryAccount = allowSingleSignOnUsingOSPrimaryAccount;
        }
    }
    
    #pragma warning disable 1591

    /// <summary>
    /// Each delegate takes the sender and argument object in the same pair the multicaster passes
    /// to the parent's raise methods, with the parent as sender.
    /// </summary>
    public delegate void IEdgeControlEvents_OnScriptFinishedEventHandler(object sender, IEdgeControlEvents_OnScriptFinishedEvent e);

    public delegate void IEdgeControlEvents_OnNavigationStartingEventHandler(object sender, IEdgeControlEvents_OnNavigationStartingEvent e);

    public delegate void IEdgeControlEvents_OnSourceChangedEventHandler(object sender, IEdgeControlEvents_OnSourceChangedEvent e);

    public delegate void IEdgeControlEvents_OnNavigationCompleteEventHandler(object sender, IEdgeControlEvents_OnNavigationCompleteEvent e);

    public delegate void IEdgeControlEvents_OnTabOutEventHandler(object sender, IEdgeControlEvents_OnTabOutEvent e);

    public delegate void IEdgeControlEvents_OnDocumentTitleChangedEventHandler(object sender, IEdgeControlEvents_OnDocumentTitleChangedEvent e);

    public delegate void IEdgeControlEvents_OnZoomFactorChangedEventHandler(object sender, IEdgeControlEvents_OnZoomFactorChangedEvent e);

    public delegate void IEdgeControlEvents_OnProcessFailedEventHandler(object sender, IEdgeControlEvents_OnProcessFailedEvent e);

    public delegate void IEdgeControlEvents_OnWebMessageReceivedEventHandler(object sender, IEdgeControlEvents_OnWebMessageReceivedEvent e);

    public delegate void IEdgeControlEvents_OnPermissionRequestedEventHandler(object sender, IEdgeControlEvents_OnPermissionRequestedEvent e);

    public delegate void IEdgeControlEvents_OnScriptDialogOpeningEventHandler(object sender, IEdgeControlEvents_OnScriptDialogOpeningEvent e);

    public delegate void IEdgeControlEvents_OnNewWindowRequestedEventHandler(object sender, IEdgeControlEvents_OnNewWindowRequestedEvent e);

    public delegate void IEdgeControlEvents_OnQueryFinishedEventHandler(object sender, IEdgeControlEvents_OnQueryFinishedEvent e);

    /// <summary>
    /// The argument is a class, so a handler of this type shares the same object the multicaster
    /// reads back. Its changes to the ref-backed fields are what the caller receives.
    /// </summary>
    public delegate void IEdgeControlEvents_OnWebResourceRequestedEventHandler(object sender, IEdgeControlEvents_OnWebResourceRequestedEvent e);

    public delegate void IEdgeControlEvents_OnDevtoolsEventEventHandler(object sender, IEdgeControlEvents_OnDevtoolsEventEvent e);

    public delegate void IEdgeControlEvents_OnContainsFullScreenElementChangedEventHandler(object sender, IEdgeControlEvents_OnContainsFullScreenElementChangedEvent e);

    public delegate void IEdgeControlEvents_OnAcceleratorKeyPressedEventHandler(object sender, IEdgeControlEvents_OnAcceleratorKeyPressedEvent e);

    public delegate void IEdgeControlEvents_OnScreenCapturedEventHandler(object sender, IEdgeControlEvents_OnScreenCapturedEvent e);

    public delegate void IEdgeControlEvents_OnHistoryChangedEventHandler(object sender, IEdgeControlEvents_OnHistoryChangedEvent e);

    public delegate void IEdgeControlEvents_OnContentLoadingEventHandler(object sender, IEdgeControlEvents_OnContentLoadingEvent e);

    public delegate void IEdgeControlEvents_OnErrorInAsyncTaskEventHandler(object sender, IEdgeControlEvents_OnErrorInAsyncTaskEvent e);

    /// <summary>
    /// Like the other handlers for callbacks with ref parameters, a handler of this type changes
    /// the caller's values only by setting fields on the shared argument object.
    /// </summary>
    public delegate void IEdgeControlEvents_OnCreatingWebViewEnvironmentEventHandler(object sender, IEdgeControlEvents_OnCreatingWebViewEnvironmentEvent e);

    #pragma warning restore 1591
}
