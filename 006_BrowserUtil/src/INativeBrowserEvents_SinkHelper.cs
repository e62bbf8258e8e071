/*
 * Receives the browser's outgoing events as calls on the INativeBrowserEvents interface and hands
 * each one to a matching delegate field. Every event method follows the same shape: read its own
 * field and, if it is not null, invoke it with the same arguments in the same order. Parameters
 * declared ref are passed through by reference, so whatever a handler writes into them, such as a
 * Cancel flag or a replacement URL, is what the caller sees when the method returns. The fields
 * are public and shared with whoever assigns them; a field left null turns its event into a no-op.
 */
using System.Runtime.InteropServices;

namespace BrowserUtil
{
    /// <summary>
    /// The COM sink INativeBrowserEvents_EventProvider advises: one per subscribed handler, with only
    /// that handler's field set; every other event reaching it is dropped.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class INativeBrowserEvents_SinkHelper : INativeBrowserEvents
    {
        /// <summary>
        /// One delegate field per event method below, all starting as null. They are public so that
        /// the code creating the sink can assign or clear them directly; the sink itself never
        /// writes them.
        /// </summary>
        public INativeBrowserEvents_StatusTextChangeEventHandler m_StatusTextChangeDelegate;
        public INativeBrowserEvents_ProgressChangeEventHandler m_ProgressChangeDelegate;
        public INativeBrowserEvents_CommandStateChangeEventHandler m_CommandStateChangeDelegate;
        public INativeBrowserEvents_DownloadBeginEventHandler m_DownloadBeginDelegate;
        public INativeBrowserEvents_DownloadCompleteEventHandler m_DownloadCompleteDelegate;
        public INativeBrowserEvents_TitleChangeEventHandler m_TitleChangeDelegate;
        public INativeBrowserEvents_PropertyChangeEventHandler m_PropertyChangeDelegate;
        public INativeBrowserEvents_BeforeNavigate2EventHandler m_BeforeNavigate2Delegate;
        public INativeBrowserEvents_NewWindow2EventHandler m_NewWindow2Delegate;
        public INativeBrowserEvents_NavigateComplete2EventHandler m_NavigateComplete2Delegate;
        public INativeBrowserEvents_DocumentCompleteEventHandler m_DocumentCompleteDelegate;
        public INativeBrowserEvents_OnQuitEventHandler m_OnQuitDelegate;
        public INativeBrowserEvents_OnVisibleEventHandler m_OnVisibleDelegate;
        public INativeBrowserEvents_OnToolBarEventHandler m_OnToolBarDelegate;
        public INativeBrowserEvents_OnMenuBarEventHandler m_OnMenuBarDelegate;
        public INativeBrowserEvents_OnStatusBarEventHandler m_OnStatusBarDelegate;
        public INativeBrowserEvents_OnFullScreenEventHandler m_OnFullScreenDelegate;
        public INativeBrowserEvents_OnTheaterModeEventHandler m_OnTheaterModeDelegate;
        public INativeBrowserEvents_WindowSetResizableEventHandler m_WindowSetResizableDelegate;
        public INativeBrowserEvents_WindowSetLeftEventHandler m_WindowSetLeftDelegate;
        public INativeBrowserEvents_WindowSetTopEventHandler m_WindowSetTopDelegate;
        public INativeBrowserEvents_WindowSetWidthEventHandler m_WindowSetWidthDelegate;
        public INativeBrowserEvents_WindowSetHeightEventHandler m_WindowSetHeightDelegate;
        public INativeBrowserEvents_WindowClosingEventHandler m_WindowClosingDelegate;
        public INativeBrowserEvents_ClientToHostWindowEventHandler m_ClientToHostWindowDelegate;
        public INativeBrowserEvents_SetSecureLockIconEventHandler m_SetSecureLockIconDelegate;
        public INativeBrowserEvents_FileDownloadEventHandler m_FileDownloadDelegate;
        public INativeBrowserEvents_NavigateErrorEventHandler m_NavigateErrorDelegate;
        public INativeBrowserEvents_PrintTemplateInstantiationEventHandler m_PrintTemplateInstantiationDelegate;
        public INativeBrowserEvents_PrintTemplateTeardownEventHandler m_PrintTemplateTeardownDelegate;
        public INativeBrowserEvents_UpdatePageStatusEventHandler m_UpdatePageStatusDelegate;
        public INativeBrowserEvents_PrivacyImpactedStateChangeEventHandler m_PrivacyImpactedStateChangeDelegate;
        public INativeBrowserEvents_NewWindow3EventHandler m_NewWindow3Delegate;
        public INativeBrowserEvents_OnScriptErrorEventHandler m_OnScriptErrorDelegate;
        public INativeBrowserEvents_OnUserRefreshEventHandler m_OnUserRefreshDelegate;
        public INativeBrowserEvents_OnUserNewWindowEventHandler m_OnUserNewWindowDelegate;
        public INativeBrowserEvents_OnUserZoomChangedEventHandler m_OnUserZoomChangedDelegate;
        public INativeBrowserEvents_OnUserRefreshCompletelyEventHandler m_OnUserRefreshCompletelyDelegate;
        public INativeBrowserEvents_OnDocumentHelpEventHandler m_OnDocumentHelpDelegate;
        public INativeBrowserEvents_OnDocumentClickEventHandler m_OnDocumentClickDelegate;
        public INativeBrowserEvents_OnDocumentDblclickEventHandler m_OnDocumentDblclickDelegate;
        public INativeBrowserEvents_OnDocumentKeydownEventHandler m_OnDocumentKeydownDelegate;
        public INativeBrowserEvents_OnDocumentKeyupEventHandler m_OnDocumentKeyupDelegate;
        public INativeBrowserEvents_OnDocumentKeypressEventHandler m_OnDocumentKeypressDelegate;
        public INativeBrowserEvents_OnDocumentMousedownEventHandler m_OnDocumentMousedownDelegate;
        public INativeBrowserEvents_OnDocumentMousemoveEventHandler m_OnDocumentMousemoveDelegate;
        public INativeBrowserEvents_OnDocumentMouseupEventHandler m_OnDocumentMouseupDelegate;
        public INativeBrowserEvents_OnDocumentMouseoutEventHandler m_OnDocumentMouseoutDelegate;
        public INativeBrowserEvents_OnDocumentMouseoverEventHandler m_OnDocumentMouseoverDelegate;
        public INativeBrowserEvents_OnDocumentReadystateChangeEventHandler m_OnDocumentReadystateChangeDelegate;
        public INativeBrowserEvents_OnDocumentBeforeUpdateEventHandler m_OnDocumentBeforeUpdateDelegate;
        public INativeBrowserEvents_OnDocumentAfterUpdateEventHandler m_OnDocumentAfterUpdateDelegate;
        public INativeBrowserEvents_OnDocumentRowExitEventHandler m_OnDocumentRowExitDelegate;
        public INativeBrowserEvents_OnDocumentRowEnterEventHandler m_OnDocumentRowEnterDelegate;
        public INativeBrowserEvents_OnDocumentDragStartEventHandler m_OnDocumentDragStartDelegate;
        public INativeBrowserEvents_OnDocumentSelectStartEventHandler m_OnDocumentSelectStartDelegate;
        public INativeBrowserEvents_OnDocumentErrorUpdateEventHandler m_OnDocumentErrorUpdateDelegate;
        public INativeBrowserEvents_OnDocumentContextMenuEventHandler m_OnDocumentContextMenuDelegate;
        public INativeBrowserEvents_OnDocumentStopEventHandler m_OnDocumentStopDelegate;
        public INativeBrowserEvents_OnDocumentRowsDeleteEventHandler m_OnDocumentRowsDeleteDelegate;
        public INativeBrowserEvents_OnDocumentRowsInsertedEventHandler m_OnDocumentRowsInsertedDelegate;
        public INativeBrowserEvents_OnDocumentCellChangeEventHandler m_OnDocumentCellChangeDelegate;
        public INativeBrowserEvents_OnDocumentPropertyChangeEventHandler m_OnDocumentPropertyChangeDelegate;
        public INativeBrowserEvents_OnDocumentDatasetChangedEventHandler m_OnDocumentDatasetChangedDelegate;
        public INativeBrowserEvents_OnDocumentDataAvailableEventHandler m_OnDocumentDataAvailableDelegate;
        public INativeBrowserEvents_OnDocumentDatasetCompleteEventHandler m_OnDocumentDatasetCompleteDelegate;
        public INativeBrowserEvents_OnDocumentBeforeEditFocusEventHandler m_OnDocumentBeforeEditFocusDelegate;
        public INativeBrowserEvents_OnDocumentSelectionChangeEventHandler m_OnDocumentSelectionChangeDelegate;
        public INativeBrowserEvents_OnDocumentControlSelectEventHandler m_OnDocumentControlSelectDelegate;
        public INativeBrowserEvents_OnDocumentMousewheelEventHandler m_OnDocumentMousewheelDelegate;
        public INativeBrowserEvents_OnDocumentFocusInEventHandler m_OnDocumentFocusInDelegate;
        public INativeBrowserEvents_OnDocumentFocusOutEventHandler m_OnDocumentFocusOutDelegate;
        public INativeBrowserEvents_OnDocumentActivateEventHandler m_OnDocumentActivateDelegate;
        public INativeBrowserEvents_OnDocumentDeactivateEventHandler m_OnDocumentDeactivateDelegate;
        public INativeBrowserEvents_OnDocumentBeforeActivateEventHandler m_OnDocumentBeforeActivateDelegate;
        public INativeBrowserEvents_OnDocumentBeforeDeactivateEventHandler m_OnDocumentBeforeDeactivateDelegate;
        public int m_dwCookie;

        /// <summary>
        /// Internal, so only code in the same assembly can create a sink. A new instance has every
        /// delegate field null and so ignores every event until a field is assigned.
        /// </summary>
        internal INativeBrowserEvents_SinkHelper()
        {
        }

        public void StatusTextChange(string Text)
        {
            // The null-conditional operator reads the field once, so if another thread sets it to
            // null between the check and the call, the old delegate is still invoked instead of
            // throwing NullReferenceException.
            m_StatusTextChangeDelegate?.Invoke(Text);
        }

        public void ProgressChange(int Progress, int ProgressMax)
        {
            // Both integers go to the handler as they arrived; nothing here checks Progress
            // against ProgressMax, so a call such as (50, 100) and one with Progress above
            // ProgressMax are forwarded alike.
            m_ProgressChangeDelegate?.Invoke(Progress, ProgressMax);
        }

        public void CommandStateChange(int Command, bool Enable)
        {
            m_CommandStateChangeDelegate?.Invoke(Command, Enable);
        }

        public void DownloadBegin()
        {
            // The handler runs synchronously on the thread that called this method, which returns
            // only after the handler has finished.
            m_DownloadBeginDelegate?.Invoke();
        }

        public void DownloadComplete()
        {
            m_DownloadCompleteDelegate?.Invoke();
        }

        public void TitleChange(string Text)
        {
            m_TitleChangeDelegate?.Invoke(Text);
        }

        public void PropertyChange(string szProperty)
        {
            m_PropertyChangeDelegate?.Invoke(szProperty);
        }

        /// <summary>
        /// Every argument but pDisp is ref, so a handler can rewrite the navigation's URL, flags,
        /// target frame, post data or headers as well as cancel it.
        /// </summary>
        public void BeforeNavigate2(object pDisp, ref object URL, ref object Flags, ref object TargetFrameName, ref object PostData, ref object Headers, ref bool Cancel)
        {
            // Worked case: the caller passes Cancel = false, the handler sets Cancel = true, and
            // this method returns with Cancel = true. With no handler assigned, every ref argument
            // comes back exactly as it was passed.
            m_BeforeNavigate2Delegate?.Invoke(pDisp, ref URL, ref Flags, ref TargetFrameName, ref PostData, ref Headers, ref Cancel);
        }

        public void NewWindow2(ref object ppDisp, ref bool Cancel)
        {
            // A handler can replace ppDisp with an object of its own and so change what the caller
            // receives; with Cancel set to true it refuses the new window instead.
            m_NewWindow2Delegate?.Invoke(ref ppDisp, ref Cancel);
        }

        public void NavigateComplete2(object pDisp, ref object URL)
        {
            // pDisp is passed by value, so a handler cannot replace it; only URL is by reference.
            m_NavigateComplete2Delegate?.Invoke(pDisp, ref URL);
        }

        public void DocumentComplete(object pDisp, ref object URL)
        {
            m_DocumentCompleteDelegate?.Invoke(pDisp, ref URL);
        }

        public void OnQuit()
        {
            // If a handler throws, the exception leaves this method and reaches the caller; the
            // sink catches nothing.
            m_OnQuitDelegate?.Invoke();
        }

        public void OnVisible(bool Visible)
        {
            // OnVisible through OnTheaterMode each forward a single bool unchanged, so a handler
            // receives the new state itself rather than a toggle.
            m_OnVisibleDelegate?.Invoke(Visible);
        }

        public void OnToolBar(bool ToolBar)
        {
            m_OnToolBarDelegate?.Invoke(ToolBar);
        }

        public void OnMenuBar(bool MenuBar)
        {
            m_OnMenuBarDelegate?.Invoke(MenuBar);
        }

        public void OnStatusBar(bool StatusBar)
        {
            m_OnStatusBarDelegate?.Invoke(StatusBar);
        }

        public void OnFullScreen(bool FullScreen)
        {
            m_OnFullScreenDelegate?.Invoke(FullScreen);
        }

        public void OnTheaterMode(bool TheaterMode)
        {
            m_OnTheaterModeDelegate?.Invoke(TheaterMode);
        }

        public void WindowSetResizable(bool Resizable)
        {
            m_WindowSetResizableDelegate?.Invoke(Resizable);
        }

        public void WindowSetLeft(int Left)
        {
            // The window position and size events forward a single int each, unchecked, so a
            // negative Left or Top value reaches the handler as is.
            m_WindowSetLeftDelegate?.Invoke(Left);
        }

        public void WindowSetTop(int Top)
        {
            m_WindowSetTopDelegate?.Invoke(Top);
        }

        public void WindowSetWidth(int Width)
        {
            m_WindowSetWidthDelegate?.Invoke(Width);
        }

        public void WindowSetHeight(int Height)
        {
            m_WindowSetHeightDelegate?.Invoke(Height);
        }

        public void WindowClosing(bool IsChildWindow, ref bool Cancel)
        {
            // Cancel is the only value a handler can change here; IsChildWindow is passed by
            // value.
            m_WindowClosingDelegate?.Invoke(IsChildWindow, ref Cancel);
        }

        public void ClientToHostWindow(ref int CX, ref int CY)
        {
            // Both sizes are in-out. Example: the caller passes CX = 800 and CY = 600, the handler
            // sets CX to 820, and the caller gets 820 and 600 back. Without a handler, both values
            // stay unchanged.
            m_ClientToHostWindowDelegate?.Invoke(ref CX, ref CY);
        }

        public void SetSecureLockIcon(int SecureLockIcon)
        {
            m_SetSecureLockIconDelegate?.Invoke(SecureLockIcon);
        }

        public void FileDownload(bool ActiveDocument, ref bool Cancel)
        {
            // As in WindowClosing, Cancel is the only ref argument and the way a handler refuses
            // the event.
            m_FileDownloadDelegate?.Invoke(ActiveDocument, ref Cancel);
        }

        public void NavigateError(object pDisp, ref object URL, ref object Frame, ref object StatusCode, ref bool Cancel)
        {
            // StatusCode comes in as a ref object rather than an int, so a handler has to cast it
            // before comparing it with a number.
            m_NavigateErrorDelegate?.Invoke(pDisp, ref URL, ref Frame, ref StatusCode, ref Cancel);
        }

        public void PrintTemplateInstantiation(object pDisp)
        {
            m_PrintTemplateInstantiationDelegate?.Invoke(pDisp);
        }

        public void PrintTemplateTeardown(object pDisp)
        {
            // Takes pDisp by value with nothing returned, so a handler can only observe the event.
            m_PrintTemplateTeardownDelegate?.Invoke(pDisp);
        }

        public void UpdatePageStatus(object pDisp, ref object nPage, ref object fDone)
        {
            // nPage and fDone are both ref object, so a handler may write new values back into
            // them as well as read them.
            m_UpdatePageStatusDelegate?.Invoke(pDisp, ref nPage, ref fDone);
        }

        public void PrivacyImpactedStateChange(bool bImpacted)
        {
            m_PrivacyImpactedStateChangeDelegate?.Invoke(bImpacted);
        }

        public void NewWindow3(ref object ppDisp, ref bool Cancel, uint dwFlags, string bstrUrlContext, string bstrUrl)
        {
            // Only ppDisp and Cancel can be changed by a handler; dwFlags and the two strings are
            // by value, so assigning to them inside a handler has no effect on the caller.
            m_NewWindow3Delegate?.Invoke(ref ppDisp, ref Cancel, dwFlags, bstrUrlContext, bstrUrl);
        }

        public void OnScriptError(object[] pVal)
        {
            // The array is a reference type and reaches the handler as the same instance the sink
            // received.
            m_OnScriptErrorDelegate?.Invoke(pVal);
        }

        public void OnUserRefresh()
        {
            // OnUserRefresh, OnUserNewWindow, OnUserZoomChanged and OnUserRefreshCompletely carry
            // no data; a handler learns only that the event happened.
            m_OnUserRefreshDelegate?.Invoke();
        }

        public void OnUserNewWindow()
        {
            m_OnUserNewWindowDelegate?.Invoke();
        }

        public void OnUserZoomChanged()
        {
            m_OnUserZoomChangedDelegate?.Invoke();
        }

        public void OnUserRefreshCompletely()
        {
            m_OnUserRefreshCompletelyDelegate?.Invoke();
        }

        public void OnDocumentHelp(object pEvtObj)
        {
            // Every OnDocument method from here on passes its single object argument through
            // without casting or checking it, so a null pEvtObj reaches the handler as null.
            m_OnDocumentHelpDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentClick(object pEvtObj)
        {
            m_OnDocumentClickDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentDblclick(object pEvtObj)
        {
            m_OnDocumentDblclickDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentKeydown(object pEvtObj)
        {
            m_OnDocumentKeydownDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentKeyup(object pEvtObj)
        {
            m_OnDocumentKeyupDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentKeypress(object pEvtObj)
        {
            m_OnDocumentKeypressDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentMousedown(object pEvtObj)
        {
            m_OnDocumentMousedownDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentMousemove(object pEvtObj)
        {
            m_OnDocumentMousemoveDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentMouseup(object pEvtObj)
        {
            m_OnDocumentMouseupDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentMouseout(object pEvtObj)
        {
            m_OnDocumentMouseoutDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentMouseover(object pEvtObj)
        {
            m_OnDocumentMouseoverDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentReadystateChange(object pEvtObj)
        {
            // If a field holds a combined delegate, each handler in its invocation list runs in
            // order; here none can change what the caller sees, since pEvtObj is passed by value.
            m_OnDocumentReadystateChangeDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentBeforeUpdate(object pEvtObj)
        {
            m_OnDocumentBeforeUpdateDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentAfterUpdate(object pEvtObj)
        {
            m_OnDocumentAfterUpdateDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentRowExit(object pEvtObj)
        {
            m_OnDocumentRowExitDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentRowEnter(object pEvtObj)
        {
            m_OnDocumentRowEnterDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentDragStart(object pEvtObj)
        {
            m_OnDocumentDragStartDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentSelectStart(object pEvtObj)
        {
            m_OnDocumentSelectStartDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentErrorUpdate(object pEvtObj)
        {
            m_OnDocumentErrorUpdateDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentContextMenu(object pEvtObj)
        {
            // Nothing is returned to the caller, so a handler cannot report from here whether it
            // consumed the event.
            m_OnDocumentContextMenuDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentStop(object pEvtObj)
        {
            m_OnDocumentStopDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentRowsDelete(object pEvtObj)
        {
            m_OnDocumentRowsDeleteDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentRowsInserted(object pEvtObj)
        {
            m_OnDocumentRowsInsertedDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentCellChange(object pEvtObj)
        {
            m_OnDocumentCellChangeDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentPropertyChange(object pEvtObj)
        {
            m_OnDocumentPropertyChangeDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentDatasetChanged(object pEvtObj)
        {
            m_OnDocumentDatasetChangedDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentDataAvailable(object pEvtObj)
        {
            m_OnDocumentDataAvailableDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentDatasetComplete(object pEvtObj)
        {
            m_OnDocumentDatasetCompleteDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentBeforeEditFocus(object pEvtObj)
        {
            m_OnDocumentBeforeEditFocusDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentSelectionChange(object pEvtObj)
        {
            m_OnDocumentSelectionChangeDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentControlSelect(object pEvtObj)
        {
            m_OnDocumentControlSelectDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentMousewheel(object pEvtObj)
        {
            // A handler that does heavy work here delays the return of every call, because the
            // sink forwards each one synchronously.
            m_OnDocumentMousewheelDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentFocusIn(object pEvtObj)
        {
            m_OnDocumentFocusInDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentFocusOut(object pEvtObj)
        {
            m_OnDocumentFocusOutDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentActivate(object pEvtObj)
        {
            m_OnDocumentActivateDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentDeactivate(object pEvtObj)
        {
            m_OnDocumentDeactivateDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentBeforeActivate(object pEvtObj)
        {
            m_OnDocumentBeforeActivateDelegate?.Invoke(pEvtObj);
        }

        public void OnDocumentBeforeDeactivate(object pEvtObj)
        {
            // Last of the document events; it follows the same null check and pass-through as
            // every other method in this class.
            m_OnDocumentBeforeDeactivateDelegate?.Invoke(pEvtObj);
        }
    }
}
