/*
 * Declares the COM-facing contract of an embedded Edge control and the types needed to handle its
 * events from .NET. IEdgeControl is a dispatch interface of properties and commands the host calls
 * into the control. IEdgeControlEvents is the outgoing interface the control calls back on, and
 * IEdgeControlEvents_Event maps each of its events to an add/remove pair that the
 * ComEventInterface attribute ties to IEdgeControlEvents_EventProvider. The delegate types at the
 * end are the handler signatures those add/remove methods accept, with [In, Out] on every ref
 * parameter through which a handler answers the control.
 */
using System.Runtime.InteropServices;

namespace EdgeAxControl
{
    /// <summary>
    /// The control's own interface, as the AxEdgeControl wrapper (AxInterop.EdgeAxControl) calls it.
    /// The DispIds of the properties are the ones the wrapper names; the interface id and the
    /// DispIds of the methods are not known, so a real control is reached through IDispatch by name.
    /// </summary>
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IEdgeControl
    {
        /// <summary>
        /// The three get-only properties here and DocumentTitle can only be read; a set attempt
        /// does not compile against this interface.
        /// </summary>
        [DispId(22)] bool canGoBack { get; }
        [DispId(23)] bool canGoForward { get; }
        [DispId(24)] string DocumentTitle { get; }
        /// <summary>
        /// Read-write switches sent to the control by DispId; the ids run 25 through 30 with no
        /// gap.
        /// </summary>
        [DispId(25)] bool IsScriptEnabled { get; set; }
        [DispId(26)] bool IsWebMessageEnabled { get; set; }
        [DispId(27)] bool AreDefaultScriptDialogsEnabled { get; set; }
        [DispId(28)] bool AreDefaultContextMenusEnabled { get; set; }
        [DispId(29)] bool IsStatusBarEnabled { get; set; }
        [DispId(30)] bool AreDevToolsEnabled { get; set; }
        /// <summary>
        /// Source is read-only, so navigation goes through Navigate below rather than by setting
        /// this property.
        /// </summary>
        [DispId(31)] string Source { get; }
        [DispId(32)] int OpticalZoom { get; set; }
        [DispId(33)] int BrowserProcessId { get; }
        /// <summary>
        /// Typed as object, so a caller must cast or late-bind it before use.
        /// </summary>
        [DispId(34)] object WebView { get; }
        [DispId(35)] string ScriptToExecuteOnDocumentCreated { get; set; }
        [DispId(36)] bool AreHostObjectsAllowed { get; set; }
        [DispId(37)] bool IsZoomControlEnabled { get; set; }
        /// <summary>
        /// DispId 38 is not assigned in this interface; BrowserVersionString uses 39 right after
        /// 37.
        /// </summary>
        [DispId(39)] string BrowserVersionString { get; }

        /// <summary>
        /// None of these methods carries a DispId. Apart from InvokeIDispatchMember's out
        /// parameter, all of them return void, so any result has to reach the host some other way,
        /// such as the event interface below.
        /// </summary>
        void Navigate(string uri);
        void NavigateToString(string html);
        void GoBack();
        void GoForward();
        void Reload();
        void Stop();
        void ExecuteScript(string script);
        void ProvideNewWindow(object deferToken, object newWindow);
        void QueryAllCookies();
        void QueryCookies(string uris);
        /// <summary>
        /// The @ prefix lets the C# keyword params serve as a parameter name.
        /// </summary>
        void QueryDevToolsProtocol(string method, string @params);
        void AddRequestFilter(string urlPattern, int requestContext);
        void RemoveRequestFilter(string urlPattern, int requestContext);
        /// <summary>
        /// AddRemoteObject and RemoveRemoteObject are paired by the name string, so the same name
        /// has to be used in both calls.
        /// </summary>
        void AddRemoteObject(string name, object remoteObject);
        void RemoveRemoteObject(string name);
        /// <summary>
        /// The result comes back only through the out parameter, so the caller must declare a
        /// variable for it even when it does not need the value.
        /// </summary>
        void InvokeIDispatchMember(object dispObject, string member, int flags, object args, out object result);
        void RegisterDevToolsProtocolEvent(string eventName);
        void UnregisterDevToolsProtocolEvent(string eventName);
        /// <summary>
        /// Takes a deferToken as object, the same type OnNewWindowRequested and
        /// OnWebResourceRequested hand to handlers.
        /// </summary>
        void ProvideWebResponse(object deferToken, int responseStatusCode, string responseReasonPhrase, string responseHeaders, object responseContent);
        void OpenDevtoolsWindow();
        void CaptureScreen();
        void PostWebMessageAsJson(string message);
    }

