/*
 * Of the session events, only the end of a request does any work. It updates the shell window's
 * status bar, reads the session's current program and screen number, and starts a background task.
 * That task passes them to SAPGUITagService.PublishScreenFields along with a callback that
 * extracts the screen's field data for the given tags. The results go into the canvas session's
 * data context.
 */
using System;
using System.Threading.Tasks;
using dramevel.nw.nwbc.core.implementation.sapgui;
using dramevel.nw.nwbc.core.implementation.tag;
using dramevel.nw.nwbc.pipelib.NamedPipes.Utils;
using dramevel.nw.nwbc.runtime.implementation.datacontext.core;
using dramevel.nw.nwbc.sapgui_com.api;

namespace dramevel.nw.nwbc.core.implementation.canvas.sapgui
{
    /// <summary>
    /// The canvas listens to its GUI session: when a request ended (the session shows a screen), the tagged fields of
    /// the screen go into the canvas's data context (in the background, as the tags may be downloaded first).
    /// </summary>
    internal partial class SapGuiCanvas : ISessionListener
    {
        /// <summary>
        /// The status bar is updated before the checks below, so it refreshes even when no field
        /// data gets published.
        /// </summary>
        public void OnEventRequestEnded(string sessionId, ISapguiEvent msg)
        {
            (_canvasContainer.ParentWindow as ui.windows.ShellWindow)?.TabbedContainer?.UpdateStatusBar();
            var session = _session as SapguiSession;
            var dataContext = _canvasContainer.SessionInfo?.Session?.DataContextInternal as DataContextInternal;
            var connection = _canvasContainer.SessionInfo?.Session?.Node?.Connection;
            // Publishing needs both a SapguiSession and a DataContextInternal; the connection may
            // be null and is passed on as it is.
            if (session == null || dataContext == null)
            {
                return;
            }

            // Program, screen number and frame handle are read here and captured as values, so the
            // task works on the screen that ended this request even if the session moves on.
            string program = session.CurrentProgram;
            int screenNumber = session.CurrentScreenNo;
            IntPtr mainFrame = MainFrameHandle;
            // The task is not awaited, so the event handler returns at once.
            Task.Run(() => SAPGUITagService.PublishScreenFields(program, screenNumber, connection, tags =>
            {
                SapGuiController.ExtractDynproData(sessionId, mainFrame, tags, out SapguiEnvironment.ExtractedFieldDataList data);
                return data;
            }, dataContext));
        }

        /// <summary>
        /// The other session events need no action from this canvas.
        /// </summary>
        public void OnEventSessionCreated(string sessionId, ISapguiEvent msg, IntPtr hWndMainFrame) { }

        public void OnEventSessionCreatedFailed(string sessionId, ISapguiEvent msg, IntPtr hWndMainFrame, HRESULT.T hr) { }

        public void OnEventSessionDestroyed(string sessionId, HRESULT.T hr) { }

        public void OnEventRequestStarted(string sessionId, ISapguiEvent msg) { }

        public void OnEventSubscribedHotkeyPressed(string sessionId, ISapguiEvent msg) { }

        public void OnEventTabOut(string sessionId, ISapguiEvent msg) { }

        public void OnEventModalDeActivated(string sessionId, ISapguiEvent msg) { }

        public void OnEventFKeySent(string sessionId, ISapguiEvent msg) { }

        public void OnEventInvokeLSAPI(string sessionId, ISapguiEvent msg) { }

        public void OnEventInvokeLSAPI_Answer(ISapguiEvent @event, ref EncodedParameterMap map) { }

        public void OnEventSetForegroundWindow(string sessionId, ISapguiEvent msg) { }

        public void OnEventUpdateSessionMessage(string sessionId, ISapguiEvent msg) { }

        public void OnEventScriptingStateChanged(string sessionId, ISapguiEvent msg) { }

        public void OnEventNewBackendSessionReceived(string sessionId, ISapguiEvent msg) { }

        public void OnShutdown(string sessionId, string reason) { }
    }
}
