/*
 * Connects .NET event handlers to a COM object's outgoing event interface through its connection
 * point. The constructor stores the COM object's connection-point container. The first add of any
 * event looks up the connection point and starts one helper list shared by all events. Each add
 * creates its own sink helper, advises it to get a cookie, stores the handler in that helper's
 * field for the event, and appends it to the list. Each remove unadvises the first helper whose
 * field for that event equals the handler. When the last helper of any kind goes, the point is
 * released and both fields return to null, so a later add starts over; every accessor locks on the
 * instance.
 */
namespace ZALTARIX {
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Runtime.InteropServices;
    using System.Collections;

    internal sealed partial class _IWADMXBrowser2Events_EventProvider : _IWADMXBrowser2Events_Event, IDisposable {
        /// <summary>
        /// The COM object's connection-point container, set once by the constructor. Init queries
        /// it every time the connection point has to be found again, so it is kept across any
        /// number of release-and-setup cycles.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Sink helpers for every event type in one list, one entry per successful add. It is null
        /// before the first add and after the last remove. Add and remove set and clear it together
        /// with m_ConnectionPoint, which is why add tests only the point and remove tests only the
        /// list.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Connection point for the event interface, or null while no handler is attached. Each add
        /// accessor uses its null state as the signal to run Init first.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;

        /// <summary>
        /// Setup run under the instance lock by whichever add comes first, either after
        /// construction or after the last removal. It finds the connection point and starts an
        /// empty helper list; it does not advise any sink itself.
        /// </summary>
        private void Init() {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint tempConnectionPoint = null;
            // Identifies the outgoing event interface to request from the container. The
            // Guid(byte[]) constructor takes exactly 16 bytes and throws ArgumentException for any
            // other length.
            System.Guid connectionPointGuid = new System.Guid(new byte[] {
                        55,
                        68,
                        169,
                        0,
                        205,
                        242,
                        113,
                        70,
                        165,
                        230,
                        140,
                        129,
                        89,
                        250,
                        18,
                        229});
            // The ComTypes declaration turns a failed HRESULT into an exception. If the container
            // lacks this interface, the call throws here and both fields below stay null. The add
            // that called Init then fails, and its finally block still releases the lock.
            m_ConnectionPointContainer.FindConnectionPoint(ref connectionPointGuid, out tempConnectionPoint);
            // Assigned only after the lookup returns, so a failed lookup leaves the provider
            // unsubscribed and the next add tries Init again.
            m_ConnectionPoint = tempConnectionPoint;
            // A new list for each new connection point. Helpers from an earlier point were each
            // unadvised before that point was released, and none of them is carried over.
            m_aEventSinkHelpers = new System.Collections.ArrayList();
        }

