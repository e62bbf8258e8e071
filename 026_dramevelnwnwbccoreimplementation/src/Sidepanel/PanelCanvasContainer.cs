/*
 * Links a side-panel session to the main canvas session through their EPCM objects and keeps the
 * panel's data context in step with the main canvas. CreateSessionContext builds a
 * SidePanelSession only while the host reports a main canvas session, then calls
 * UpdateMainCanvasRelatedData to point the panel EPCM at the main EPCM and to share the main data
 * context and the canvas script delegates. RefreshDataContext subscribes to the main EPCM's raised
 * events and sends a data-context update event tagged with a fresh refresh id. When the main side
 * raises update-finished with that same id, HandleUpdateFinished pushes the context as XML and
 * then the refresh id into the panel. DisposeSessionContext detaches the main EPCM and drops the
 * subscription before the base class disposes.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Linq;

using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.api.windowexternal;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.canvas.browser;
using dramevel.nw.nwbc.core.implementation.ui;
using dramevel.nw.nwbc.model.api.windowexternal.implementation;
using dramevel.nw.nwbc.httpruntime.session;
using dramevel.nw.nwbc.httpruntime.windowexternal.implementation;
using dramevel.nw.nwbc.httpruntime.windowexternal;

namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
    /// <summary>
    /// Side-panel container whose session borrows its EPCM link, data context and script callbacks
    /// from the main canvas session supplied by the host.
    /// </summary>
    public class PanelCanvasContainer : SimpleCanvasContainer
    {
        /// <summary>
        /// Dereferenced without a null check by MainCanvasSession, so Host must be set before any
        /// session method runs.
        /// </summary>
        private IPanelCanvasContainerHost _host;

        public IPanelCanvasContainerHost Host
        {
            set { _host = value; }
        }

        /// <summary>
        /// Registers this instance in the SidePanelModel cache for the given model; the public
        /// constructor does not.
        /// </summary>
        internal PanelCanvasContainer(SidePanelModel model)
        {
            SidePanelModel.CachePanelContainer(model, this);
        }

        public PanelCanvasContainer()
        {
        }

        /// <summary>
        /// Null when the host has no main canvas session info; every caller treats null as "no main
        /// canvas" and returns early.
        /// </summary>
        private Session MainCanvasSession
        {
            get { return ((_host.MainCanvasSessionInfo != null) ? _host.MainCanvasSessionInfo.Session : null); }
        }

        /// <summary>
        /// Overridden as a no-op, so navigating inside this container runs no side-panel check.
        /// </summary>
        protected internal override void CheckForSidePanel(Node node)
        {
            return;
        }

        /// <summary>
        /// The main EPCM this container is currently subscribed to, or null when no subscription is
        /// active.
        /// </summary>
        private EpcmApi _lastMainEpcm;
        /// <summary>
        /// Without a main canvas session nothing is created and _sessionInfo is left as it was. The
        /// session is assigned before UpdateMainCanvasRelatedData because that method reads it back
        /// from _sessionInfo.
        /// </summary>
        public override void CreateSessionContext(Node sidepanelApp, SessionId callingSessionId, string url)
        {
            using (new Footprint())
            {
                if (this.MainCanvasSession != null)
                {
                    SidepanelEpcmApi epcm = new SidepanelEpcmApi(EpcmApi.Features.GetSet, new ScriptExecutor(ScriptExecutor));
                    ILShapeApi lshapeApi = new SidepanelLShapeApi();
                    _sessionInfo.Session = new SidePanelSession(sidepanelApp, epcm, lshapeApi);
                    UpdateMainCanvasRelatedData();
                    _sessionInfo.StartupInfo.StartURL = url;
                    _sessionInfo.StartupInfo.Node = sidepanelApp;
                }
            }
        }

        /// <summary>
        /// Order matters: the browser's window external is released first, then the panel EPCM is
        /// cut from the main EPCM, and the event subscription is removed before the base class
        /// disposes the context.
        /// </summary>
        public override void DisposeSessionContext(bool suspend)
        {
            using (new Footprint())
            {
                ISapBrowserCanvas browserCanvas = _canvas as ISapBrowserCanvas;
                if (browserCanvas != null)
                {
                    browserCanvas.ReleaseWindowExternal();
                }
                SidePanelSession session = _sessionInfo.Session as SidePanelSession;
                if (session != null)
                {
                    if (session.WindowExternal != null)
                    {
                        SidepanelEpcmApi epcm = session.WindowExternal.epcm as SidepanelEpcmApi;
                        if (epcm != null)
                        {
                            epcm.SetMainEpcm(null);
                        }
                    }
                }

                UnsubscribeMainEpcmEventFilter();

                base.DisposeSessionContext(suspend);
            }
        }

        /// <summary>
        /// Returns early when there is no panel session or window external. If the main session is
        /// not a SapSession, the panel EPCM is given a null main EPCM. The data context installed
        /// here is the main session's own, so the panel and main canvas share one context object.
        /// </summary>
        public void UpdateMainCanvasRelatedData()
        {
            SidePanelSession session = (_sessionInfo.Session as SidePanelSession);
            if (session == null) { return; }
            if (session.WindowExternal == null) { return; }
            SidepanelEpcmApi epcm = session.WindowExternal.epcm as SidepanelEpcmApi;
            if ((epcm != null) && (this.MainCanvasSession != null))
            {
                IEpcmApi JustForEpcm = null;
                SapSession MainCanvasSapSession = this.MainCanvasSession as SapSession;
                if (MainCanvasSapSession != null)
                {
                    JustForEpcm = MainCanvasSapSession.WindowExternal.epcm;
                }
                epcm.SetMainEpcm(JustForEpcm as EpcmApi);
                _sessionInfo.Session.SetScriptExecutor(new ScriptExecutor(ScriptExecutor));
                _sessionInfo.Session.SetScriptHandler(new ScriptHandler(ScriptHandler));
                // Data-context callbacks for the panel go through DataCtxScriptExecutor, which
                // checks the recipient before running script.
                _sessionInfo.Session.SetDataContext(this.MainCanvasSession.DataContextInternal, new CallbackExecutor(DataCtxScriptExecutor));
            }

            // Runs on every call, so any refresh still waiting for update-finished is dropped
            // until RefreshDataContext subscribes again.
            this.UnsubscribeMainEpcmEventFilter();
        }

        /// <summary>
        /// Tells the panel page whether it is disconnected. Unlike UpdateMainCanvasRelatedData,
        /// this does not check WindowExternal for null.
        /// </summary>
        public void OnSidepanelConnectDisconnectChanged(bool disconnected)
        {
            SidePanelSession session = (_sessionInfo.Session as SidePanelSession);
            if (session == null) { return; }
            SidepanelEpcmApi epcm = session.WindowExternal.epcm as SidepanelEpcmApi;
            if ((epcm != null) && (this.MainCanvasSession != null))
            {
                Object ret = null;
                epcm.RaiseEventInSidepanel(
                    SidepanelEvtNamespace,
                    SidepanelDisconnectedXmlEventName,
                    disconnected,
                    ref ret);
            }
        }

        private Object ScriptExecutor(Object callbackObj, string callbackMethod, Object[] args)
        {
            return _canvas.ExecScript(callbackObj, callbackMethod, args);
        }

        private Object ScriptHandler()
        {
            return _canvas.GetScriptObject();
        }

        // make sure to be on the right session
        // if not, cancel
        private void DataCtxScriptExecutor(Object callbackObj, string callbackMethod, Author expectedRecipient)
        {
            if (_sessionInfo.Session != null && _sessionInfo.Session.Node != null)
            {
                Author author = Author.ForSidepanel(_sessionInfo.Session.Node);
                // The author is rebuilt from the panel's current node. If the panel has moved to
                // another node since the callback was queued, the two differ and the script is
                // skipped.
                if (author == expectedRecipient)
                {
                    _canvas.ExecScript(callbackObj, callbackMethod, null);
                }
                else 
                {
                    Log.Warn("Skipped DataCtxScriptExecutor. Author has changed in the meanwhile.\r\n         Current=", author, "\r\nExpectedRecipent=", expectedRecipient);
                }
            }
            else
            {
                Log.Error("Unexpected: no session or current node");
            }

        }

        /// <summary>
        /// Shows the panel title when the data context is a SidePanelModel, otherwise the base
        /// text.
        /// </summary>
        public override string ToString()
        {
            if (DataContext != null && DataContext is SidePanelModel)
            {
                return ((SidePanelModel)DataContext).Title;
            }
            else
            {
                return base.ToString();
            }
        }

        /// <summary>
        /// Unsubscribes first, so repeated refreshes leave at most one handler attached. Nothing is
        /// subscribed when the main session is not a SapSession or its EPCM is not a MainEpcmApi.
        /// </summary>
        private void SubscribeMainEpcmEventFilter()
        {
            using (new Footprint())
            {
                UnsubscribeMainEpcmEventFilter();
                if (this.MainCanvasSession is SapSession)
                {
                    _lastMainEpcm =
                        (this.MainCanvasSession as SapSession).WindowExternal.epcm as MainEpcmApi;
                    if (_lastMainEpcm != null)
                    {
                        (_lastMainEpcm as MainEpcmApi).RaiseEventListener +=
                             this.OnMainEpcmRaiseEventListener;
                    }
                }
            }
        }

        /// <summary>
        /// Clears _lastMainEpcm after detaching, which makes a second call a no-op.
        /// </summary>
        private void UnsubscribeMainEpcmEventFilter()
        {
            if (_lastMainEpcm == null)
            {
                return;
            }
            using (new Footprint())
            {
                if (_lastMainEpcm is MainEpcmApi)
                {
                    (_lastMainEpcm as MainEpcmApi).RaiseEventListener -=
                         this.OnMainEpcmRaiseEventListener;
                    _lastMainEpcm = null;
                }
            }
        }




        /// <summary>
        /// Returns without raising anything when there is no panel session, data context, panel
        /// EPCM or main canvas session. The subscription is made before the event is raised so that
        /// the finished event cannot be missed.
        /// </summary>
        public void RefreshDataContext()
        {
            using (new Footprint())
            {
                SidePanelSession sidepanelSession = (_sessionInfo.Session as SidePanelSession);
                if (sidepanelSession == null) { return; }
                if (((Session)sidepanelSession).DataContextInternal == null) { return; }

                SidepanelEpcmApi sidepanelEpcm = sidepanelSession.WindowExternal.epcm as SidepanelEpcmApi;
                if (sidepanelEpcm == null) { return; }
                if (this.MainCanvasSession == null) { return; }
                this.SubscribeMainEpcmEventFilter();
                Object JustForRetParam = null;
                // Post-increment on the shared counter: if it holds 5, this id is "Refresh#5" and
                // the counter becomes 6.
                _lastRefreshId = "Refresh#" + _refreshCounter++;
                ((EpcmApi)sidepanelEpcm).raiseEvent(  //call public method EPCM.raiseEvent() as if coming from script API
                   DataContextEvtNamespace,
                   DataContextUpdateEventName,
                   _lastRefreshId,
                   null,
                   /*defaultProcessed*/false,
                   ref JustForRetParam);
            }
        }

        /// <summary>
        /// Ignores every event except update-finished in the data-context namespace.
        /// </summary>
        private void OnMainEpcmRaiseEventListener(string nameSpace, string name, Object parameters, ref Object pReturnResult)
        {
            if (nameSpace == DataContextEvtNamespace && name == DataContextUpdateFinishedEventName)
            {
                HandleUpdateFinished(parameters);
            }
        }

        /// <summary>
        /// Static, so ids are unique across all panel containers in the process and not just within
        /// this one.
        /// </summary>
        private static int _refreshCounter = 0;
        /// <summary>
        /// Only the most recent refresh id is accepted by HandleUpdateFinished.
        /// </summary>
        private string _lastRefreshId = null;

        /// <summary>
        /// Stale results are dropped: after "Refresh#3" and then "Refresh#4", a finished event
        /// carrying "Refresh#3" is only logged. The same guards as RefreshDataContext are rechecked
        /// because the session may have changed while waiting.
        /// </summary>
        private void HandleUpdateFinished(object parameters)
        {
            using (new Footprint(null, DataContextEvtNamespace + "::" + DataContextUpdateFinishedEventName))
            {
                string refreshId = parameters as String;
                if (refreshId != _lastRefreshId)
                {
                    Log.Debug("Wrong refeshId: _lastRefreshId=" + _lastRefreshId + ", refreshId=" + refreshId);
                    return;
                }
                SidePanelSession sidepanelSession = (_sessionInfo.Session as SidePanelSession);
                if (sidepanelSession == null) { return; }
                if (((Session)sidepanelSession).DataContextInternal == null) { return; }
                SidepanelEpcmApi sidepanelEpcm = sidepanelSession.WindowExternal.epcm as SidepanelEpcmApi;
                if (sidepanelEpcm == null) { return; }
                if (this.MainCanvasSession == null) { return; }

                IDataContextInternal ctx = ((Session)sidepanelSession).DataContextInternal;
                Object JustForRetParam = null;
                // Serialised with the panel node's canvas as the author.
                String xml = ctx.ToXml(Author.ForCanvas(_sessionInfo.Session.Node));
                sidepanelEpcm.RaiseEventInSidepanel(
                    DataContextEvtNamespace,
                    DataContextChangedWithXmlEventName,
                    xml,
                    ref JustForRetParam);
                // Raised after the XML event, so the panel receives the new data before the
                // refresh notice carrying the id.
                sidepanelEpcm.RaiseEventInSidepanel(
                    SidepanelEvtNamespace,
                    SidepanelRefreshEventName,
                    refreshId,
                    ref JustForRetParam);

            }
        }
    }
}
