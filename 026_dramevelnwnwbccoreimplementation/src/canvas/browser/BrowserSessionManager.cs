/*
 * Tracks browser sessions by id and lets shutdown code check or wait until every tracked browser
 * reaches the Complete ready state. It also empties file-download containers that were marked for
 * disposal. The session methods expect the UI thread and share one dictionary without locking.
 * Waiting is done by a nested helper: it subscribes to DocumentComplete, has the UI thread
 * navigate to about:blank through a task, then idles until that task has run and a completed
 * document has been seen. A static map of marked containers is shared by the manager and
 * MouldyFileDownloadContainer, and marking a container first empties the ones marked under other
 * ids.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.browser.events;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.plugin_api;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using Ambits = dramevel.nw.nwbc.util.trace.Ambits;
using Logger = dramevel.nw.nwbc.util.trace.Log;

namespace dramevel.nw.nwbc.core.implementation.canvas.browser
{
    /// <summary>
    /// Browser session manager that maintains the state of a single browser session.
    /// </summary>
    public class BrowserSessionManager
    {
        /// <summary>
        /// Shared singleton; the constructor is private, so all callers work on this one instance
        /// and its one session dictionary.
        /// </summary>
        public static BrowserSessionManager Instance = new BrowserSessionManager();

        private const string BSM_TRACE_TOKEN = "\n== BrowserSessionManager ==";
        private bool _finalClose;
        /// <summary>
        /// Keyed by browser id, one session per id; a plain Dictionary with no locking, so access
        /// relies on the UI-thread checks in the methods.
        /// </summary>
        private readonly Dictionary<string, BrowserSession> _browserSessions;

        private BrowserSessionManager()
        {
            _browserSessions = new Dictionary<string, BrowserSession>();
        }

        /// <summary>
        /// Add new browser session for specified id
        /// </summary>
        /// <param name="browser"></param>
        /// <param name="id"></param>
        public void AddBrowserSession(SapBrowser browser, string id)
        {
            using (new Footprint<Ambits.Browser>(null, "ID=", id, BSM_TRACE_TOKEN))
            {
                CoreUiUtil.AssureUiThread();
                // Dictionary.Add throws ArgumentException if the id is already registered and
                // ArgumentNullException for a null id, so each id must be removed before it can be
                // added again.
                _browserSessions.Add(id, new BrowserSession(browser, false));
            }
        }

        /// <summary>
        /// Remove browser identified by specified id
        /// </summary>
        /// <param name="id"></param>
        public void RemoveBrowserSession(string id)
        {
            using (new Footprint<Ambits.Browser>(null, "ID=", id, BSM_TRACE_TOKEN))
            {
                // Here a call from another thread is only logged, and the removal still goes
                // ahead.
                if (!UI.Thread.IsSameThread())
                {
                    Log.Warn("Method called from unexpected thread: ", System.Threading.Thread.CurrentThread.Name);
                }

                // A null id or an id that is not registered is ignored without error.
                if (id != null && _browserSessions.ContainsKey(id))
                {
                    _browserSessions.Remove(id);
                }
            }
        }

        /// <summary>
        /// Sets IsInterceptor property of specified browser 
        /// </summary>
        /// <param name="id"></param>
        /// <param name="isInterceptorWnd"></param>
        public void SetInterceptorWnd(string id, bool isInterceptorWnd)
        {
            using (new Footprint<Ambits.Browser>(null, "ID=", id, BSM_TRACE_TOKEN))
            {
                CoreUiUtil.AssureUiThread();
                // An unknown id makes the indexer throw KeyNotFoundException before the null check
                // is reached, so the id must have been added first.
                BrowserSession session = _browserSessions[id];
                if (session != null)
                {
                    session.IsInterceptor = isInterceptorWnd;
                    Log.Verbose("SetInterceptorWnd: " + session);
                }
            }
        }

        /// <summary>
        /// Sets to true when NWBC plugin is stopping
        /// </summary>
        public bool FinalClose
        {
            get { return _finalClose; }
            set { _finalClose = value; }
        }

        /// <summary>
        /// Forwards to the static container map, emptying every container marked so far and
        /// clearing the map.
        /// </summary>
        public void CleanMouldyFileDownloadContainer()
        {
            MouldyFileDownloadContainer.DisposePreviouslyMarkedContainer();
        }

        public bool CheckBrowserReadyStates()
        {
            using (new Footprint<Ambits.Browser>(null, BSM_TRACE_TOKEN))
            {
                CoreUiUtil.AssureUiThread();
                bool readyStateComplete = true;
                Logger.Verbose("IsReadyForShutDown => Browser instances not disposed = ", _browserSessions.Count);
                // Copies the sessions into an array so the loop works on a fixed snapshot of the
                // dictionary values.
                var sessions = new BrowserSession[_browserSessions.Values.Count];
                _browserSessions.Values.CopyTo(sessions, 0);
                for (int i = 0; i < sessions.Length; i++)
                {
                    var session = sessions[i];

                    // With &= every session is still visited and logged. The result is true only
                    // if all are Complete; with three sessions where one is Interactive it is
                    // false, and an empty dictionary gives true.
                    readyStateComplete &= session.Browser.ReadyState == WebBrowserReadyState.Complete;
                    Logger.Verbose("BrowserSession:  ", session.ToString());
                }
                Logger.Verbose("IsReadyForShutdown = " + readyStateComplete);
                return readyStateComplete;
            }
        }

        public void WaitForBrowserSessionsCompleted()
        {
            using (new Footprint<Ambits.Browser>(null, BSM_TRACE_TOKEN))
            {
                CoreUiUtil.AssureUiThread();
                var sessions = new BrowserSession[_browserSessions.Values.Count];
                _browserSessions.Values.CopyTo(sessions, 0);
                for (int i = 0; i < sessions.Length; i++)
                {
                    var session = sessions[i];
                    Logger.Verbose("BrowserSession: ", session.ToString());
                    // Only browsers that are not yet Complete are waited for, one at a time and in
                    // snapshot order.
                    if (session.Browser.ReadyState != WebBrowserReadyState.Complete)
                    {
                        WaitForReadyStateComplete(session.Browser);
                    }
                }
                // If the dictionary grew while waiting, for example a snapshot of 2 and a count of
                // 3 now, the method runs again on a fresh snapshot. If sessions were only removed,
                // it does not run again.
                if (sessions.Length < _browserSessions.Count)
                {
                    WaitForBrowserSessionsCompleted();
                }
            }
        }

        public void WaitForReadyStateComplete(SapBrowser browser)
        {
            SynchronousBrowserReadyStateWaiting.Do(browser);
        }

        /// <summary>
        /// Synchronously navigate to an intermediate url to give the webbrowser a chance
        /// to navigate out of a document that is attached to an asynchronous action.
        /// 
        /// In order to do so:
        /// 1. Navigate to about:blank unless the browser already shows it
        /// 2. Wait idle until the ready state is complete
        /// </summary>
        private class SynchronousBrowserReadyStateWaiting
        {
            /// <summary>
            /// Volatile because these flags are written by the UI task and the DocumentComplete
            /// handler and read by the wait predicate.
            /// </summary>
            private volatile bool _started;
            private volatile bool _completed;

            /// <summary>
            /// The constructor performs the whole wait, so Do returns only once the browser is done
            /// or the wrapped exception has been thrown.
            /// </summary>
            public static void Do(SapBrowser browser)
            {
                using (new Footprint<Ambits.Browser>((object[])null))
                {
                    new SynchronousBrowserReadyStateWaiting(browser);
                }
            }

            private SynchronousBrowserReadyStateWaiting(SapBrowser browser)
            {
                using (new Footprint<Ambits.Browser>(null, "~", browser.Id))
                {
                    _started = false;
                    _completed = false;
                    // Subscribes before the navigation is scheduled so the DocumentComplete raised
                    // by the about:blank load cannot be missed.
                    browser.DocumentComplete += BrowserDocumentComplete;
                    // The navigation is queued on the UI thread; when the browser already shows
                    // about:blank nothing is navigated, but _started is still set.
                    TaskState task = UI.Thread.BeginRun(new Task(delegate
                    {
                        using (new Footprint<Ambits.Browser>("Waiting for ready state completed started: ", browser.Id, " => current ready state: ", browser.ReadyState))
                        {
                            if (browser.LocationURL != "about:blank")
                            {
                                browser.Navigate("about:blank");
                            }
                            _started = true;
                        }
                    }));

                    Exception exception = null;
                    // The predicate returns true to end the wait. A task that failed ends it with
                    // a stored exception, started plus completed ends it normally, and anything
                    // else keeps waiting.
                    task.IdleWaitUntilFinished(delegate
                    {
                        if (task.IsFinished)
                        {
                            try
                            {
                                using (new Footprint<Ambits.Browser>("Waiting => Check if is finished: ", browser.Id, " => current ready state: ", browser.ReadyState))
                                {
                                    // assures thread synchronization before access the result
                                    var unused = task.Result;
                                }
                            }
                            catch (Exception e)
                            {
                                // Stored in the captured local and thrown after the wait returns,
                                // wrapped with the browser id for context.
                                exception = new NwbcException("Failed to synchronously waiting for ready state: " + browser.Id, e);
                                return true;
                            }
                        }
                        // Completion counts only after the task has set _started, so a
                        // DocumentComplete from before the navigation began does not end the wait.
                        if (_started)
                        {
                            return _completed;
                        }
                        return false;
                    });

                    if (exception != null)
                    {
                        throw exception;
                    }
                }
            }

            private void BrowserDocumentComplete(SapBrowser sender, documentCompleteEventArgs e)
            {
                using (new Footprint<Ambits.Browser>("DocumentComplete: ", sender.Id, " current Ready State= ", sender.ReadyState, " url= ", e.Url))
                {

                    // A document counts as completed when the browser reports Complete or when the
                    // event carries a null URL.
                    _completed = (sender.ReadyState == WebBrowserReadyState.Complete) // transition to complete state
                                  || e.Url == null;

                    if (_completed)
                    {
                        // Unsubscribes once completed so the browser's event no longer holds this
                        // handler; until then the handler stays attached and may fire again.
                        sender.DocumentComplete -= BrowserDocumentComplete;
                    }
                }
            }
        }

        #region Nested type: BrowserSession

        /// <summary>
        /// Stores information about a browser session
        /// </summary>
		private class BrowserSession
        {
            private readonly SapBrowser _browser;
            /// <summary>
            /// Written through the setter-only property below and read only by ToString for trace
            /// output.
            /// </summary>
            private bool _isInterceptor;

            public BrowserSession(SapBrowser browser, bool isInterceptor)
            {
                _browser     = browser;
                _isInterceptor = isInterceptor;
            }

            #region Properties

            public SapBrowser Browser
            {
                get
                {
                    return _browser;
                }
            }

            public bool IsInterceptor
            {
                set
                {
                    _isInterceptor = value;
                }
            }

            /// <summary>
            /// Provide the meaning of this session as context for writing traces.
            /// </summary>
            public override string ToString()
            {
                string result = "ID = " + _browser.Id + "; ";
                // Each browser property read is wrapped in its own try, so a read that throws
                // while tracing adds "not possible" instead of breaking the log call.
                try
                {
                    if (_browser != null && !String.IsNullOrEmpty(_browser.LocationURL))
                    {
                        result += "NavigationUrl = " + _browser.LocationURL + "; ";
                    }
                }
                catch (Exception)
                {
                    result += "NavigationUrl = not possible; ";
                }
                result += "IsInterceptor = " + _isInterceptor + "; ";
                try
                {
                    if (_browser != null)
                    {
                        result += "ReadyState = " + _browser.ReadyState;
                    }
                }
                catch (Exception)
                {
                    result += "ReadyState = not possible";
                }

                return result;
            }

            #endregion
        }
        #endregion Nested type: BrowserSession
    }

    internal static class MouldyFileDownloadContainer
    {
        /// <summary>
        /// Maps a main browser id to the container marked for it, at most one per id; static, so it
        /// is shared across all callers.
        /// </summary>
        internal static readonly Dictionary<string,MainCanvasContainer> CONTAINER_MARKED_FOR_DISPOSAL = new Dictionary<string,MainCanvasContainer>();

        /// <param name="id">
        /// ID of the container's (main) browser.
        /// </param>
        /// <param name="container"></param>
        internal static void MarkContainerForDisposalAndDisposePreviouslyMarkedContainer(string id, MainCanvasContainer container)
        {
            using (new Footprint<Ambits.Browser>(null, "BrowserId = ", id, ", ContainerUrl = ", container.CurrentUrl))
            {
                //remove old container from dictionary and go on with the new container
                if (CONTAINER_MARKED_FOR_DISPOSAL.ContainsKey(id))
                {
                    CONTAINER_MARKED_FOR_DISPOSAL.Remove(id);
                }

                // Empties every container still in the map, which no longer includes one marked
                // under this id, and clears it. After the Add below the map holds only the new
                // container.
                DisposePreviouslyMarkedContainer();

                CONTAINER_MARKED_FOR_DISPOSAL.Add(id,container);
            }
        }

        internal static void DisposePreviouslyMarkedContainer()
        {
            using (new Footprint<Ambits.Browser>())
            {
                // A failure in AsyncEmpty is logged and the loop goes on to the next container.
                foreach (var pair in CONTAINER_MARKED_FOR_DISPOSAL)
                {
                    var container = pair.Value;
                    var browserId = pair.Key;
                    try
                    {
                        Logger.Verbose("Disposing sap browser canvas with browser id = ", browserId);
                        container.AsyncEmpty();
                    }
                    catch (Exception e)
                    {
                        Logger.LogException(e, "Problem when disposing container");
                    }
                }
                // Clearing after the loop drops every entry, including containers whose AsyncEmpty
                // threw, so none of them is tried again.
                CONTAINER_MARKED_FOR_DISPOSAL.Clear();
            }
        }
    }
}