        /// <summary>
        /// Subscribes one NavigateCompleteX handler. Trace of the first call: m_ConnectionPoint is
        /// null, so Init finds the point and makes an empty list; Advise returns a cookie; the
        /// helper holding the cookie and handler becomes entry 0. A second call skips Init and
        /// appends entry 1 with its own cookie, so adding the same handler twice creates two
        /// separate COM subscriptions.
        /// </summary>
        public void add_NavigateCompleteX(_IWADMXBrowser2Events_NavigateCompleteXEventHandler A_1) {
            _IWADMXBrowser2Events_SinkHelper sinkHelper;
            int cookie;
            bool lockTaken = false;
            try {
                // This overload sets lockTaken only once the monitor is actually held, so the
                // finally block exits only a lock this thread owns. Every add and remove accessor
                // locks the same instance, which keeps the list and the connection point
                // consistent across threads.
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                // Each subscription gets its own helper, so each handler has its own cookie and
                // can be unadvised without touching the others.
                sinkHelper = new _IWADMXBrowser2Events_SinkHelper();
                cookie = 0;
                // Advise registers the helper with the COM source as an event sink and returns the
                // cookie for this connection. If it throws, the lines below never run and the
                // helper is not listed.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                // The cookie is stored on the helper because the remove accessor needs it in
                // Unadvise to detach exactly this connection.
                sinkHelper.m_dwCookie = cookie;
                // Only this event's field is set; the helper's other event fields stay null, so
                // remove accessors for other events pass over it.
                sinkHelper.m_NavigateCompleteXDelegate = A_1;
                // Appended only after Advise has succeeded, so every listed helper has a live
                // cookie on the current connection point.
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Unsubscribes one NavigateCompleteX handler. Trace with three helpers and a match at
        /// index 1: count is 3, RemoveAt(1) leaves 2, that cookie is unadvised, and because 3 is
        /// above 1 the connection point is kept. With a single helper, count is 1, the list empties
        /// and the point is released. A handler that was never added, or a null one, matches
        /// nothing and the call changes nothing.
        /// </summary>
        public void remove_NavigateCompleteX(_IWADMXBrowser2Events_NavigateCompleteXEventHandler A_1) {
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                // A null list means nothing is subscribed, either never or since the last removal,
                // so there is nothing to unadvise.
                if ((m_aEventSinkHelpers != null)) {
                    // Read before any removal, so the later test against 1 asks whether this
                    // helper was the only one in the list.
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _IWADMXBrowser2Events_SinkHelper sinkHelper = ((_IWADMXBrowser2Events_SinkHelper)(m_aEventSinkHelpers[i]));
                        // The null test passes over helpers made for other events. Delegate.Equals
                        // then compares method and target, so a separately created but equal
                        // delegate still finds its helper. A null A_1 never matches, because
                        // Equals(null) is false.
                        if (((sinkHelper.m_NavigateCompleteXDelegate != null) 
                                    && sinkHelper.m_NavigateCompleteXDelegate.Equals(A_1))) {
                            // Removing inside the loop works here because the loop breaks right
                            // after. Only the first match is removed, so a handler added twice
                            // needs two removes.
                            m_aEventSinkHelpers.RemoveAt(i);
                            // Detaches this sink from the COM source using the cookie that Advise
                            // returned for it.
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // count includes helpers of every event type. The connection point is
                            // therefore released only when the last subscription of any kind goes,
                            // not the last one for this event.
                            if ((count <= 1)) {
                                // Drops the runtime wrapper's reference to the connection point.
                                // The field is cleared next so no later call reaches the released
                                // wrapper, and the next add runs Init to look the point up again.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                // Clearing the list as well restores the unsubscribed state that
                                // both add and remove test for.
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Same steps as the NavigateCompleteX add, but the handler goes into the helper's
        /// BeforeNavigateX field. Helpers for all events share one connection point and one list,
        /// so only the first add of any event pays for Init.
        /// </summary>
        public void add_BeforeNavigateX(_IWADMXBrowser2Events_BeforeNavigateXEventHandler A_1) {
            _IWADMXBrowser2Events_SinkHelper sinkHelper;
            int cookie;
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                sinkHelper = new _IWADMXBrowser2Events_SinkHelper();
                cookie = 0;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_BeforeNavigateXDelegate = A_1;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Matches only helpers whose BeforeNavigateX field is set. A helper made for another event
        /// holding the same delegate object does not match, because its BeforeNavigateX field is
        /// null.
        /// </summary>
        public void remove_BeforeNavigateX(_IWADMXBrowser2Events_BeforeNavigateXEventHandler A_1) {
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _IWADMXBrowser2Events_SinkHelper sinkHelper = ((_IWADMXBrowser2Events_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_BeforeNavigateXDelegate != null) 
                                    && sinkHelper.m_BeforeNavigateXDelegate.Equals(A_1))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // Example: with one BeforeNavigateX helper and one SelChanged helper
                            // listed, count is 2, so removing the BeforeNavigateX one keeps the
                            // connection point alive for SelChanged.
                            if ((count <= 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Subscribes a ContextMenuClicked handler. N adds on this event mean N separate sinks
        /// advised on the shared point, each with its own cookie.
        /// </summary>
        public void add_ContextMenuClicked(_IWADMXBrowser2Events_ContextMenuClickedEventHandler A_1) {
            _IWADMXBrowser2Events_SinkHelper sinkHelper;
            int cookie;
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                sinkHelper = new _IWADMXBrowser2Events_SinkHelper();
                cookie = 0;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_ContextMenuClickedDelegate = A_1;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Unsubscribes a ContextMenuClicked handler. The scan runs in list order, so when a
        /// handler was added more than once the earliest-added helper is removed first.
        /// </summary>
        public void remove_ContextMenuClicked(_IWADMXBrowser2Events_ContextMenuClickedEventHandler A_1) {
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _IWADMXBrowser2Events_SinkHelper sinkHelper = ((_IWADMXBrowser2Events_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_ContextMenuClickedDelegate != null) 
                                    && sinkHelper.m_ContextMenuClickedDelegate.Equals(A_1))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count <= 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Subscribes a SelectionChanged handler. If Advise throws, the exception reaches the
        /// caller after the finally block has released the lock, and the list keeps its previous
        /// entries.
        /// </summary>
        public void add_SelectionChanged(_IWADMXBrowser2Events_SelectionChangedEventHandler A_1) {
            _IWADMXBrowser2Events_SinkHelper sinkHelper;
            int cookie;
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                sinkHelper = new _IWADMXBrowser2Events_SinkHelper();
                cookie = 0;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_SelectionChangedDelegate = A_1;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Unsubscribes a SelectionChanged handler. The loop bound is the count taken before
        /// removal, which holds only because the loop stops at the first match.
        /// </summary>
        public void remove_SelectionChanged(_IWADMXBrowser2Events_SelectionChangedEventHandler A_1) {
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _IWADMXBrowser2Events_SinkHelper sinkHelper = ((_IWADMXBrowser2Events_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_SelectionChangedDelegate != null) 
                                    && sinkHelper.m_SelectionChangedDelegate.Equals(A_1))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count <= 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Subscribes a MXDocumentCompleteEvent handler. The instance lock is held across the COM
        /// Advise call, so other threads adding or removing any event on this provider wait until
        /// Advise returns.
        /// </summary>
        public void add_MXDocumentCompleteEvent(_IWADMXBrowser2Events_MXDocumentCompleteEventEventHandler A_1) {
            _IWADMXBrowser2Events_SinkHelper sinkHelper;
            int cookie;
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                sinkHelper = new _IWADMXBrowser2Events_SinkHelper();
                cookie = 0;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_MXDocumentCompleteEventDelegate = A_1;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Unsubscribes a MXDocumentCompleteEvent handler. If this removes the only remaining
        /// helper, both fields become null, and the next add of any event runs Init and calls
        /// FindConnectionPoint again.
        /// </summary>
        public void remove_MXDocumentCompleteEvent(_IWADMXBrowser2Events_MXDocumentCompleteEventEventHandler A_1) {
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _IWADMXBrowser2Events_SinkHelper sinkHelper = ((_IWADMXBrowser2Events_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_MXDocumentCompleteEventDelegate != null) 
                                    && sinkHelper.m_MXDocumentCompleteEventDelegate.Equals(A_1))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count <= 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Subscribes an AnnotatorMouseOver handler. Trace with a live connection point and two
        /// listed helpers: Init is skipped, Advise gives a third cookie, and the new helper becomes
        /// index 2.
        /// </summary>
        public void add_AnnotatorMouseOver(_IWADMXBrowser2Events_AnnotatorMouseOverEventHandler A_1) {
            _IWADMXBrowser2Events_SinkHelper sinkHelper;
            int cookie;
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                sinkHelper = new _IWADMXBrowser2Events_SinkHelper();
                cookie = 0;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_AnnotatorMouseOverDelegate = A_1;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Unsubscribes an AnnotatorMouseOver handler. Matching goes by event field, so a delegate
        /// subscribed to both AnnotatorMouseOver and AnnotatorOpen sits in two helpers, and this
        /// call removes only the AnnotatorMouseOver one.
        /// </summary>
        public void remove_AnnotatorMouseOver(_IWADMXBrowser2Events_AnnotatorMouseOverEventHandler A_1) {
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _IWADMXBrowser2Events_SinkHelper sinkHelper = ((_IWADMXBrowser2Events_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_AnnotatorMouseOverDelegate != null) 
                                    && sinkHelper.m_AnnotatorMouseOverDelegate.Equals(A_1))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count <= 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Subscribes an AnnotatorOpen handler. The cookie and the handler are both stored before
        /// the helper is listed, so any listed helper carries both when a remove scans it.
        /// </summary>
        public void add_AnnotatorOpen(_IWADMXBrowser2Events_AnnotatorOpenEventHandler A_1) {
            _IWADMXBrowser2Events_SinkHelper sinkHelper;
            int cookie;
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                sinkHelper = new _IWADMXBrowser2Events_SinkHelper();
                cookie = 0;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_AnnotatorOpenDelegate = A_1;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Unsubscribes an AnnotatorOpen handler. With two AnnotatorOpen helpers holding different
        /// delegates, only the one whose delegate equals A_1 is unadvised; the other keeps its
        /// cookie and position.
        /// </summary>
        public void remove_AnnotatorOpen(_IWADMXBrowser2Events_AnnotatorOpenEventHandler A_1) {
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _IWADMXBrowser2Events_SinkHelper sinkHelper = ((_IWADMXBrowser2Events_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_AnnotatorOpenDelegate != null) 
                                    && sinkHelper.m_AnnotatorOpenDelegate.Equals(A_1))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count <= 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Subscribes a SelChanged handler. It is a separate event from SelectionChanged with its
        /// own helper field, so attaching one handler to both gives two helpers and two cookies.
        /// </summary>
        public void add_SelChanged(_IWADMXBrowser2Events_SelChangedEventHandler A_1) {
            _IWADMXBrowser2Events_SinkHelper sinkHelper;
            int cookie;
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                sinkHelper = new _IWADMXBrowser2Events_SinkHelper();
                cookie = 0;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_SelChangedDelegate = A_1;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Unsubscribes a SelChanged handler. This is the only step that calls Unadvise for a
        /// SelChanged helper's cookie.
        /// </summary>
        public void remove_SelChanged(_IWADMXBrowser2Events_SelChangedEventHandler A_1) {
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _IWADMXBrowser2Events_SinkHelper sinkHelper = ((_IWADMXBrowser2Events_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_SelChangedDelegate != null) 
                                    && sinkHelper.m_SelChangedDelegate.Equals(A_1))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count <= 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Subscribes a ContextMenu2 handler. It uses the same lazy setup as the other adds, so
        /// calling it first after construction performs the connection-point lookup.
        /// </summary>
        public void add_ContextMenu2(_IWADMXBrowser2Events_ContextMenu2EventHandler A_1) {
            _IWADMXBrowser2Events_SinkHelper sinkHelper;
            int cookie;
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                sinkHelper = new _IWADMXBrowser2Events_SinkHelper();
                cookie = 0;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_ContextMenu2Delegate = A_1;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Unsubscribes a ContextMenu2 handler. When no helper matches, the loop runs to count
        /// without changing the list or the connection point.
        /// </summary>
        public void remove_ContextMenu2(_IWADMXBrowser2Events_ContextMenu2EventHandler A_1) {
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _IWADMXBrowser2Events_SinkHelper sinkHelper = ((_IWADMXBrowser2Events_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_ContextMenu2Delegate != null) 
                                    && sinkHelper.m_ContextMenu2Delegate.Equals(A_1))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count <= 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Subscribes an AnnotatorContextMenu handler, storing it in that helper field before the
        /// helper is appended.
        /// </summary>
        public void add_AnnotatorContextMenu(_IWADMXBrowser2Events_AnnotatorContextMenuEventHandler A_1) {
            _IWADMXBrowser2Events_SinkHelper sinkHelper;
            int cookie;
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                sinkHelper = new _IWADMXBrowser2Events_SinkHelper();
                cookie = 0;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_AnnotatorContextMenuDelegate = A_1;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Unsubscribes an AnnotatorContextMenu handler. Example: a list holding only this helper
        /// has count 1, so removing it also releases the connection point and clears both fields.
        /// </summary>
        public void remove_AnnotatorContextMenu(_IWADMXBrowser2Events_AnnotatorContextMenuEventHandler A_1) {
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _IWADMXBrowser2Events_SinkHelper sinkHelper = ((_IWADMXBrowser2Events_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_AnnotatorContextMenuDelegate != null) 
                                    && sinkHelper.m_AnnotatorContextMenuDelegate.Equals(A_1))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count <= 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Subscribes a DocOnBeforeActivate handler through one new Advise on the shared point.
        /// </summary>
        public void add_DocOnBeforeActivate(_IWADMXBrowser2Events_DocOnBeforeActivateEventHandler A_1) {
            _IWADMXBrowser2Events_SinkHelper sinkHelper;
            int cookie;
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                sinkHelper = new _IWADMXBrowser2Events_SinkHelper();
                cookie = 0;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_DocOnBeforeActivateDelegate = A_1;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Unsubscribes a DocOnBeforeActivate handler. Its helper is found by delegate equality,
        /// not by reference to the helper, so callers need only the delegate they added.
        /// </summary>
        public void remove_DocOnBeforeActivate(_IWADMXBrowser2Events_DocOnBeforeActivateEventHandler A_1) {
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _IWADMXBrowser2Events_SinkHelper sinkHelper = ((_IWADMXBrowser2Events_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_DocOnBeforeActivateDelegate != null) 
                                    && sinkHelper.m_DocOnBeforeActivateDelegate.Equals(A_1))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count <= 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Subscribes a DocOnMouseUp handler. Its cookie is needed later by the matching remove,
        /// which is why the helper keeps it.
        /// </summary>
        public void add_DocOnMouseUp(_IWADMXBrowser2Events_DocOnMouseUpEventHandler A_1) {
            _IWADMXBrowser2Events_SinkHelper sinkHelper;
            int cookie;
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                sinkHelper = new _IWADMXBrowser2Events_SinkHelper();
                cookie = 0;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_DocOnMouseUpDelegate = A_1;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Unsubscribes a DocOnMouseUp handler. The unadvise uses the cookie recorded when that
        /// same helper was advised.
        /// </summary>
        public void remove_DocOnMouseUp(_IWADMXBrowser2Events_DocOnMouseUpEventHandler A_1) {
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _IWADMXBrowser2Events_SinkHelper sinkHelper = ((_IWADMXBrowser2Events_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_DocOnMouseUpDelegate != null) 
                                    && sinkHelper.m_DocOnMouseUpDelegate.Equals(A_1))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count <= 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Subscribes a DocOnFocusIn handler. Until a matching remove runs, the listed helper keeps
        /// the COM connection point alive.
        /// </summary>
        public void add_DocOnFocusIn(_IWADMXBrowser2Events_DocOnFocusInEventHandler A_1) {
            _IWADMXBrowser2Events_SinkHelper sinkHelper;
            int cookie;
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                sinkHelper = new _IWADMXBrowser2Events_SinkHelper();
                cookie = 0;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_DocOnFocusInDelegate = A_1;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Unsubscribes a DocOnFocusIn handler. Helpers listed after the removed one shift down one
        /// index, which does not matter because the loop stops right after the removal.
        /// </summary>
        public void remove_DocOnFocusIn(_IWADMXBrowser2Events_DocOnFocusInEventHandler A_1) {
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _IWADMXBrowser2Events_SinkHelper sinkHelper = ((_IWADMXBrowser2Events_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_DocOnFocusInDelegate != null) 
                                    && sinkHelper.m_DocOnFocusInDelegate.Equals(A_1))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count <= 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Subscribes a DocOnBeforeEditFocus handler, appending one helper under the instance lock.
        /// </summary>
        public void add_DocOnBeforeEditFocus(_IWADMXBrowser2Events_DocOnBeforeEditFocusEventHandler A_1) {
            _IWADMXBrowser2Events_SinkHelper sinkHelper;
            int cookie;
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                sinkHelper = new _IWADMXBrowser2Events_SinkHelper();
                cookie = 0;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_DocOnBeforeEditFocusDelegate = A_1;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Unsubscribes a DocOnBeforeEditFocus handler. If the list was already reset by an earlier
        /// last removal, the null test skips the whole scan.
        /// </summary>
        public void remove_DocOnBeforeEditFocus(_IWADMXBrowser2Events_DocOnBeforeEditFocusEventHandler A_1) {
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _IWADMXBrowser2Events_SinkHelper sinkHelper = ((_IWADMXBrowser2Events_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_DocOnBeforeEditFocusDelegate != null) 
                                    && sinkHelper.m_DocOnBeforeEditFocusDelegate.Equals(A_1))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count <= 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Subscribes a DocOnControlSelect handler. An exception from Init or Advise leaves no new
        /// helper in the list.
        /// </summary>
        public void add_DocOnControlSelect(_IWADMXBrowser2Events_DocOnControlSelectEventHandler A_1) {
            _IWADMXBrowser2Events_SinkHelper sinkHelper;
            int cookie;
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                sinkHelper = new _IWADMXBrowser2Events_SinkHelper();
                cookie = 0;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_DocOnControlSelectDelegate = A_1;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Unsubscribes a DocOnControlSelect handler. Whether the connection point is released
        /// depends on the total helper count across all events at entry.
        /// </summary>
        public void remove_DocOnControlSelect(_IWADMXBrowser2Events_DocOnControlSelectEventHandler A_1) {
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _IWADMXBrowser2Events_SinkHelper sinkHelper = ((_IWADMXBrowser2Events_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_DocOnControlSelectDelegate != null) 
                                    && sinkHelper.m_DocOnControlSelectDelegate.Equals(A_1))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count <= 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Subscribes an OnDrop handler. It is distinct from DocOnDrop and uses its own helper
        /// field.
        /// </summary>
        public void add_OnDrop(_IWADMXBrowser2Events_OnDropEventHandler A_1) {
            _IWADMXBrowser2Events_SinkHelper sinkHelper;
            int cookie;
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                sinkHelper = new _IWADMXBrowser2Events_SinkHelper();
                cookie = 0;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_OnDropDelegate = A_1;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Unsubscribes an OnDrop handler. A DocOnDrop helper holding the same delegate is not
        /// touched, because its OnDrop field is null.
        /// </summary>
        public void remove_OnDrop(_IWADMXBrowser2Events_OnDropEventHandler A_1) {
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _IWADMXBrowser2Events_SinkHelper sinkHelper = ((_IWADMXBrowser2Events_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_OnDropDelegate != null) 
                                    && sinkHelper.m_OnDropDelegate.Equals(A_1))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count <= 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Subscribes a DocOnDrop handler, with the same lock, lazy setup and Advise order as every
        /// other add.
        /// </summary>
        public void add_DocOnDrop(_IWADMXBrowser2Events_DocOnDropEventHandler A_1) {
            _IWADMXBrowser2Events_SinkHelper sinkHelper;
            int cookie;
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                sinkHelper = new _IWADMXBrowser2Events_SinkHelper();
                cookie = 0;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_DocOnDropDelegate = A_1;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Unsubscribes a DocOnDrop handler. Like every remove, it unadvises at most one helper per
        /// call.
        /// </summary>
        public void remove_DocOnDrop(_IWADMXBrowser2Events_DocOnDropEventHandler A_1) {
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _IWADMXBrowser2Events_SinkHelper sinkHelper = ((_IWADMXBrowser2Events_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_DocOnDropDelegate != null) 
                                    && sinkHelper.m_DocOnDropDelegate.Equals(A_1))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count <= 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }

        /// <summary>
        /// A_1 must be a COM object exposing IConnectionPointContainer, or the cast throws
        /// InvalidCastException. No connection point is looked up here; that waits for the first
        /// add.
        /// </summary>
        public _IWADMXBrowser2Events_EventProvider(object A_1) {
            m_ConnectionPointContainer = ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(A_1));
        }

        /// <summary>
        /// Runs the class's Finalize method directly rather than leaving it to the garbage
        /// collector.
        /// </summary>
        public void Dispose() {
            this.Finalize();
            // Stops the collector from running the finalizer again for this instance, since
            // Dispose has already run it.
            System.GC.SuppressFinalize(this);
        }
    }
}