    /// <summary>
    /// The control's outgoing event interface; its id is the one IEdgeControlEvents_EventProvider
    /// looks up. Implemented by IEdgeControlEvents_SinkHelper and AxEdgeControlEventMulticaster.
    /// </summary>
    [ComImport, Guid("DCE322D7-DD84-4E0F-B23B-ED269AE6B5B4"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    public interface IEdgeControlEvents
    {
        /// <summary>
        /// Plain string, bool and int parameters only carry information to the host; the ref
        /// parameters in the methods below are how a handler's answer goes back to the control.
        /// </summary>
        void OnScriptFinished(string executedScript, string result, bool scriptError);
        /// <summary>
        /// Worked case: the control raises this with cancel = false, a handler sets cancel = true,
        /// and the control reads true once the call returns.
        /// </summary>
        void OnNavigationStarting(string uri, bool isTopLevel, bool isUserInitiated, bool isRedirected, string headers, ref bool cancel);
        void OnSourceChanged(bool isNewDocument);
        void OnNavigationComplete(bool isSuccess, int webErrorStatus);
        /// <summary>
        /// handled is ref, so a handler can report to the control that it dealt with the tab-out.
        /// </summary>
        void OnTabOut(bool forward, ref bool handled);
        void OnGotFocus();
        void OnLostFocus();
        void OnDocumentTitleChanged(string newTitle);
        void OnZoomFactorChanged(int newZoomFactor);
        void OnProcessFailed(int reason);
        void OnWebMessageReceived(string uri, string messageAsJson);
        /// <summary>
        /// permissionState is an int passed by reference; the handler writes its decision into the
        /// same variable the control passed.
        /// </summary>
        void OnPermissionRequested(string uri, int permissionType, ref int permissionState);
        /// <summary>
        /// prompt and accept are both ref, so a handler can supply the text and the choice in one
        /// call.
        /// </summary>
        void OnScriptDialogOpening(string uri, int dialogKind, string message, ref string prompt, ref bool accept);
        void OnNewWindowRequested(string uri, bool isUserInitiated, object deferToken, ref bool handled);
        void OnWebViewCreated();
        void OnQueryFinished(string result, bool error);
        /// <summary>
        /// Six ref parameters let a handler rewrite the URI, headers, method and post body, while
        /// the modifyRequest and provideCustomResponse flags come back alongside them.
        /// </summary>
        void OnWebResourceRequested(int resourceContext, ref string requestUri, ref string requestHeaders, ref string requestMethod, ref string requestPostbody, ref bool modifyRequest, ref bool provideCustomResponse, object deferToken);
        void OnDevtoolsEvent(string eventName, string eventParamsAsJson);
        void OnContainsFullScreenElementChanged(bool containsFullScreenElement);
        /// <summary>
        /// virtualKey is unsigned while modifiers is a signed int; handled is the only value
        /// returned.
        /// </summary>
        void OnAcceleratorKeyPressed(uint virtualKey, int modifiers, ref bool handled);
        void OnMenuShortcut();
        void OnUserRefresh();
        void OnScreenCaptured(object imageData);
        void OnHistoryChanged(bool canGoBack, bool canGoForward);
        void OnContentLoading(bool isErrorPage);
        void OnWindowCloseRequested();
        void OnErrorInAsyncTask(string task, int hresult);
        /// <summary>
        /// Every parameter is ref, so a handler can replace any of the folder, language and switch
        /// strings and the sign-on flag before they go back to the control.
        /// </summary>
        void OnCreatingWebViewEnvironment(ref string browserExecutableFolder, ref string userDataFolder, ref string language, ref string chromiumSwitches, ref bool allowSingleSignOnUsingOSPrimaryAccount);
    }

    /// <summary>
    /// .NET side of the event interface: one add/remove pair per event, as
    /// IEdgeControlEvents_EventProvider implements them.
    /// </summary>
    [ComEventInterface(typeof(IEdgeControlEvents), typeof(IEdgeControlEvents_EventProvider))]
    [ComVisible(false)]
    public interface IEdgeControlEvents_Event
    {
        /// <summary>
        /// Each event has one add and one remove method taking the same delegate type, so a handler
        /// is removed by passing the same delegate that was added.
        /// </summary>
        void add_OnScriptFinished(IEdgeControlEvents_OnScriptFinishedEventHandler A_1);
        void remove_OnScriptFinished(IEdgeControlEvents_OnScriptFinishedEventHandler A_1);
        void add_OnNavigationStarting(IEdgeControlEvents_OnNavigationStartingEventHandler A_1);
        void remove_OnNavigationStarting(IEdgeControlEvents_OnNavigationStartingEventHandler A_1);
        void add_OnSourceChanged(IEdgeControlEvents_OnSourceChangedEventHandler A_1);
        void remove_OnSourceChanged(IEdgeControlEvents_OnSourceChangedEventHandler A_1);
        void add_OnNavigationComplete(IEdgeControlEvents_OnNavigationCompleteEventHandler A_1);
        void remove_OnNavigationComplete(IEdgeControlEvents_OnNavigationCompleteEventHandler A_1);
        void add_OnTabOut(IEdgeControlEvents_OnTabOutEventHandler A_1);
        void remove_OnTabOut(IEdgeControlEvents_OnTabOutEventHandler A_1);
        void add_OnGotFocus(IEdgeControlEvents_OnGotFocusEventHandler A_1);
        void remove_OnGotFocus(IEdgeControlEvents_OnGotFocusEventHandler A_1);
        void add_OnLostFocus(IEdgeControlEvents_OnLostFocusEventHandler A_1);
        void remove_OnLostFocus(IEdgeControlEvents_OnLostFocusEventHandler A_1);
        void add_OnDocumentTitleChanged(IEdgeControlEvents_OnDocumentTitleChangedEventHandler A_1);
        void remove_OnDocumentTitleChanged(IEdgeControlEvents_OnDocumentTitleChangedEventHandler A_1);
        void add_OnZoomFactorChanged(IEdgeControlEvents_OnZoomFactorChangedEventHandler A_1);
        void remove_OnZoomFactorChanged(IEdgeControlEvents_OnZoomFactorChangedEventHandler A_1);
        void add_OnProcessFailed(IEdgeControlEvents_OnProcessFailedEventHandler A_1);
        void remove_OnProcessFailed(IEdgeControlEvents_OnProcessFailedEventHandler A_1);
        void add_OnWebMessageReceived(IEdgeControlEvents_OnWebMessageReceivedEventHandler A_1);
        void remove_OnWebMessageReceived(IEdgeControlEvents_OnWebMessageReceivedEventHandler A_1);
        void add_OnPermissionRequested(IEdgeControlEvents_OnPermissionRequestedEventHandler A_1);
        void remove_OnPermissionRequested(IEdgeControlEvents_OnPermissionRequestedEventHandler A_1);
        void add_OnScriptDialogOpening(IEdgeControlEvents_OnScriptDialogOpeningEventHandler A_1);
        void remove_OnScriptDialogOpening(IEdgeControlEvents_OnScriptDialogOpeningEventHandler A_1);
        void add_OnNewWindowRequested(IEdgeControlEvents_OnNewWindowRequestedEventHandler A_1);
        void remove_OnNewWindowRequested(IEdgeControlEvents_OnNewWindowRequestedEventHandler A_1);
        void add_OnWebViewCreated(IEdgeControlEvents_OnWebViewCreatedEventHandler A_1);
        void remove_OnWebViewCreated(IEdgeControlEvents_OnWebViewCreatedEventHandler A_1);
        void add_OnQueryFinished(IEdgeControlEvents_OnQueryFinishedEventHandler A_1);
        void remove_OnQueryFinished(IEdgeControlEvents_OnQueryFinishedEventHandler A_1);
        void add_OnWebResourceRequested(IEdgeControlEvents_OnWebResourceRequestedEventHandler A_1);
        void remove_OnWebResourceRequested(IEdgeControlEvents_OnWebResourceRequestedEventHandler A_1);
        void add_OnDevtoolsEvent(IEdgeControlEvents_OnDevtoolsEventEventHandler A_1);
        void remove_OnDevtoolsEvent(IEdgeControlEvents_OnDevtoolsEventEventHandler A_1);
        void add_OnContainsFullScreenElementChanged(IEdgeControlEvents_OnContainsFullScreenElementChangedEventHandler A_1);
        void remove_OnContainsFullScreenElementChanged(IEdgeControlEvents_OnContainsFullScreenElementChangedEventHandler A_1);
        void add_OnAcceleratorKeyPressed(IEdgeControlEvents_OnAcceleratorKeyPressedEventHandler A_1);
        void remove_OnAcceleratorKeyPressed(IEdgeControlEvents_OnAcceleratorKeyPressedEventHandler A_1);
        void add_OnMenuShortcut(IEdgeControlEvents_OnMenuShortcutEventHandler A_1);
        void remove_OnMenuShortcut(IEdgeControlEvents_OnMenuShortcutEventHandler A_1);
        void add_OnUserRefresh(IEdgeControlEvents_OnUserRefreshEventHandler A_1);
        void remove_OnUserRefresh(IEdgeControlEvents_OnUserRefreshEventHandler A_1);
        void add_OnScreenCaptured(IEdgeControlEvents_OnScreenCapturedEventHandler A_1);
        void remove_OnScreenCaptured(IEdgeControlEvents_OnScreenCapturedEventHandler A_1);
        void add_OnHistoryChanged(IEdgeControlEvents_OnHistoryChangedEventHandler A_1);
        void remove_OnHistoryChanged(IEdgeControlEvents_OnHistoryChangedEventHandler A_1);
        void add_OnContentLoading(IEdgeControlEvents_OnContentLoadingEventHandler A_1);
        void remove_OnContentLoading(IEdgeControlEvents_OnContentLoadingEventHandler A_1);
        void add_OnWindowCloseRequested(IEdgeControlEvents_OnWindowCloseRequestedEventHandler A_1);
        void remove_OnWindowCloseRequested(IEdgeControlEvents_OnWindowCloseRequestedEventHandler A_1);
        void add_OnErrorInAsyncTask(IEdgeControlEvents_OnErrorInAsyncTaskEventHandler A_1);
        void remove_OnErrorInAsyncTask(IEdgeControlEvents_OnErrorInAsyncTaskEventHandler A_1);
        void add_OnCreatingWebViewEnvironment(IEdgeControlEvents_OnCreatingWebViewEnvironmentEventHandler A_1);
        void remove_OnCreatingWebViewEnvironment(IEdgeControlEvents_OnCreatingWebViewEnvironmentEventHandler A_1);
    }

    /// <summary>
    /// ComVisible(false) keeps these delegate types out of what COM sees; only .NET code uses them.
    /// [In] values travel into the call only, while [In, Out] ref values are also copied back to
    /// the caller after it.
    /// </summary>
    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnScriptFinishedEventHandler([In] string executedScript, [In] string result, [In] bool scriptError);

    /// <summary>
    /// Matches OnNavigationStarting parameter for parameter, with cancel as the only [In, Out]
    /// value.
    /// </summary>
    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnNavigationStartingEventHandler([In] string uri, [In] bool isTopLevel, [In] bool isUserInitiated, [In] bool isRedirected, [In] string headers, [In, Out] ref bool cancel);

    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnDocumentTitleChangedEventHandler([In] string newTitle);

    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnWebMessageReceivedEventHandler([In] string uri, [In] string messageAsJson);

    /// <summary>
    /// Only permissionState is [In, Out], so a change to uri or permissionType inside a handler
    /// stays local.
    /// </summary>
    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnPermissionRequestedEventHandler([In] string uri, [In] int permissionType, [In, Out] ref int permissionState);

    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnScriptDialogOpeningEventHandler([In] string uri, [In] int dialogKind, [In] string message, [In, Out] ref string prompt, [In, Out] ref bool accept);

    /// <summary>
    /// deferToken is [In] only, so a handler receives it but cannot replace it.
    /// </summary>
    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnNewWindowRequestedEventHandler([In] string uri, [In] bool isUserInitiated, [In] object deferToken, [In, Out] ref bool handled);

    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnQueryFinishedEventHandler([In] string result, [In] bool error);

    /// <summary>
    /// deferToken is the only [In] parameter after the first, and it comes last, after all the [In,
    /// Out] ones.
    /// </summary>
    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnWebResourceRequestedEventHandler([In] int resourceContext, [In, Out] ref string requestUri, [In, Out] ref string requestHeaders, [In, Out] ref string requestMethod, [In, Out] ref string requestPostbody, [In, Out] ref bool modifyRequest, [In, Out] ref bool provideCustomResponse, [In] object deferToken);

    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnDevtoolsEventEventHandler([In] string eventName, [In] string eventParamsAsJson);

    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnScreenCapturedEventHandler([In] object imageData);

    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnErrorInAsyncTaskEventHandler([In] string task, [In] int hresult);

    /// <summary>
    /// Five [In, Out] parameters and no [In] one, the only delegate here in which every value can
    /// be changed.
    /// </summary>
    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnCreatingWebViewEnvironmentEventHandler([In, Out] ref string browserExecutableFolder, [In, Out] ref string userDataFolder, [In, Out] ref string language, [In, Out] ref string chromiumSwitches, [In, Out] ref bool allowSingleSignOnUsingOSPrimaryAccount);
}
