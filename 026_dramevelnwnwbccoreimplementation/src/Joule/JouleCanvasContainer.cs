/*
 * Hosts a side-panel browser canvas whose session is linked to the main canvas session's epcm and
 * data context. CreateSessionContext builds a JouleSession with its own JouleEpcmApi and L-shape
 * API, then UpdateMainCanvasRelatedData links that epcm to the main epcm and gives the session its
 * script executors and the main data context. RefreshDataContext tags each refresh with a
 * counter-based id, subscribes to events raised through the main epcm, and raises the update
 * event. When the finished event with the matching id arrives, HandleUpdateFinished sends the data
 * context XML and a refresh event into the panel window. DisposeSessionContext undoes these links,
 * and the public commands queue script calls on the UI thread.
 */
using System;
using System.Threading.Tasks;
using System.Windows;
using dramevel.nw.nwbc.browser.external;
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.canvas.browser;
using dramevel.nw.nwbc.core.implementation.Sidepanel;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.model.api.windowexternal;
using dramevel.nw.nwbc.model.api.windowexternal.implementation;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.runtime;
using dramevel.nw.nwbc.httpruntime.windowexternal.implementation;
using dramevel.nw.nwbc.nwbcruntime.session;
using dramevel.nw.nwbc.nwbcruntime.windowexternal;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util.trace;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.Joule
{
    /// <summary>
    /// The model comes from the constructor or, with the parameterless constructor, from
    /// DataContext on Loaded; either way this container is registered for it in JouleModel's static
    /// cache.
    /// </summary>
    internal class JouleCanvasContainer : SimpleCanvasContainer
    {
        private IPanelCanvasContainerHost _host;
        private dramevel.nw.nwbc.core.implementation.Joule.JouleModel _model;
        /// <summary>
        /// The main epcm that OnMainEpcmRaiseEventListener is currently attached to; null while
        /// nothing is subscribed.
        /// </summary>
        private EpcmApi _lastMainEpcm;
        /// <summary>
        /// Id of the newest refresh; finished events that carry any other id are ignored.
        /// </summary>
        private string _lastRefreshId;
        /// <summary>
        /// Static, so ids stay distinct across all containers: "Refresh#0", "Refresh#1", and so on.
        /// </summary>
        private static int _refreshCounter;

        public JouleCanvasContainer(JouleModel model)
        {
            _model = model;
            _instanceNumber = ++__instanceCount;
            // Replaces any container cached earlier for the same model and raises the model's
            // CacheCounter by one.
            JouleModel.CacheJouleContainer(model, this);
        }

        private void JouleCanvasContainer_Loaded(object sender, RoutedEventArgs e)
        {
            // The cast expects DataContext to hold a JouleModel; assigning through Model also
            // registers the cache entry.
            Model = (JouleModel)DataContext;
        }

        public JouleCanvasContainer() : base()
        {
            _instanceNumber = ++__instanceCount;
            Loaded += new RoutedEventHandler(JouleCanvasContainer_Loaded);
        }

        public JouleModel Model
        {
            get
            {
                return _model;
            }
            set
            {
                JouleModel jouleModel = value;
                _model = jouleModel;
                // Each assignment raises CacheCounter again, so the entry survives until the same
                // number of RemoveCachedJouleCanvasContainer calls.
                JouleModel.CacheJouleContainer(_model, this);
            }
        }

        public dramevel.nw.nwbc.core.implementation.Sidepanel.IPanelCanvasContainerHost Host
        {
            set
            {
                // Must be set before MainCanvasSession is read, because that getter dereferences
                // _host directly.
                _host = value;
            }
        }

        internal Session MainCanvasSession
        {
            get
            {
                // Null when the host has no main session info or that info has no session.
                return _host.MainCanvasSessionInfo?.Session;
            }
        }

        private static int __instanceCount;

        private int _instanceNumber;

        protected internal override void CheckForSidePanel(Node node)
        {
            // Empty override: this container never checks its nodes for a side panel.
            return;
        }

        private object ScriptExecutor(object callbackObj, string callbackMethod, object[] args)
        {
            // Passed as a delegate, so it runs the script in whichever canvas is current when the
            // call happens, not when the delegate was made.
            return CurrentCanvasDescriptor.Canvas.ExecScript(callbackObj, callbackMethod, args);
        }

        public override void CreateSessionContext(Node jouleNode, SessionId callingSessionId, string url)
        {
            using (new Footprint())
            {
                // Without a main session, no session is created and the session info is left
                // unchanged.
                if (MainCanvasSession != null)
                {
                    JouleEpcmApi epcmApi = new(EpcmApi.Features.DEFAULT, new ScriptExecutor(ScriptExecutor));
                    ILShapeApi lShapeApi = new dramevel.nw.nwbc.nwbcruntime.windowexternal.JouleLShapeApi();
                    ISessionInfo iSessionInfo = CurrentCanvasDescriptor.SessionInfo;
                    iSessionInfo.Session = new JouleSession(jouleNode, epcmApi, lShapeApi);
                    // Must follow the assignment above, because it reads the session back from the
                    // descriptor and returns early unless it is a JouleSession.
                    UpdateMainCanvasRelatedData();
                    iSessionInfo.StartupInfo.StartURL = url;
                    iSessionInfo.StartupInfo.Node = jouleNode;
                }
            }
        }

        public override void DisposeSessionContext(bool suspend, CanvasDescriptorObject cbo)
        {
            using (new Footprint())
            {
                ((cbo.Canvas as ISapBrowserCanvas))?.ReleaseWindowExternal();
                ((cbo.SessionInfo.Session as JouleSession)?.WindowExternal?.epcm as JouleEpcmApi)?.SetMainEpcm(null);
                // Any pending refresh subscription is dropped before the base class disposes the
                // canvas.
                UnsubscribeMainEpcmEventFilter();
                base.DisposeSessionContext(suspend, cbo);
            }
        }

        private void UnsubscribeMainEpcmEventFilter()
        {
            // Nothing to detach when no refresh is waiting.
            if (_lastMainEpcm == null)
            {
                return;
            }
            using (new Footprint())
            {
                if (_lastMainEpcm is MainEpcmApi)
                {
                    (_lastMainEpcm as MainEpcmApi).RaiseEventListener -= OnMainEpcmRaiseEventListener;
                    // The field is cleared only after the handler is detached, so a later
                    // Subscribe starts from a clean state.
                    _lastMainEpcm = null;
                }
            }
        }

        private void SubscribeMainEpcmEventFilter()
        {
            using (new Footprint())
            {
                // Detaching first keeps repeated refreshes from stacking several handlers on the
                // main epcm.
                UnsubscribeMainEpcmEventFilter();
                if (MainCanvasSession is SapSession)
                {
                    // Becomes null when the main epcm is not a MainEpcmApi; in that case nothing
                    // is subscribed.
                    _lastMainEpcm = (MainCanvasSession as SapSession).WindowExternal.epcm as MainEpcmApi;
                    if (_lastMainEpcm != null)
                    {
                        (_lastMainEpcm as MainEpcmApi).RaiseEventListener += OnMainEpcmRaiseEventListener;
                    }
                }
            }
        }

        /// <summary>
        /// Receives every event raised through the main epcm, but reacts only to the data-context
        /// update-finished event.
        /// </summary>
        private void OnMainEpcmRaiseEventListener(string nameSpace, string name, object parameters, ref object pReturnResult)
        {
            if (nameSpace == DataContextEvtNamespace && name == DataContextUpdateFinishedEventName)
            {
                // The handler removes itself on the finished event of the latest refresh, so each
                // refresh reacts to one finished event at most.
                if (parameters as string == _lastRefreshId)
                {
                    UnsubscribeMainEpcmEventFilter();
                }
                // The work is moved onto the UI thread. HandleUpdateFinished compares the id
                // again, so finished events from older refreshes that reach it are dropped there.
                dramevel.nw.nwbc.uiutil.api.UI.Thread.RunOrBeginRun(new dramevel.nw.nwbc.uiutil.api.Task((_TaskState, _args) => { HandleUpdateFinished(parameters); }));
            }
        }

        private object ScriptHandler()
        {
            // Given to the session as its script handler; returns the script object of the current
            // canvas.
            return CurrentCanvasDescriptor.Canvas.GetScriptObject();
        }

        private async System.Threading.Tasks.Task HandleUpdateFinished(object parameters)
        {
            using (new Footprint(null, DataContextEvtNamespace, "::", DataContextUpdateFinishedEventName))
            {
                string refreshId = parameters as string;
                // Example: with _lastRefreshId "Refresh#3", a late event carrying "Refresh#2" is
                // logged and skipped.
                if (refreshId != _lastRefreshId)
                {
                    Log.Debug("Wrong refeshId: _lastRefreshId=", _lastRefreshId, ", refreshId=", refreshId);
                    return;
                }
                ISessionInfo ci = CurrentCanvasDescriptor.SessionInfo;
                JouleSession session = ci.Session as JouleSession;
                if (session != null && session.DataContextInternal != null)
                {
                    JouleEpcmApi jouleEpcm = session.WindowExternal.epcm as JouleEpcmApi;
                    if (jouleEpcm != null && MainCanvasSession != null)
                    {
                        // send data context to joule app
                        IDataContextInternal dci = session.DataContextInternal;
                        // The XML is built only when the finished event arrives, so it holds the
                        // context as it stands after the main canvas update.
                        string dciXml = dci.ToXml(Author.ForCanvas(ci.Session.Node)); // refresh uses current context
                        // Awaiting each call keeps the order: the new data context reaches the
                        // panel window before the refresh event that carries the id.
                        await jouleEpcm.RaiseEventInJouleWindow(DataContextEvtNamespace, DataContextChangedWithXmlEventName, dciXml, null);
                        await jouleEpcm.RaiseEventInJouleWindow(JouleEvtNamespace, "refresh", refreshId, null);
                    }
                }
            }
        }



        /// <summary>
        /// Links the panel session to the main session: it sets the panel epcm's main epcm,
        /// installs the script executor and handler, and passes the main data context together with
        /// DataCtxScriptExecutor.
        /// </summary>
        public void UpdateMainCanvasRelatedData()
        {
            ISessionInfo ci = CurrentCanvasDescriptor.SessionInfo;
            JouleSession session = ci.Session as JouleSession;
            if (session == null)
            {
                return;
            }
            // These early returns leave the epcm link and the data context as they were.
            if (session.WindowExternal == null)
            {
                return;
            }
            JouleEpcmApi jouleEpcm = session.WindowExternal.epcm as JouleEpcmApi;
            if (jouleEpcm != null && MainCanvasSession != null)
            {
                IEpcmApi epcmApi = null;
                SapSession mainSapSession = MainCanvasSession as SapSession;
                if (mainSapSession != null) {
                    // For a main session of any other type, epcmApi stays null, so
                    // SetMainEpcm(null) clears the link.
                    epcmApi = mainSapSession.WindowExternal.epcm;
                }    
                
                jouleEpcm.SetMainEpcm(epcmApi as EpcmApi);
                ci.Session.SetScriptExecutor(ScriptExecutor);
                ci.Session.SetScriptHandler(ScriptHandler);
                ci.Session.SetDataContext(MainCanvasSession.DataContextInternal, DataCtxScriptExecutor);
            }
            // A pending refresh subscription is dropped in every case, including when no link was
            // made.
            UnsubscribeMainEpcmEventFilter();
        }

        /// <summary>
        /// Callback for data-context changes. It runs the script in the current canvas only if the
        /// session's node still belongs to the recipient that was expected when the callback was
        /// queued.
        /// </summary>
        private void DataCtxScriptExecutor(object callbackObj, string callbackMethod, Author expectedRecipient)
        {
            ISessionInfo sessionInfo = CurrentCanvasDescriptor.SessionInfo;

            if (sessionInfo.Session is{} && sessionInfo.Session.Node != null)
            {
                // call apply only if joule node is still active
                Author currentAuthor = Author.ForJoule(sessionInfo.Session.Node);
                // If the panel has moved to another node in the meantime, the authors differ and
                // the callback is skipped with a warning.
                if (currentAuthor == expectedRecipient)
                {
                    CurrentCanvasDescriptor.Canvas.ExecScript(callbackObj, callbackMethod, null);
                }
                else
                {
                    Log.Warn("Skipped DataCtxScriptExecutor. Author has changed in the meanwhile.\r\n         Current=", currentAuthor, "\r\nExpectedRecipent=", expectedRecipient);
                }
            }
            else
            {
                Log.Error("Unexpected: no session or current node");
            }
        }

        /// <summary>
        /// Starts a data-context refresh. The finished event later comes back through
        /// OnMainEpcmRaiseEventListener, or it is simulated locally when the main session has no
        /// epcm to raise it.
        /// </summary>
        public void RefreshDataContext()
        {
            using (new Footprint())
            {
                JouleSession session = CurrentCanvasDescriptor.SessionInfo.Session as JouleSession;
                // Without a session or a data context, nothing happens and no refresh id is used
                // up.
                if (session == null || session.DataContextInternal == null)
                {
                    return;
                }

                JouleEpcmApi jouleEpcm = session.WindowExternal.epcm as JouleEpcmApi;
                if (jouleEpcm != null && MainCanvasSession != null)
                {
                    // The subscription is made before the event is raised, so the finished event
                    // cannot arrive before the handler is attached.
                    SubscribeMainEpcmEventFilter();
                    object retval = null;
                    // The counter is read and then incremented, so the first refresh gets
                    // "Refresh#0".
                    _lastRefreshId = "Refresh#" + _refreshCounter++;
                    // When the main session is not a SapSession, or its epcm is null, no finished
                    // event can arrive. Completion is then run directly on the UI thread.
                    if (MainCanvasSession is SapSession && (MainCanvasSession as SapSession).WindowExternal.epcm == null
                        || MainCanvasSession is not SapSession)
                    {
                        dramevel.nw.nwbc.uiutil.api.UI.Thread.RunOrBeginRun(new dramevel.nw.nwbc.uiutil.api.Task((_taskState, _args) =>
                        {
                            // Passes the current id, so the check in HandleUpdateFinished succeeds
                            // unless another refresh has replaced the id before the task runs.
                            HandleUpdateFinished(_lastRefreshId);
                            UnsubscribeMainEpcmEventFilter();
                        }));
                        return;
                    }
                    // The id goes out as the event parameter, and OnMainEpcmRaiseEventListener
                    // matches finished events against it.
                    jouleEpcm.raiseEvent(DataContextEvtNamespace, DataContextUpdateEventName, _lastRefreshId, null, false, ref retval);
                }
            }
        }

        public void ToggleNavigationPanel() {
            using (new Footprint())
            {
                // BeginRun queues the script on the UI thread and returns before it runs.
                UI.Thread.BeginRun(new dramevel.nw.nwbc.uiutil.api.Task((a, b) => {
                    this.Canvas.ExecScript("window.sap.das.webclient.toggleNavigationPanel();");
                }));
            }
        }

        public override string ToString()
        {
            string label = "JouleContainer";
            // Gives "[JouleContainer] " followed by the descriptor's current type and session
            // info, separated by a colon.
            return string.Format("[{0}] {1}: {2}", label, CurrentCanvasDescriptor.CurrentType, CurrentCanvasDescriptor.SessionInfo);
        }

        public void ToggleDebugPanel() {
            using (new Footprint())
            {
                UI.Thread.BeginRun(new dramevel.nw.nwbc.uiutil.api.Task((a, b) => {
                    this.Canvas.ExecScript("window.sap.das.webclient.toggleDebug();");
                }));
            }
        }
        public void NavigateBack() {
            using (new Footprint())
            {
                UI.Thread.BeginRun(new dramevel.nw.nwbc.uiutil.api.Task((a, b) => {
                    this.Canvas.ExecScript("window.sap.das.webclient.navBack();");
                }));
            }
        }

        public void RenameConversation(String newTitle, String conversationId) {
            using (new Footprint())
            {
                UI.Thread.BeginRun(new dramevel.nw.nwbc.uiutil.api.Task((a, b) => {
                    // Both values are escaped so that quotes or line breaks cannot end the
                    // single-quoted script literals.
                    this.Canvas.ExecScript("window.sap.das.webclient.renameConversation('" + EscapeScriptString(newTitle) + "', '" + EscapeScriptString(conversationId) + "');");
                }));
            }
        }

        public void DeleteConversation()
        {
            UI.Thread.BeginRun(new dramevel.nw.nwbc.uiutil.api.Task((a, b) => {
                String deleteText = Translation.Get(NwbcTextID.SH_DELETE_BUTTON);
                String cancelText = Translation.Get(NwbcTextID.SH_CANCEL_BUTTON);
                // The dialog result is the text of the chosen button and is compared with
                // deleteText, so both button labels come from the same translations.
                String ret = MessageDialog.Show(new MessageDialog.Form(
                    Translation.Get(NwbcTextID.SH_CONFIRM_DELETE_CONVERSATION_TITLE),
                    Translation.Get(NwbcTextID.SH_CONFIRM_DELETE_CONVERSATION_QUESTION, _model.ConversationTitle),
                    MessageDialogCanvas.Icon.Warning,
                    deleteText,
                    [deleteText, cancelText]
                ));

                // Cancel, or any other result, deletes nothing.
                if (ret == deleteText)
                {
                    // Uses the model's conversation id as it is when the queued task runs.
                    String script = "window.sap.das.webclient.deleteConversation('" + EscapeScriptString(_model.ConversationId) + "');";
                    this.Canvas.ExecScript(script);
                }
            }));
        }

        public void NewConversation()
        {
            UI.Thread.BeginRun(new dramevel.nw.nwbc.uiutil.api.Task((a, b) => {
                this.Canvas.ExecScript("window.sap.das.webclient.newConversation();");
            }));
        }

        private static string EscapeScriptString(string value)
        {
            if (value == null)
            {
                return string.Empty;
            }
            // Backslashes are doubled first, so the backslashes added by the later escapes are not
            // doubled again. Example: a\b'c becomes a\\b\'c.
            return value.Replace("\\", "\\\\").Replace("'", "\\'").Replace("\r", "\\r").Replace("\n", "\\n");
        }
    }
}
