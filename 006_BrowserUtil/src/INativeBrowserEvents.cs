/*
 * Declares the managed view of the native browser control's outgoing events in three layers: the
 * IDispatch source interface INativeBrowserEvents, which the native control calls, the
 * INativeBrowserEvents_Event interface, through which managed code subscribes, and one delegate
 * type per event. The ComEventInterface attribute binds the second interface to the first and
 * names INativeBrowserEvents_EventProvider as the class that connects managed subscriptions to the
 * native control. Each event name appears in all three places, in the same order. Adding, removing
 * or renaming an event therefore means changing its source method, its add_/remove_ pair and its
 * delegate together. Parameters passed by ref carry a handler's changes back to the native caller.
 */
using System.Runtime.InteropServices;

namespace BrowserUtil
{
    /// <summary>
    /// Outgoing event interface of the native browser control, as INativeBrowserEvents_EventProvider
    /// connects to it. Names and order are the provider's; the parameters are those of the matching
    /// web browser events the IE control reads (BeforeNavigate2, NewWindow3, ...) and, for the
    /// OnDocument* events, the document's event object. The native DispIds are not known.
    /// </summary>
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(TypeLibTypeFlags.FDispatchable)]
    public interface INativeBrowserEvents
    {
        /// <summary>
        /// Every member returns void. A ref parameter, as in BeforeNavigate2 or ClientToHostWindow
        /// below, is the only way a handler's answer reaches the native browser.
        /// </summary>
        void StatusTextChange(string Text);
        /// <summary>
        /// Neither int has a range set by this signature. A handler that shows a percentage as
        /// Progress * 100 / ProgressMax must deal with a ProgressMax of zero on its own, for
        /// example by treating 0 of 0 as nothing to show.
        /// </summary>
        void ProgressChange(int Progress, int ProgressMax);
        /// <summary>
        /// Command is a plain int with no named set of values in this code, so handlers compare it
        /// against the numbers the native control defines. Enable reports the new state for that
        /// command.
        /// </summary>
        void CommandStateChange(int Command, bool Enable);
        /// <summary>
        /// DownloadBegin and DownloadComplete carry no arguments, so a handler that needs to know
        /// what is downloading must ask the browser object itself.
        /// </summary>
        void DownloadBegin();
        void DownloadComplete();
        void TitleChange(string Text);
        /// <summary>
        /// szProperty only names the property that changed. The new value is not passed, so a
        /// handler has to read it from the browser.
        /// </summary>
        void PropertyChange(string szProperty);
        /// <summary>
        /// The navigation arguments come as ref object because the matching web browser event
        /// passes them as variants by reference. A handler reads URL through a cast or ToString.
        /// Setting Cancel to true is written back, so the browser does not start this navigation.
        /// </summary>
        void BeforeNavigate2(object pDisp, ref object URL, ref object Flags, ref object TargetFrameName, ref object PostData, ref object Headers, ref bool Cancel);
        /// <summary>
        /// ppDisp is ref, so a handler can hand back the object that should host the new window.
        /// Cancel set to true stops the window from opening, and leaving both untouched lets the
        /// native side go on as usual.
        /// </summary>
        void NewWindow2(ref object ppDisp, ref bool Cancel);
        /// <summary>
        /// pDisp names the browser object that navigated, which can be a frame rather than the top
        /// window. A handler that cares only about the main page compares it with the top browser
        /// object before acting.
        /// </summary>
        void NavigateComplete2(object pDisp, ref object URL);
        /// <summary>
        /// Same argument shape as NavigateComplete2. With frames this can be raised once per
        /// browser object, so pDisp again tells which one finished loading.
        /// </summary>
        void DocumentComplete(object pDisp, ref object URL);
        /// <summary>
        /// OnQuit has no arguments. The On* members after it each carry one bool that gives the new
        /// state of a browser window feature.
        /// </summary>
        void OnQuit();
        void OnVisible(bool Visible);
        void OnToolBar(bool ToolBar);
        void OnMenuBar(bool MenuBar);
        void OnStatusBar(bool StatusBar);
        void OnFullScreen(bool FullScreen);
        void OnTheaterMode(bool TheaterMode);
        /// <summary>
        /// WindowSetResizable and the four WindowSet members after it each report one value in its
        /// own call. A handler that rebuilds a whole window rectangle has to collect Left, Top,
        /// Width and Height across separate events.
        /// </summary>
        void WindowSetResizable(bool Resizable);
        void WindowSetLeft(int Left);
        void WindowSetTop(int Top);
        void WindowSetWidth(int Width);
        void WindowSetHeight(int Height);
        /// <summary>
        /// IsChildWindow is input only. Cancel is the one value a handler can send back, and
        /// setting it to true keeps the window open.
        /// </summary>
        void WindowClosing(bool IsChildWindow, ref bool Cancel);
        /// <summary>
        /// CX and CY are both ref ints. A handler receives a client-area size and may overwrite
        /// both with the size the host window needs; for example, a width of 800 could become 816
        /// after adding borders. Values left untouched go back unchanged.
        /// </summary>
        void ClientToHostWindow(ref int CX, ref int CY);
        void SetSecureLockIcon(int SecureLockIcon);
        /// <summary>
        /// ActiveDocument tells whether the download is a document for the browser to show. Setting
        /// Cancel to true refuses the download.
        /// </summary>
        void FileDownload(bool ActiveDocument, ref bool Cancel);
        /// <summary>
        /// Frame and StatusCode arrive as ref object like the other variant arguments, so a handler
        /// converts StatusCode to a number before comparing it. Setting Cancel to true asks the
        /// browser not to show its own error page.
        /// </summary>
        void NavigateError(object pDisp, ref object URL, ref object Frame, ref object StatusCode, ref bool Cancel);
        void PrintTemplateInstantiation(object pDisp);
        void PrintTemplateTeardown(object pDisp);
        /// <summary>
        /// Both nPage and fDone are passed by ref as variants, so a handler must convert them
        /// before use. A value it writes goes back to the native caller.
        /// </summary>
        void UpdatePageStatus(object pDisp, ref object nPage, ref object fDone);
        void PrivacyImpactedStateChange(bool bImpacted);
        /// <summary>
        /// Extends the NewWindow2 arguments with dwFlags as an unsigned int, followed by the URL of
        /// the page that opened the window and the URL to open. Both URLs are plain strings, not
        /// ref object.
        /// </summary>
        void NewWindow3(ref object ppDisp, ref bool Cancel, uint dwFlags, string bstrUrlContext, string bstrUrl);
        /// <summary>
        /// The error details arrive as an object array whose element layout this interface does not
        /// fix. A handler should check Length before indexing, since an empty array is not ruled
        /// out here.
        /// </summary>
        void OnScriptError(object[] pVal);
        /// <summary>
        /// The four OnUser* members carry no arguments. They only signal that a user action took
        /// place, and any detail has to be read from the browser afterwards.
        /// </summary>
        void OnUserRefresh();
        void OnUserNewWindow();
        void OnUserZoomChanged();
        void OnUserRefreshCompletely();
        /// <summary>
        /// This member and every OnDocument* member after it receive the document's event object
        /// typed only as object. Handlers cast it or use late binding to read its fields.
        /// </summary>
        void OnDocumentHelp(object pEvtObj);
        void OnDocumentClick(object pEvtObj);
        void OnDocumentDblclick(object pEvtObj);
        /// <summary>
        /// Keydown, Keyup and Keypress are separate members with separate delegates, so a handler
        /// for all three has to be added three times, once through each add_ method.
        /// </summary>
        void OnDocumentKeydown(object pEvtObj);
        void OnDocumentKeyup(object pEvtObj);
        void OnDocumentKeypress(object pEvtObj);
        void OnDocumentMousedown(object pEvtObj);
        void OnDocumentMousemove(object pEvtObj);
        void OnDocumentMouseup(object pEvtObj);
        void OnDocumentMouseout(object pEvtObj);
        void OnDocumentMouseover(object pEvtObj);
        /// <summary>
        /// The new ready state is not an argument. A handler reads it from the event object or from
        /// the document.
        /// </summary>
        void OnDocumentReadystateChange(object pEvtObj);
        /// <summary>
        /// The data-related events from here to OnDocumentDatasetComplete have exactly the same
        /// signature as the mouse and key events. Only the member name tells them apart.
        /// </summary>
        void OnDocumentBeforeUpdate(object pEvtObj);
        void OnDocumentAfterUpdate(object pEvtObj);
        void OnDocumentRowExit(object pEvtObj);
        void OnDocumentRowEnter(object pEvtObj);
        void OnDocumentDragStart(object pEvtObj);
        void OnDocumentSelectStart(object pEvtObj);
        void OnDocumentErrorUpdate(object pEvtObj);
        void OnDocumentContextMenu(object pEvtObj);
        void OnDocumentStop(object pEvtObj);
        void OnDocumentRowsDelete(object pEvtObj);
        void OnDocumentRowsInserted(object pEvtObj);
        void OnDocumentCellChange(object pEvtObj);
        void OnDocumentPropertyChange(object pEvtObj);
        void OnDocumentDatasetChanged(object pEvtObj);
        void OnDocumentDataAvailable(object pEvtObj);
        void OnDocumentDatasetComplete(object pEvtObj);
        void OnDocumentBeforeEditFocus(object pEvtObj);
        void OnDocumentSelectionChange(object pEvtObj);
        void OnDocumentControlSelect(object pEvtObj);
        /// <summary>
        /// Like every OnDocument* member, this one has no ref parameter, so nothing a handler does
        /// is passed back through the call itself.
        /// </summary>
        void OnDocumentMousewheel(object pEvtObj);
        void OnDocumentFocusIn(object pEvtObj);
        void OnDocumentFocusOut(object pEvtObj);
        void OnDocumentActivate(object pEvtObj);
        void OnDocumentDeactivate(object pEvtObj);
        /// <summary>
        /// The BeforeActivate and BeforeDeactivate members also take only the event object. Unlike
        /// BeforeNavigate2, their signature offers no Cancel argument.
        /// </summary>
        void OnDocumentBeforeActivate(object pEvtObj);
        void OnDocumentBeforeDeactivate(object pEvtObj);
    }

    /// <summary>
    /// .NET side of the event interface: one add/remove pair per event, as
    /// INativeBrowserEvents_EventProvider implements them.
    /// </summary>
    [ComEventInterface(typeof(INativeBrowserEvents), typeof(INativeBrowserEvents_EventProvider))]
    [ComVisible(false)]
    public interface INativeBrowserEvents_Event
    {
        /// <summary>
        /// These are plain add_/remove_ methods, not C# events as in the interceptor's
        /// _IHttpInterceptorEvents_Event. C# callers therefore cannot use += or -= on this
        /// interface and must call the methods by name with a delegate of the matching type.
        /// </summary>
        void add_StatusTextChange(INativeBrowserEvents_StatusTextChangeEventHandler handler);
        /// <summary>
        /// Keep the delegate instance that was passed to add_ and give that same instance here. A
        /// new lambda written for removal is a different delegate from the one added earlier.
        /// </summary>
        void remove_StatusTextChange(INativeBrowserEvents_StatusTextChangeEventHandler handler);
        /// <summary>
        /// Each add_/remove_ pair takes the delegate declared for that one event below. A method
        /// with the right parameters can be converted to it by a method-group conversion.
        /// </summary>
        void add_ProgressChange(INativeBrowserEvents_ProgressChangeEventHandler handler);
        void remove_ProgressChange(INativeBrowserEvents_ProgressChangeEventHandler handler);
        void add_CommandStateChange(INativeBrowserEvents_CommandStateChangeEventHandler handler);
        void remove_CommandStateChange(INativeBrowserEvents_CommandStateChangeEventHandler handler);
        void add_DownloadBegin(INativeBrowserEvents_DownloadBeginEventHandler handler);
        void remove_DownloadBegin(INativeBrowserEvents_DownloadBeginEventHandler handler);
        void add_DownloadComplete(INativeBrowserEvents_DownloadCompleteEventHandler handler);
        void remove_DownloadComplete(INativeBrowserEvents_DownloadCompleteEventHandler handler);
        void add_TitleChange(INativeBrowserEvents_TitleChangeEventHandler handler);
        void remove_TitleChange(INativeBrowserEvents_TitleChangeEventHandler handler);
        void add_PropertyChange(INativeBrowserEvents_PropertyChangeEventHandler handler);
        void remove_PropertyChange(INativeBrowserEvents_PropertyChangeEventHandler handler);
        /// <summary>
        /// The handler must match INativeBrowserEvents_BeforeNavigate2EventHandler exactly, so it
        /// needs seven parameters with the same ref modifiers. Its assignment to Cancel is what
        /// reaches the native browser.
        /// </summary>
        void add_BeforeNavigate2(INativeBrowserEvents_BeforeNavigate2EventHandler handler);
        void remove_BeforeNavigate2(INativeBrowserEvents_BeforeNavigate2EventHandler handler);
        void add_NewWindow2(INativeBrowserEvents_NewWindow2EventHandler handler);
        void remove_NewWindow2(INativeBrowserEvents_NewWindow2EventHandler handler);
        void add_NavigateComplete2(INativeBrowserEvents_NavigateComplete2EventHandler handler);
        void remove_NavigateComplete2(INativeBrowserEvents_NavigateComplete2EventHandler handler);
        void add_DocumentComplete(INativeBrowserEvents_DocumentCompleteEventHandler handler);
        void remove_DocumentComplete(INativeBrowserEvents_DocumentCompleteEventHandler handler);
        /// <summary>
        /// The OnQuit handler takes no arguments, so the handler alone cannot tell which browser
        /// quit. It has to keep its own reference to the browser it subscribed to.
        /// </summary>
        void add_OnQuit(INativeBrowserEvents_OnQuitEventHandler handler);
        void remove_OnQuit(INativeBrowserEvents_OnQuitEventHandler handler);
        void add_OnVisible(INativeBrowserEvents_OnVisibleEventHandler handler);
        void remove_OnVisible(INativeBrowserEvents_OnVisibleEventHandler handler);
        void add_OnToolBar(INativeBrowserEvents_OnToolBarEventHandler handler);
        void remove_OnToolBar(INativeBrowserEvents_OnToolBarEventHandler handler);
        void add_OnMenuBar(INativeBrowserEvents_OnMenuBarEventHandler handler);
        void remove_OnMenuBar(INativeBrowserEvents_OnMenuBarEventHandler handler);
        void add_OnStatusBar(INativeBrowserEvents_OnStatusBarEventHandler handler);
        void remove_OnStatusBar(INativeBrowserEvents_OnStatusBarEventHandler handler);
        void add_OnFullScreen(INativeBrowserEvents_OnFullScreenEventHandler handler);
        void remove_OnFullScreen(INativeBrowserEvents_OnFullScreenEventHandler handler);
        void add_OnTheaterMode(INativeBrowserEvents_OnTheaterModeEventHandler handler);
        void remove_OnTheaterMode(INativeBrowserEvents_OnTheaterModeEventHandler handler);
        void add_WindowSetResizable(INativeBrowserEvents_WindowSetResizableEventHandler handler);
        void remove_WindowSetResizable(INativeBrowserEvents_WindowSetResizableEventHandler handler);
        void add_WindowSetLeft(INativeBrowserEvents_WindowSetLeftEventHandler handler);
        void remove_WindowSetLeft(INativeBrowserEvents_WindowSetLeftEventHandler handler);
        void add_WindowSetTop(INativeBrowserEvents_WindowSetTopEventHandler handler);
        void remove_WindowSetTop(INativeBrowserEvents_WindowSetTopEventHandler handler);
        void add_WindowSetWidth(INativeBrowserEvents_WindowSetWidthEventHandler handler);
        void remove_WindowSetWidth(INativeBrowserEvents_WindowSetWidthEventHandler handler);
        void add_WindowSetHeight(INativeBrowserEvents_WindowSetHeightEventHandler handler);
        void remove_WindowSetHeight(INativeBrowserEvents_WindowSetHeightEventHandler handler);
        /// <summary>
        /// The handler receives Cancel by ref. Assigning it inside the handler is the only way a
        /// subscription added here can keep a window open.
        /// </summary>
        void add_WindowClosing(INativeBrowserEvents_WindowClosingEventHandler handler);
        void remove_WindowClosing(INativeBrowserEvents_WindowClosingEventHandler handler);
        /// <summary>
        /// Subscribing here allows a handler to rewrite the requested window size, since CX and CY
        /// flow back through the delegate's ref parameters.
        /// </summary>
        void add_ClientToHostWindow(INativeBrowserEvents_ClientToHostWindowEventHandler handler);
        void remove_ClientToHostWindow(INativeBrowserEvents_ClientToHostWindowEventHandler handler);
        void add_SetSecureLockIcon(INativeBrowserEvents_SetSecureLockIconEventHandler handler);
        void remove_SetSecureLockIcon(INativeBrowserEvents_SetSecureLockIconEventHandler handler);
        void add_FileDownload(INativeBrowserEvents_FileDownloadEventHandler handler);
        void remove_FileDownload(INativeBrowserEvents_FileDownloadEventHandler handler);
        void add_NavigateError(INativeBrowserEvents_NavigateErrorEventHandler handler);
        void remove_NavigateError(INativeBrowserEvents_NavigateErrorEventHandler handler);
        void add_PrintTemplateInstantiation(INativeBrowserEvents_PrintTemplateInstantiationEventHandler handler);
        void remove_PrintTemplateInstantiation(INativeBrowserEvents_PrintTemplateInstantiationEventHandler handler);
        void add_PrintTemplateTeardown(INativeBrowserEvents_PrintTemplateTeardownEventHandler handler);
        void remove_PrintTemplateTeardown(INativeBrowserEvents_PrintTemplateTeardownEventHandler handler);
        void add_UpdatePageStatus(INativeBrowserEvents_UpdatePageStatusEventHandler handler);
        void remove_UpdatePageStatus(INativeBrowserEvents_UpdatePageStatusEventHandler handler);
        void add_PrivacyImpactedStateChange(INativeBrowserEvents_PrivacyImpactedStateChangeEventHandler handler);
        void remove_PrivacyImpactedStateChange(INativeBrowserEvents_PrivacyImpactedStateChangeEventHandler handler);
        /// <summary>
        /// NewWindow3 and NewWindow2 are separate subscriptions with separate delegate types. A
        /// handler added to only one of them is not called for the other.
        /// </summary>
        void add_NewWindow3(INativeBrowserEvents_NewWindow3EventHandler handler);
        void remove_NewWindow3(INativeBrowserEvents_NewWindow3EventHandler handler);
        /// <summary>
        /// The OnScriptError handler receives the raw object array described at the source member.
        /// Nothing in this method checks or converts its contents.
        /// </summary>
        void add_OnScriptError(INativeBrowserEvents_OnScriptErrorEventHandler handler);
        void remove_OnScriptError(INativeBrowserEvents_OnScriptErrorEventHandler handler);
        void add_OnUserRefresh(INativeBrowserEvents_OnUserRefreshEventHandler handler);
        void remove_OnUserRefresh(INativeBrowserEvents_OnUserRefreshEventHandler handler);
        void add_OnUserNewWindow(INativeBrowserEvents_OnUserNewWindowEventHandler handler);
        void remove_OnUserNewWindow(INativeBrowserEvents_OnUserNewWindowEventHandler handler);
        void add_OnUserZoomChanged(INativeBrowserEvents_OnUserZoomChangedEventHandler handler);
        void remove_OnUserZoomChanged(INativeBrowserEvents_OnUserZoomChangedEventHandler handler);
        void add_OnUserRefreshCompletely(INativeBrowserEvents_OnUserRefreshCompletelyEventHandler handler);
        void remove_OnUserRefreshCompletely(INativeBrowserEvents_OnUserRefreshCompletelyEventHandler handler);
        /// <summary>
        /// Every OnDocument* pair takes its own delegate type even though the signatures are
        /// identical. One handler method can serve several of them by creating one delegate of each
        /// type from it.
        /// </summary>
        void add_OnDocumentHelp(INativeBrowserEvents_OnDocumentHelpEventHandler handler);
        void remove_OnDocumentHelp(INativeBrowserEvents_OnDocumentHelpEventHandler handler);
        void add_OnDocumentClick(INativeBrowserEvents_OnDocumentClickEventHandler handler);
        void remove_OnDocumentClick(INativeBrowserEvents_OnDocumentClickEventHandler handler);
        void add_OnDocumentDblclick(INativeBrowserEvents_OnDocumentDblclickEventHandler handler);
        void remove_OnDocumentDblclick(INativeBrowserEvents_OnDocumentDblclickEventHandler handler);
        void add_OnDocumentKeydown(INativeBrowserEvents_OnDocumentKeydownEventHandler handler);
        void remove_OnDocumentKeydown(INativeBrowserEvents_OnDocumentKeydownEventHandler handler);
        void add_OnDocumentKeyup(INativeBrowserEvents_OnDocumentKeyupEventHandler handler);
        void remove_OnDocumentKeyup(INativeBrowserEvents_OnDocumentKeyupEventHandler handler);
        void add_OnDocumentKeypress(INativeBrowserEvents_OnDocumentKeypressEventHandler handler);
        void remove_OnDocumentKeypress(INativeBrowserEvents_OnDocumentKeypressEventHandler handler);
        void add_OnDocumentMousedown(INativeBrowserEvents_OnDocumentMousedownEventHandler handler);
        void remove_OnDocumentMousedown(INativeBrowserEvents_OnDocumentMousedownEventHandler handler);
        void add_OnDocumentMousemove(INativeBrowserEvents_OnDocumentMousemoveEventHandler handler);
        void remove_OnDocumentMousemove(INativeBrowserEvents_OnDocumentMousemoveEventHandler handler);
        void add_OnDocumentMouseup(INativeBrowserEvents_OnDocumentMouseupEventHandler handler);
        void remove_OnDocumentMouseup(INativeBrowserEvents_OnDocumentMouseupEventHandler handler);
        void add_OnDocumentMouseout(INativeBrowserEvents_OnDocumentMouseoutEventHandler handler);
        void remove_OnDocumentMouseout(INativeBrowserEvents_OnDocumentMouseoutEventHandler handler);
        void add_OnDocumentMouseover(INativeBrowserEvents_OnDocumentMouseoverEventHandler handler);
        void remove_OnDocumentMouseover(INativeBrowserEvents_OnDocumentMouseoverEventHandler handler);
        /// <summary>
        /// The ready-state handler receives only the event object, like the other document
        /// subscriptions. Reading the state itself happens inside the handler.
        /// </summary>
        void add_OnDocumentReadystateChange(INativeBrowserEvents_OnDocumentReadystateChangeEventHandler handler);
        void remove_OnDocumentReadystateChange(INativeBrowserEvents_OnDocumentReadystateChangeEventHandler handler);
        void add_OnDocumentBeforeUpdate(INativeBrowserEvents_OnDocumentBeforeUpdateEventHandler handler);
        void remove_OnDocumentBeforeUpdate(INativeBrowserEvents_OnDocumentBeforeUpdateEventHandler handler);
        void add_OnDocumentAfterUpdate(INativeBrowserEvents_OnDocumentAfterUpdateEventHandler handler);
        void remove_OnDocumentAfterUpdate(INativeBrowserEvents_OnDocumentAfterUpdateEventHandler handler);
        void add_OnDocumentRowExit(INativeBrowserEvents_OnDocumentRowExitEventHandler handler);
        void remove_OnDocumentRowExit(INativeBrowserEvents_OnDocumentRowExitEventHandler handler);
        void add_OnDocumentRowEnter(INativeBrowserEvents_OnDocumentRowEnterEventHandler handler);
        void remove_OnDocumentRowEnter(INativeBrowserEvents_OnDocumentRowEnterEventHandler handler);
        void add_OnDocumentDragStart(INativeBrowserEvents_OnDocumentDragStartEventHandler handler);
        void remove_OnDocumentDragStart(INativeBrowserEvents_OnDocumentDragStartEventHandler handler);
        void add_OnDocumentSelectStart(INativeBrowserEvents_OnDocumentSelectStartEventHandler handler);
        void remove_OnDocumentSelectStart(INativeBrowserEvents_OnDocumentSelectStartEventHandler handler);
        void add_OnDocumentErrorUpdate(INativeBrowserEvents_OnDocumentErrorUpdateEventHandler handler);
        void remove_OnDocumentErrorUpdate(INativeBrowserEvents_OnDocumentErrorUpdateEventHandler handler);
        void add_OnDocumentContextMenu(INativeBrowserEvents_OnDocumentContextMenuEventHandler handler);
        void remove_OnDocumentContextMenu(INativeBrowserEvents_OnDocumentContextMenuEventHandler handler);
        void add_OnDocumentStop(INativeBrowserEvents_OnDocumentStopEventHandler handler);
        void remove_OnDocumentStop(INativeBrowserEvents_OnDocumentStopEventHandler handler);
        void add_OnDocumentRowsDelete(INativeBrowserEvents_OnDocumentRowsDeleteEventHandler handler);
        void remove_OnDocumentRowsDelete(INativeBrowserEvents_OnDocumentRowsDeleteEventHandler handler);
        void add_OnDocumentRowsInserted(INativeBrowserEvents_OnDocumentRowsInsertedEventHandler handler);
        void remove_OnDocumentRowsInserted(INativeBrowserEvents_OnDocumentRowsInsertedEventHandler handler);
        void add_OnDocumentCellChange(INativeBrowserEvents_OnDocumentCellChangeEventHandler handler);
        void remove_OnDocumentCellChange(INativeBrowserEvents_OnDocumentCellChangeEventHandler handler);
        void add_OnDocumentPropertyChange(INativeBrowserEvents_OnDocumentPropertyChangeEventHandler handler);
        void remove_OnDocumentPropertyChange(INativeBrowserEvents_OnDocumentPropertyChangeEventHandler handler);
        void add_OnDocumentDatasetChanged(INativeBrowserEvents_OnDocumentDatasetChangedEventHandler handler);
        void remove_OnDocumentDatasetChanged(INativeBrowserEvents_OnDocumentDatasetChangedEventHandler handler);
        void add_OnDocumentDataAvailable(INativeBrowserEvents_OnDocumentDataAvailableEventHandler handler);
        void remove_OnDocumentDataAvailable(INativeBrowserEvents_OnDocumentDataAvailableEventHandler handler);
        void add_OnDocumentDatasetComplete(INativeBrowserEvents_OnDocumentDatasetCompleteEventHandler handler);
        void remove_OnDocumentDatasetComplete(INativeBrowserEvents_OnDocumentDatasetCompleteEventHandler handler);
        void add_OnDocumentBeforeEditFocus(INativeBrowserEvents_OnDocumentBeforeEditFocusEventHandler handler);
        void remove_OnDocumentBeforeEditFocus(INativeBrowserEvents_OnDocumentBeforeEditFocusEventHandler handler);
        void add_OnDocumentSelectionChange(INativeBrowserEvents_OnDocumentSelectionChangeEventHandler handler);
        void remove_OnDocumentSelectionChange(INativeBrowserEvents_OnDocumentSelectionChangeEventHandler handler);
        void add_OnDocumentControlSelect(INativeBrowserEvents_OnDocumentControlSelectEventHandler handler);
        void remove_OnDocumentControlSelect(INativeBrowserEvents_OnDocumentControlSelectEventHandler handler);
        /// <summary>
        /// High-rate events such as mouse wheel and mouse move call the handler for each event
        /// raised, so work done inside it adds up quickly.
        /// </summary>
        void add_OnDocumentMousewheel(INativeBrowserEvents_OnDocumentMousewheelEventHandler handler);
        void remove_OnDocumentMousewheel(INativeBrowserEvents_OnDocumentMousewheelEventHandler handler);
        void add_OnDocumentFocusIn(INativeBrowserEvents_OnDocumentFocusInEventHandler handler);
        void remove_OnDocumentFocusIn(INativeBrowserEvents_OnDocumentFocusInEventHandler handler);
        void add_OnDocumentFocusOut(INativeBrowserEvents_OnDocumentFocusOutEventHandler handler);
        void remove_OnDocumentFocusOut(INativeBrowserEvents_OnDocumentFocusOutEventHandler handler);
        void add_OnDocumentActivate(INativeBrowserEvents_OnDocumentActivateEventHandler handler);
        void remove_OnDocumentActivate(INativeBrowserEvents_OnDocumentActivateEventHandler handler);
        void add_OnDocumentDeactivate(INativeBrowserEvents_OnDocumentDeactivateEventHandler handler);
        void remove_OnDocumentDeactivate(INativeBrowserEvents_OnDocumentDeactivateEventHandler handler);
        void add_OnDocumentBeforeActivate(INativeBrowserEvents_OnDocumentBeforeActivateEventHandler handler);
        void remove_OnDocumentBeforeActivate(INativeBrowserEvents_OnDocumentBeforeActivateEventHandler handler);
        /// <summary>
        /// The last pair of the list. The pairs follow the same order as the members of
        /// INativeBrowserEvents, which makes a missing or misplaced pair easy to spot when they are
        /// compared side by side.
        /// </summary>
        void add_OnDocumentBeforeDeactivate(INativeBrowserEvents_OnDocumentBeforeDeactivateEventHandler handler);
        void remove_OnDocumentBeforeDeactivate(INativeBrowserEvents_OnDocumentBeforeDeactivateEventHandler handler);
    }

    /// <summary>
    /// ComVisible(false) keeps the delegate out of what COM sees, so it exists only for managed
    /// subscribers. [In] on Text marks the string as passed inward only.
    /// </summary>
    [ComVisible(false)]
    public delegate void INativeBrowserEvents_StatusTextChangeEventHandler([In] string Text);

    /// <summary>
    /// Both ints are [In]. The delegate offers no way to send a changed progress value back to the
    /// native side.
    /// </summary>
    [ComVisible(false)]
    public delegate void INativeBrowserEvents_ProgressChangeEventHandler([In] int Progress, [In] int ProgressMax);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_CommandStateChangeEventHandler([In] int Command, [In] bool Enable);

    /// <summary>
    /// A delegate without parameters, used for an event that carries no data at all. Every
    /// argumentless event has its own delegate like this one.
    /// </summary>
    [ComVisible(false)]
    public delegate void INativeBrowserEvents_DownloadBeginEventHandler();

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_DownloadCompleteEventHandler();

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_TitleChangeEventHandler([In] string Text);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_PropertyChangeEventHandler([In] string szProperty);

    /// <summary>
    /// [In, Out] together with ref marks each ref argument as passed both ways, matching the source
    /// method. pDisp is only [In] because it is not passed by ref.
    /// </summary>
    [ComVisible(false)]
    public delegate void INativeBrowserEvents_BeforeNavigate2EventHandler([In] object pDisp, [In, Out] ref object URL, [In, Out] ref object Flags, [In, Out] ref object TargetFrameName, [In, Out] ref object PostData, [In, Out] ref object Headers, [In, Out] ref bool Cancel);

    /// <summary>
    /// Both arguments are in and out, so the object a handler assigns to ppDisp and the value it
    /// assigns to Cancel are declared to flow back.
    /// </summary>
    [ComVisible(false)]
    public delegate void INativeBrowserEvents_NewWindow2EventHandler([In, Out] ref object ppDisp, [In, Out] ref bool Cancel);

    /// <summary>
    /// URL is [In, Out] by ref even though a completed navigation has nothing to change. This keeps
    /// the signature identical to the source member NavigateComplete2.
    /// </summary>
    [ComVisible(false)]
    public delegate void INativeBrowserEvents_NavigateComplete2EventHandler([In] object pDisp, [In, Out] ref object URL);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_DocumentCompleteEventHandler([In] object pDisp, [In, Out] ref object URL);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnQuitEventHandler();

    /// <summary>
    /// Each single-bool delegate from here through WindowSetResizable marks its argument [In],
    /// since these events only report a new state.
    /// </summary>
    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnVisibleEventHandler([In] bool Visible);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnToolBarEventHandler([In] bool ToolBar);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnMenuBarEventHandler([In] bool MenuBar);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnStatusBarEventHandler([In] bool StatusBar);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnFullScreenEventHandler([In] bool FullScreen);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnTheaterModeEventHandler([In] bool TheaterMode);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_WindowSetResizableEventHandler([In] bool Resizable);

    /// <summary>
    /// The four window geometry delegates each carry one [In] int, matching the one-value-per-event
    /// split of the WindowSet members.
    /// </summary>
    [ComVisible(false)]
    public delegate void INativeBrowserEvents_WindowSetLeftEventHandler([In] int Left);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_WindowSetTopEventHandler([In] int Top);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_WindowSetWidthEventHandler([In] int Width);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_WindowSetHeightEventHandler([In] int Height);

    /// <summary>
    /// IsChildWindow is [In] and Cancel is [In, Out]. Cancel is the only value of this event that a
    /// handler sends back.
    /// </summary>
    [ComVisible(false)]
    public delegate void INativeBrowserEvents_WindowClosingEventHandler([In] bool IsChildWindow, [In, Out] ref bool Cancel);

    /// <summary>
    /// Both sizes are [In, Out] by ref. For example, a handler given CX 800 and CY 600 may return
    /// 816 and 639, and unchanged values return as they came.
    /// </summary>
    [ComVisible(false)]
    public delegate void INativeBrowserEvents_ClientToHostWindowEventHandler([In, Out] ref int CX, [In, Out] ref int CY);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_SetSecureLockIconEventHandler([In] int SecureLockIcon);

    /// <summary>
    /// ActiveDocument is input only, and Cancel alone flows back, which matches the source member
    /// FileDownload.
    /// </summary>
    [ComVisible(false)]
    public delegate void INativeBrowserEvents_FileDownloadEventHandler([In] bool ActiveDocument, [In, Out] ref bool Cancel);

    /// <summary>
    /// Every argument except pDisp is [In, Out] by ref. This mirrors NavigateError in the source
    /// interface, where URL, Frame, StatusCode and Cancel are all ref.
    /// </summary>
    [ComVisible(false)]
    public delegate void INativeBrowserEvents_NavigateErrorEventHandler([In] object pDisp, [In, Out] ref object URL, [In, Out] ref object Frame, [In, Out] ref object StatusCode, [In, Out] ref bool Cancel);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_PrintTemplateInstantiationEventHandler([In] object pDisp);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_PrintTemplateTeardownEventHandler([In] object pDisp);

    /// <summary>
    /// nPage and fDone are [In, Out] by ref as variants, the same shape as in UpdatePageStatus
    /// above.
    /// </summary>
    [ComVisible(false)]
    public delegate void INativeBrowserEvents_UpdatePageStatusEventHandler([In] object pDisp, [In, Out] ref object nPage, [In, Out] ref object fDone);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_PrivacyImpactedStateChangeEventHandler([In] bool bImpacted);

    /// <summary>
    /// The parameter order mirrors NewWindow3: the two ref values come first, followed by the flags
    /// and both URLs as inputs only.
    /// </summary>
    [ComVisible(false)]
    public delegate void INativeBrowserEvents_NewWindow3EventHandler([In, Out] ref object ppDisp, [In, Out] ref bool Cancel, [In] uint dwFlags, [In] string bstrUrlContext, [In] string bstrUrl);

    /// <summary>
    /// [In] on the array marks it as passed inward only, so element changes a handler makes are not
    /// declared to flow back to the native side.
    /// </summary>
    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnScriptErrorEventHandler([In] object[] pVal);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnUserRefreshEventHandler();

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnUserNewWindowEventHandler();

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnUserZoomChangedEventHandler();

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnUserRefreshCompletelyEventHandler();

    /// <summary>
    /// The OnDocument* delegates from here on share the shape (object pEvtObj) and differ only in
    /// type name. Each still needs its own type because the add_ and remove_ methods above are
    /// typed per event.
    /// </summary>
    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentHelpEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentClickEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentDblclickEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentKeydownEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentKeyupEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentKeypressEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentMousedownEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentMousemoveEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentMouseupEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentMouseoutEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentMouseoverEventHandler([In] object pEvtObj);

    /// <summary>
    /// The ready-state delegate has the same single [In] event-object parameter as the mouse and
    /// key delegates before it.
    /// </summary>
    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentReadystateChangeEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentBeforeUpdateEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentAfterUpdateEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentRowExitEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentRowEnterEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentDragStartEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentSelectStartEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentErrorUpdateEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentContextMenuEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentStopEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentRowsDeleteEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentRowsInsertedEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentCellChangeEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentPropertyChangeEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentDatasetChangedEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentDataAvailableEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentDatasetCompleteEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentBeforeEditFocusEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentSelectionChangeEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentControlSelectEventHandler([In] object pEvtObj);

    /// <summary>
    /// Like every document delegate, the parameter is [In] object. The handler casts it to read the
    /// event's details.
    /// </summary>
    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentMousewheelEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentFocusInEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentFocusOutEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentActivateEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentDeactivateEventHandler([In] object pEvtObj);

    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentBeforeActivateEventHandler([In] object pEvtObj);

    /// <summary>
    /// The last delegate of the file. The 76 delegates here match the 76 members of
    /// INativeBrowserEvents and the 76 add_/remove_ pairs of INativeBrowserEvents_Event, one for
    /// each event.
    /// </summary>
    [ComVisible(false)]
    public delegate void INativeBrowserEvents_OnDocumentBeforeDeactivateEventHandler([In] object pEvtObj);
}
