/*
 * Exposes the events of a COM object that implements IConnectionPointContainer as add/remove
 * accessor pairs, one pair per event of IEdgeControlEvents. The constructor only stores the
 * container. The first add runs Init, which fetches the single connection point and an empty sink
 * list. Each add creates a sink helper, advises it on that connection point, and stores the
 * returned cookie and the handler on it before listing it. Each remove unadvises the first helper
 * holding an equal handler for its event. Removing the last helper of any kind releases the
 * connection point, so the next add starts over. Every accessor holds a lock on the instance.
 */
using System;
using System.Runtime.InteropServices;

#pragma warning disable 1591

namespace EdgeAxControl
{
    /// <summary>
    /// EventProvider class for IEdgeControlEvents.
    /// </summary>
    internal sealed partial class IEdgeControlEvents_EventProvider : IEdgeControlEvents_Event, System.IDisposable
    {
        /// <summary>
        /// Set once by the constructor and never cleared here, so Init can query it again after a
        /// remove has released and nulled the connection point.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Holds one sink helper per successful add, for all events together, in insertion order.
        /// It is null before the first add and again after the last helper is removed. Init assigns
        /// it together with m_ConnectionPoint, and teardown in the remove methods clears both at
        /// once.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// The one connection point that every sink helper is advised on. It is null until the
        /// first add and after teardown, and each add method tests it to decide whether Init must
        /// run first.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        /// <summary>
        /// Called only from the add methods, while they hold the instance lock, when
        /// m_ConnectionPoint is null. Recreating the list here loses nothing, because a null
        /// connection point only occurs before any add or after teardown has already nulled the
        /// list.
        /// </summary>
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint pCP = null;
            // Interface ID of the outgoing event interface. FindConnectionPoint uses it to choose
            // which of the container's connection points to return.
            System.Guid connectionPointGuid = new System.Guid("DCE322D7-DD84-4E0F-B23B-ED269AE6B5B4");
            m_ConnectionPointContainer.FindConnectionPoint(ref connectionPointGuid, out pCP);
            // Stored before the list is created; the calling add method advises its new helper on
            // this point immediately after Init returns.
            m_ConnectionPoint = pCP;
            m_aEventSinkHelpers = new System.Collections.ArrayList();
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnScriptFinished
        /// </summary>
        public void add_OnScriptFinished (IEdgeControlEvents_OnScriptFinishedEventHandler A_1)
        {
            // All add and remove methods lock the same instance, so the lazy Init, the Advise and
            // the list append act as one step relative to any other subscription change on another
            // thread.
            try
            {
                System.Threading.Monitor.Enter(this);
                // A null connection point means either that no handler was ever added or that the
                // last one was removed. In both cases Init fetches a fresh connection point and an
                // empty list from the stored container.
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                // Each add call gets its own helper, even for the same event and the same
                // delegate. Adding one handler twice therefore creates two helpers and two
                // cookies, and it takes two remove calls to end both registrations.
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // Advise registers the helper with the COM object and returns a cookie for this
                // one registration. The cookie is kept on the helper because the remove methods
                // need it for Unadvise.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // Only the OnScriptFinished field is set on this helper. The remove methods for
                // the other events skip it through their null checks, and remove_OnScriptFinished
                // finds it by this field.
                eventSink.m_OnScriptFinishedDelegate = A_1;
                // The helper is listed only after Advise has returned. If Advise throws, nothing
                // is added, so every listed helper has a cookie to unadvise.
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                // Runs whether Init or Advise succeeded or threw, so a failed subscription does
                // not leave the instance lock held.
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnScriptFinished
        /// </summary>
        public void remove_OnScriptFinished (IEdgeControlEvents_OnScriptFinishedEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                // A null list means nothing is subscribed: either no add has run yet or teardown
                // already happened. The call then returns without touching the null connection
                // point, so removing an unknown handler is silently ignored.
                if ((null != m_aEventSinkHelpers))
                {
                    // Read once before the loop. This is sound because the loop breaks right after
                    // its only RemoveAt, so it never indexes into the shortened list. The same
                    // value later tells whether the removed helper was the last one.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // Delegate == compares by value: same target and method, or the same
                        // invocation list for combined delegates. A new delegate built over the
                        // same method and target therefore matches. The null check skips helpers
                        // created for other events.
                        if (((null != eventSinkHelper.m_OnScriptFinishedDelegate) 
                                    && ((eventSinkHelper.m_OnScriptFinishedDelegate == A_1) == true)))
                        {
                            // Only the first matching helper is removed. Example: with helpers
                            // [ScriptFinished h, ScriptFinished h], one remove call deletes index
                            // 0 and leaves one live registration for h.
                            m_aEventSinkHelpers.RemoveAt(index);
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            // helperCount is the size before the removal, so a value of 1 means
                            // the list is now empty. Example: for [ScriptFinished A, GotFocus B],
                            // removing A sees 2 and keeps the connection point for B; a later
                            // removal of B sees 1 and tears down.
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // Lowers the runtime wrapper's reference count on the connection
                                // point once no sink remains. The two assignments after it return
                                // the object to its freshly constructed state, so the next add
                                // calls Init again.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                // Paired with the Enter inside the same try, so the lock is released even if
                // Unadvise or ReleaseComObject throws.
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnNavigationStarting
        /// </summary>
        public void add_OnNavigationStarting (IEdgeControlEvents_OnNavigationStartingEventHandler A_1)
        {
            try
            {
                // Same instance lock as every other accessor, so this add cannot interleave with a
                // remove that is tearing down the connection point.
                System.Threading.Monitor.Enter(this);
                // If an earlier remove tore everything down, this runs Init again against the
                // container kept from the constructor. Subscribing again after all handlers were
                // removed therefore works.
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // The cookie is whatever value the COM object assigns to this registration. It is
                // kept only on the helper, so the helper in the list is the sole record of it.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // The handler is stored as given, with no null check. A null A_1 still creates and
                // advises a helper, but this field then holds null, so the null check in
                // remove_OnNavigationStarting never matches it.
                eventSink.m_OnNavigationStartingDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnNavigationStarting
        /// </summary>
        public void remove_OnNavigationStarting (IEdgeControlEvents_OnNavigationStartingEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                // The same guard as every remove: with no list there is no connection point to
                // unadvise on, so the call does nothing.
                if ((null != m_aEventSinkHelpers))
                {
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // Looks only at OnNavigationStarting handlers. Helpers added through other
                        // add methods fail the null check and are passed over without being
                        // compared.
                        if (((null != eventSinkHelper.m_OnNavigationStartingDelegate) 
                                    && ((eventSinkHelper.m_OnNavigationStartingDelegate == A_1) == true)))
                        {
                            // The entry leaves the list before Unadvise, but both steps run under
                            // the lock, so no other accessor can observe one step done and the
                            // other pending.
                            m_aEventSinkHelpers.RemoveAt(index);
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // Reached only when this OnNavigationStarting helper was the
                                // single helper left across all events; at that point no
                                // registration remains on the connection point.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnSourceChanged
        /// </summary>
        public void add_OnSourceChanged (IEdgeControlEvents_OnSourceChangedEventHandler A_1)
        {
            try
            {
                // Enter is called inside the try, so the finally's Exit is always paired with it,
                // and no subscription change overlaps another.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                // Each call makes its own helper, so two different OnSourceChanged handlers get
                // two separate registrations on the COM side, each with its own cookie.
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnSourceChangedDelegate = A_1;
                // ArrayList keeps insertion order and the remove loop scans from index 0, so among
                // several equal OnSourceChanged handlers the one added first is removed first.
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnSourceChanged
        /// </summary>
        public void remove_OnSourceChanged (IEdgeControlEvents_OnSourceChangedEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // Example: with [SourceChanged h1, SourceChanged h2], removing h2 reads 2. It
                    // skips index 0 because h1 does not equal h2, removes index 1, unadvises h2's
                    // cookie, and breaks with h1 still registered.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        if (((null != eventSinkHelper.m_OnSourceChangedDelegate) 
                                    && ((eventSinkHelper.m_OnSourceChangedDelegate == A_1) == true)))
                        {
                            // RemoveAt shifts the later entries down by one, which is why the loop
                            // must stop right after this removal rather than continue with the
                            // stale helperCount.
                            m_aEventSinkHelpers.RemoveAt(index);
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // Runs only when the list held a single helper before this call.
                                // Releasing the connection point here means a later add must fetch
                                // it again through Init.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnNavigationComplete
        /// </summary>
        public void add_OnNavigationComplete (IEdgeControlEvents_OnNavigationCompleteEventHandler A_1)
        {
            try
            {
                // Serializes with all other accessors, so the test of m_ConnectionPoint and the
                // Init that may follow cannot race with a concurrent teardown.
                System.Threading.Monitor.Enter(this);
                // The connection point is tested, not the list. Init creates the two together and
                // teardown clears them together, so checking one decides for both.
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // If Advise throws, the helper is neither given a cookie nor listed, and the lock
                // is still released. When Init has just run, its connection point and empty list
                // stay in place for the next add.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // Storing the handler here is what ties this helper to OnNavigationComplete. The
                // other event fields play no part in finding it later.
                eventSink.m_OnNavigationCompleteDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnNavigationComplete
        /// </summary>
        public void remove_OnNavigationComplete (IEdgeControlEvents_OnNavigationCompleteEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                // Removing a handler that was never added, or removing after all handlers are
                // gone, returns quietly without an exception.
                if ((null != m_aEventSinkHelpers))
                {
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // A combined delegate passed to add is stored whole, so only an equal
                        // combined delegate removes it here. Passing just one of its parts does
                        // not match.
                        if (((null != eventSinkHelper.m_OnNavigationCompleteDelegate) 
                                    && ((eventSinkHelper.m_OnNavigationCompleteDelegate == A_1) == true)))
                        {
                            // Only the entry is dropped here; the helper object is still in the
                            // local variable, which is needed to read its cookie for Unadvise.
                            m_aEventSinkHelpers.RemoveAt(index);
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // Lowers the wrapper's reference count on the connection point;
                                // the field is nulled immediately after, so nothing here uses the
                                // released object again.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnTabOut
        /// </summary>
        public void add_OnTabOut (IEdgeControlEvents_OnTabOutEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                // A null connection point is the only trigger for Init, so Init never replaces a
                // list that still holds live helpers.
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // Every helper, whatever event it carries, is advised on this one connection
                // point. The COM object therefore holds one registration for each entry in
                // m_aEventSinkHelpers.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // Sets only the OnTabOut field. That makes this helper visible to remove_OnTabOut
                // and invisible to every other remove method.
                eventSink.m_OnTabOutDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnTabOut
        /// </summary>
        public void remove_OnTabOut (IEdgeControlEvents_OnTabOutEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // The count covers helpers for all events, not just OnTabOut. The teardown
                    // below therefore runs only when this OnTabOut helper was the last
                    // subscription of any kind.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        if (((null != eventSinkHelper.m_OnTabOutDelegate) 
                                    && ((eventSinkHelper.m_OnTabOutDelegate == A_1) == true)))
                        {
                            m_aEventSinkHelpers.RemoveAt(index);
                            // Uses the cookie that add_OnTabOut stored on this same helper, which
                            // ends exactly this one registration and leaves the others on the
                            // connection point intact.
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                // Stops after one removal; continuing would compare entries whose
                                // indexes have shifted against the old helperCount.
                                break;
                            }
                            else
                            {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnGotFocus
        /// </summary>
        public void add_OnGotFocus (IEdgeControlEvents_OnGotFocusEventHandler A_1)
        {
            try
            {
                // The lock object is the instance itself, shared by every add and remove method of
                // this class.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                // Created before Advise so that the COM object receives a listener object. The
                // helper is listed only after its registration exists.
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // Example: calling add_OnGotFocus twice with equal handlers yields two helpers,
                // each holding the handler in its OnGotFocus field and each with its own cookie.
                eventSink.m_OnGotFocusDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnGotFocus
        /// </summary>
        public void remove_OnGotFocus (IEdgeControlEvents_OnGotFocusEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                // A null list also covers the window right after teardown; the next add_OnGotFocus
                // would rebuild it through Init.
                if ((null != m_aEventSinkHelpers))
                {
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // Example: a handler built as new Handler(obj.M) is matched by a later,
                        // separately built new Handler(obj.M), because delegate equality compares
                        // target and method rather than object identity.
                        if (((null != eventSinkHelper.m_OnGotFocusDelegate) 
                                    && ((eventSinkHelper.m_OnGotFocusDelegate == A_1) == true)))
                        {
                            m_aEventSinkHelpers.RemoveAt(index);
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                // With more helpers left, the connection point must stay advised
                                // for them, so only the loop ends.
                                break;
                            }
                            else
                            {
                                // Teardown happens on the last removal of any event's handler, not
                                // per event, since all helpers share this one connection point.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnLostFocus
        /// </summary>
        public void add_OnLostFocus (IEdgeControlEvents_OnLostFocusEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                // Init uses the container from the constructor, so the same COM object serves
                // every round of subscribing and unsubscribing.
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // After Advise the helper has two references: the list keeps it reachable, and the
                // COM object keeps its registration until Unadvise.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // Adding one handler to both OnGotFocus and OnLostFocus makes two helpers, each
                // with one field set. Removing it from OnLostFocus touches only the helper whose
                // OnLostFocus field is set.
                eventSink.m_OnLostFocusDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnLostFocus
        /// </summary>
        public void remove_OnLostFocus (IEdgeControlEvents_OnLostFocusEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // Example: with [LostFocus A], removing A reads 1. Index 0 matches, so the
                    // entry is removed, the cookie unadvised, the connection point released, and
                    // both fields set to null.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // The null check comes before the equality test, so helpers serving other
                        // events are excluded even when the argument A_1 is itself null.
                        if (((null != eventSinkHelper.m_OnLostFocusDelegate) 
                                    && ((eventSinkHelper.m_OnLostFocusDelegate == A_1) == true)))
                        {
                            m_aEventSinkHelpers.RemoveAt(index);
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                // Clearing the list as well as the connection point brings back
                                // the state the object had right after construction, apart from
                                // the kept container.
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnDocumentTitleChanged
        /// </summary>
        public void add_OnDocumentTitleChanged (IEdgeControlEvents_OnDocumentTitleChangedEventHandler A_1)
        {
            try
            {
                // Taking the lock before the null test keeps two threads from both seeing null and
                // each running Init, which would replace one list with another.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // The out cookie is written before it is copied onto the helper; if Advise throws,
                // the local is never used.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // Stored only after Advise has returned a cookie, so this helper carries both
                // pieces that remove_OnDocumentTitleChanged will need.
                eventSink.m_OnDocumentTitleChangedDelegate = A_1;
                // Appended at the end; the position does not matter to any remove except as the
                // scan order among equal handlers.
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnDocumentTitleChanged
        /// </summary>
        public void remove_OnDocumentTitleChanged (IEdgeControlEvents_OnDocumentTitleChangedEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // Example: with [ZoomFactorChanged z, DocumentTitleChanged d], removing d
                    // reads 2. Index 0 has no OnDocumentTitleChanged handler and is skipped; index
                    // 1 matches, is removed and unadvised, and the connection point stays for z.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        if (((null != eventSinkHelper.m_OnDocumentTitleChangedDelegate) 
                                    && ((eventSinkHelper.m_OnDocumentTitleChangedDelegate == A_1) == true)))
                        {
                            // This is the only mutation of the list in this method, and the loop
                            // ends right after it in both branches below.
                            m_aEventSinkHelpers.RemoveAt(index);
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // At this point the list is empty and no cookie is outstanding on
                                // the connection point, so it can be released.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnZoomFactorChanged
        /// </summary>
        public void add_OnZoomFactorChanged (IEdgeControlEvents_OnZoomFactorChangedEventHandler A_1)
        {
            try
            {
                // Shared lock; every accessor for OnZoomFactorChanged and every other event waits
                // on this same monitor.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                // A fresh helper is made even if an equal OnZoomFactorChanged handler is already
                // listed; duplicates are neither merged nor refused.
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // Each Advise adds a registration on the COM side. Its count matches the number of
                // listed helpers only because an entry is added here exactly when Advise succeeds.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // The handler is kept in the helper rather than in an event field on this class,
                // so the helper list is the only place handlers live.
                eventSink.m_OnZoomFactorChangedDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnZoomFactorChanged
        /// </summary>
        public void remove_OnZoomFactorChanged (IEdgeControlEvents_OnZoomFactorChangedEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                // Without a list there is no registration to end; an unmatched remove and a remove
                // after teardown behave the same way.
                if ((null != m_aEventSinkHelpers))
                {
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // If several equal OnZoomFactorChanged handlers were added, each remove
                        // call ends just one of them, starting with the earliest added.
                        if (((null != eventSinkHelper.m_OnZoomFactorChangedDelegate) 
                                    && ((eventSinkHelper.m_OnZoomFactorChangedDelegate == A_1) == true)))
                        {
                            m_aEventSinkHelpers.RemoveAt(index);
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            // Counts from before RemoveAt: 2 or more means at least one helper
                            // remains, possibly for another event, and still needs the connection
                            // point.
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // Releases the connection point once the last cookie has been
                                // unadvised; the container itself is not released and remains
                                // usable by Init.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnProcessFailed
        /// </summary>
        public void add_OnProcessFailed (IEdgeControlEvents_OnProcessFailedEventHandler A_1)
        {
            try
            {
                // The same monitor guards Init here, so m_ConnectionPoint and m_aEventSinkHelpers
                // are always read and written under one lock.
                System.Threading.Monitor.Enter(this);
                // On the first subscription of any event, or the first after a full teardown, the
                // connection point is looked up again at this point.
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // The helper registers with the same connection point that all other subscriptions
                // use; a separate connection point is not requested per event.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // Marks this helper as an OnProcessFailed subscription; remove_OnProcessFailed
                // matches on this field alone.
                eventSink.m_OnProcessFailedDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnProcessFailed
        /// </summary>
        public void remove_OnProcessFailed (IEdgeControlEvents_OnProcessFailedEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // Snapshot of the total count across all events. Combined with the break after
                    // removal, it keeps the indexing within the list's bounds.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // No match leaves the list and the connection point untouched; the loop
                        // simply runs to helperCount and the lock is released.
                        if (((null != eventSinkHelper.m_OnProcessFailedDelegate) 
                                    && ((eventSinkHelper.m_OnProcessFailedDelegate == A_1) == true)))
                        {
                            // Example: with [ProcessFailed p, ProcessFailed p, TabOut t], removing
                            // p reads 3, removes index 0, unadvises its cookie and breaks, leaving
                            // [ProcessFailed p, TabOut t].
                            m_aEventSinkHelpers.RemoveAt(index);
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // Only the single-helper case releases the connection point; with
                                // 2 or more helpers the break above keeps it for the rest.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnWebMessageReceived
        /// </summary>
        public void add_OnWebMessageReceived (IEdgeControlEvents_OnWebMessageReceivedEventHandler A_1)
        {
            try
            {
                // The lock also covers the list append, since ArrayList is not safe for concurrent
                // writers.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // Advise hands the helper object itself to the COM object. The registration then
                // lasts until remove_OnWebMessageReceived unadvises this cookie or the connection
                // point is released.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // One delegate per helper: a second OnWebMessageReceived handler needs another add
                // call and gets another helper.
                eventSink.m_OnWebMessageReceivedDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnWebMessageReceived
        /// </summary>
        public void remove_OnWebMessageReceived (IEdgeControlEvents_OnWebMessageReceivedEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // Taken once; the value equals the number of helpers listed across all events
                    // when the remove started.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // Only helpers whose OnWebMessageReceived field is non-null are compared,
                        // so a helper for any other event can never be removed by this method.
                        if (((null != eventSinkHelper.m_OnWebMessageReceivedDelegate) 
                                    && ((eventSinkHelper.m_OnWebMessageReceivedDelegate == A_1) == true)))
                        {
                            m_aEventSinkHelpers.RemoveAt(index);
                            // The cookie being unadvised belongs to the helper just removed from
                            // the list, not to any other subscription.
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // After this call, m_ConnectionPoint is set to null and
                                // m_aEventSinkHelpers too, and only the container stays
                                // referenced.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnPermissionRequested
        /// </summary>
        public void add_OnPermissionRequested (IEdgeControlEvents_OnPermissionRequestedEventHandler A_1)
        {
            try
            {
                // Entered before any field is read, so the decision to call Init is made under the
                // lock.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                // The helper is created unconditionally; no lookup is made for an existing
                // subscription with the same OnPermissionRequested handler.
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // Unlike the remove path, no count check is made here; each add adds exactly one
                // registration, however many already exist.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // A null A_1 is stored as null, making this helper one that
                // remove_OnPermissionRequested will never match.
                eventSink.m_OnPermissionRequestedDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnPermissionRequested
        /// </summary>
        public void remove_OnPermissionRequested (IEdgeControlEvents_OnPermissionRequestedEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // The loop runs over every helper, comparing only those whose
                    // OnPermissionRequested field is set, until the first match or the end.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        if (((null != eventSinkHelper.m_OnPermissionRequestedDelegate) 
                                    && ((eventSinkHelper.m_OnPermissionRequestedDelegate == A_1) == true)))
                        {
                            // Example: with [PermissionRequested q], the removal reads 1, so after
                            // RemoveAt and Unadvise the else branch releases the connection point
                            // and nulls both fields.
                            m_aEventSinkHelpers.RemoveAt(index);
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            // The decision uses the pre-removal count, so it is evaluated only
                            // after the entry is gone and its registration ended.
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // Because teardown nulls the fields while still holding the lock,
                                // no other accessor can see a released connection point with a
                                // non-null field.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnScriptDialogOpening
        /// </summary>
        public void add_OnScriptDialogOpening (IEdgeControlEvents_OnScriptDialogOpeningEventHandler A_1)
        {
            try
            {
                // Holding the lock across the whole body means a concurrent remove cannot release
                // the connection point between Init and Advise.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                // Built before Advise because Advise needs the listener object; its cookie and
                // delegate are filled in afterwards.
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // Sets only the OnScriptDialogOpening field, keeping this helper distinct from
                // helpers made by other add methods even when they hold the same delegate.
                eventSink.m_OnScriptDialogOpeningDelegate = A_1;
                // After this, the list and the COM registrations have grown by one together.
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnScriptDialogOpening
        /// </summary>
        public void remove_OnScriptDialogOpening (IEdgeControlEvents_OnScriptDialogOpeningEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // A stale count would be a concern only if the loop kept running after
                    // RemoveAt, which it never does.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // Equal delegates match even when they are different objects; identical
                        // references match as well.
                        if (((null != eventSinkHelper.m_OnScriptDialogOpeningDelegate) 
                                    && ((eventSinkHelper.m_OnScriptDialogOpeningDelegate == A_1) == true)))
                        {
                            // The helper is dropped from the list first, then its registration is
                            // ended below using the helper kept in the local variable.
                            m_aEventSinkHelpers.RemoveAt(index);
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // The final removal frees the connection point; a later
                                // add_OnScriptDialogOpening or any other add runs Init again.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnNewWindowRequested
        /// </summary>
        public void add_OnNewWindowRequested (IEdgeControlEvents_OnNewWindowRequestedEventHandler A_1)
        {
            try
            {
                // The instance lock is released by the finally whatever path the body takes.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    // Init runs here at most once per lifecycle of the connection point, because
                    // it sets m_ConnectionPoint to non-null and only teardown clears it again.
                    Init();
                }
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // One registration per call; cookies from earlier calls are unaffected.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // A combined delegate is stored as one value, so it can only be removed by passing
                // an equal combined delegate.
                eventSink.m_OnNewWindowRequestedDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnNewWindowRequested
        /// </summary>
        public void remove_OnNewWindowRequested (IEdgeControlEvents_OnNewWindowRequestedEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                // Guards the empty state: neither Count nor the connection point is touched when
                // no subscription exists.
                if ((null != m_aEventSinkHelpers))
                {
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // A helper added with a null handler is passed over here because of the
                        // null check, so it stays listed and advised.
                        if (((null != eventSinkHelper.m_OnNewWindowRequestedDelegate) 
                                    && ((eventSinkHelper.m_OnNewWindowRequestedDelegate == A_1) == true)))
                        {
                            m_aEventSinkHelpers.RemoveAt(index);
                            // Ends the COM registration for exactly this helper; the other
                            // helpers' cookies stay valid.
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // Teardown happens only on the final removal across all events; a
                                // list with helpers for other events keeps the connection point
                                // alive.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnWebViewCreated
        /// </summary>
        public void add_OnWebViewCreated (IEdgeControlEvents_OnWebViewCreatedEventHandler A_1)
        {
            try
            {
                // The same monitor as every other accessor, so subscriptions to OnWebViewCreated
                // are ordered with all other subscription changes.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    // The container from the constructor is queried here, not the constructor
                    // argument, which is not kept in any other form.
                    Init();
                }
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // Registration happens before the helper is listed, so a throwing Advise leaves
                // the list unchanged.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // The helper now carries both the cookie and the OnWebViewCreated handler, the two
                // things remove_OnWebViewCreated needs.
                eventSink.m_OnWebViewCreatedDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnWebViewCreated
        /// </summary>
        public void remove_OnWebViewCreated (IEdgeControlEvents_OnWebViewCreatedEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // Example: an empty list cannot be seen here, because teardown replaces it
                    // with null; the smallest count reaching the loop is 1.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // The null check first picks out OnWebViewCreated helpers; equality then
                        // picks the one holding this handler.
                        if (((null != eventSinkHelper.m_OnWebViewCreatedDelegate) 
                                    && ((eventSinkHelper.m_OnWebViewCreatedDelegate == A_1) == true)))
                        {
                            m_aEventSinkHelpers.RemoveAt(index);
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            // A count above 1 before the removal guarantees at least one helper
                            // remains, so the connection point must stay.
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // The released connection point is never used again, since the
                                // field is nulled on the next step and only Init sets it anew.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnQueryFinished
        /// </summary>
        public void add_OnQueryFinished (IEdgeControlEvents_OnQueryFinishedEventHandler A_1)
        {
            try
            {
                // Locking before the null test prevents two first subscriptions from each creating
                // a list and losing one of them.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                // Each call creates a separate helper, so adding the same OnQueryFinished handler
                // twice registers it twice.
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // The cookie returned here is the only key to this registration; losing the helper
                // would leave no way to unadvise it.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // Sets the single field that links this helper to OnQueryFinished; the remove
                // method searches on it.
                eventSink.m_OnQueryFinishedDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnQueryFinished
        /// </summary>
        public void remove_OnQueryFinished (IEdgeControlEvents_OnQueryFinishedEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // The count includes helpers for every event, so removing the last
                    // OnQueryFinished handler leaves the connection point alone while other
                    // subscriptions exist.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // Compared by delegate value; a handler that was never added, or was
                        // already removed, simply finds no match.
                        if (((null != eventSinkHelper.m_OnQueryFinishedDelegate) 
                                    && ((eventSinkHelper.m_OnQueryFinishedDelegate == A_1) == true)))
                        {
                            // Removes the earliest matching helper; any later duplicate of the
                            // same OnQueryFinished handler stays registered.
                            m_aEventSinkHelpers.RemoveAt(index);
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // Drops this wrapper's hold on the connection point once the list
                                // is empty; the nulls after it let Init rebuild state on demand.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnWebResourceRequested
        /// </summary>
        public void add_OnWebResourceRequested (IEdgeControlEvents_OnWebResourceRequestedEventHandler A_1)
        {
            try
            {
                // The lock ensures a concurrent remove cannot null m_aEventSinkHelpers between
                // Init and the Add below.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                // A new helper is made for every OnWebResourceRequested subscription, with no
                // sharing between subscriptions.
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // Advise is what makes the COM object aware of the helper; until it returns, the
                // helper is not registered.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // The handler is stored without a check; whatever A_1 holds, including null, is
                // what remove_OnWebResourceRequested will compare against.
                eventSink.m_OnWebResourceRequestedDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnWebResourceRequested
        /// </summary>
        public void remove_OnWebResourceRequested (IEdgeControlEvents_OnWebResourceRequestedEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // Example: with [WebResourceRequested w, WebResourceRequested w, GotFocus g],
                    // two calls removing w are needed before only g remains; the connection point
                    // is kept throughout.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // The explicit null test guards the equality check and filters out helpers
                        // for other events in one condition.
                        if (((null != eventSinkHelper.m_OnWebResourceRequestedDelegate) 
                                    && ((eventSinkHelper.m_OnWebResourceRequestedDelegate == A_1) == true)))
                        {
                            m_aEventSinkHelpers.RemoveAt(index);
                            // Called right after RemoveAt; both steps belong to this one removal
                            // and run under the lock.
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // The last subscription is gone, so the connection point is
                                // released and the state returns to what it was before the first
                                // add.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnDevtoolsEvent
        /// </summary>
        public void add_OnDevtoolsEvent (IEdgeControlEvents_OnDevtoolsEventEventHandler A_1)
        {
            try
            {
                // Every accessor enters this monitor first, so only one subscription change runs
                // at a time.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    // Runs only when no connection point is held, that is, on the first add ever
                    // or the first after a full teardown.
                    Init();
                }
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // The new registration is independent of any existing one, so earlier
                // OnDevtoolsEvent handlers keep their own cookies.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // Only this field is set. A helper therefore belongs to exactly one event and
                // holds exactly one handler.
                eventSink.m_OnDevtoolsEventDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnDevtoolsEvent
        /// </summary>
        public void remove_OnDevtoolsEvent (IEdgeControlEvents_OnDevtoolsEventEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // Snapshot taken before any change; the loop ends after its only RemoveAt, so
                    // the snapshot stays valid for indexing.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // Handlers for other events never match here, even if they are the same
                        // delegate as A_1, because their OnDevtoolsEvent field is not set.
                        if (((null != eventSinkHelper.m_OnDevtoolsEventDelegate) 
                                    && ((eventSinkHelper.m_OnDevtoolsEventDelegate == A_1) == true)))
                        {
                            m_aEventSinkHelpers.RemoveAt(index);
                            // Unadvise receives the cookie that add_OnDevtoolsEvent stored, ending
                            // just this helper's registration.
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // Reached only when the removed OnDevtoolsEvent helper was the
                                // last listed; the connection point has no sinks left.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnContainsFullScreenElementChanged
        /// </summary>
        public void add_OnContainsFullScreenElementChanged (IEdgeControlEvents_OnContainsFullScreenElementChangedEventHandler A_1)
        {
            try
            {
                // Held for the whole add, so the connection point used by Advise is the one that
                // Init just stored or that an earlier add stored.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                // Every subscription gets its own helper, so the list length equals the number of
                // successful add calls not yet removed.
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // Registers this helper with the COM object; the returned cookie identifies it for
                // the later Unadvise.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // The only event field set on this helper, which keeps
                // remove_OnContainsFullScreenElementChanged from confusing it with other events'
                // helpers.
                eventSink.m_OnContainsFullScreenElementChangedDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnContainsFullScreenElementChanged
        /// </summary>
        public void remove_OnContainsFullScreenElementChanged (IEdgeControlEvents_OnContainsFullScreenElementChangedEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // Example: with [ContainsFullScreenElementChanged c, OnMenuShortcut m],
                    // removing c reads 2, removes index 0 and breaks, leaving [m] with the
                    // connection point still held.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // Matching needs a non-null field and an equal delegate; anything else is
                        // passed over and the loop moves on.
                        if (((null != eventSinkHelper.m_OnContainsFullScreenElementChangedDelegate) 
                                    && ((eventSinkHelper.m_OnContainsFullScreenElementChangedDelegate == A_1) == true)))
                        {
                            m_aEventSinkHelpers.RemoveAt(index);
                            // The cookie came from this helper's own Advise call, so only this
                            // registration ends.
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // With no helper remaining, the connection point is released; the
                                // container kept since construction lets the next add start again.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnAcceleratorKeyPressed
        /// </summary>
        public void add_OnAcceleratorKeyPressed (IEdgeControlEvents_OnAcceleratorKeyPressedEventHandler A_1)
        {
            try
            {
                // The lock keeps the list and the COM registrations in step when several threads
                // subscribe at once.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                // A separate helper for each call; repeated adds of one OnAcceleratorKeyPressed
                // handler are kept as separate subscriptions.
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // After Advise, this helper is registered with the COM object under its own
                // cookie.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // The stored handler is what a later remove_OnAcceleratorKeyPressed compares
                // against using delegate equality.
                eventSink.m_OnAcceleratorKeyPressedDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnAcceleratorKeyPressed
        /// </summary>
        public void remove_OnAcceleratorKeyPressed (IEdgeControlEvents_OnAcceleratorKeyPressedEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // The total count across all events decides teardown later, not the number of
                    // OnAcceleratorKeyPressed handlers.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // Only the first equal handler is matched; the break statements below keep
                        // the loop from matching a second one.
                        if (((null != eventSinkHelper.m_OnAcceleratorKeyPressedDelegate) 
                                    && ((eventSinkHelper.m_OnAcceleratorKeyPressedDelegate == A_1) == true)))
                        {
                            m_aEventSinkHelpers.RemoveAt(index);
                            // Unadvising after RemoveAt is safe here because the helper is still
                            // held in the local variable.
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // A release happens only after the last registration has ended, so
                                // no advised sink remains on the released connection point.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnMenuShortcut
        /// </summary>
        public void add_OnMenuShortcut (IEdgeControlEvents_OnMenuShortcutEventHandler A_1)
        {
            try
            {
                // The whole add runs under the instance lock, so Init, Advise and Add are seen by
                // other accessors only as finished.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                // Created per call; the helper serves only this OnMenuShortcut subscription.
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // One registration per helper; the cookie is kept on the helper for
                // remove_OnMenuShortcut.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // Setting only this field keeps the OnMenuShortcut helper separate from helpers
                // that other add methods create.
                eventSink.m_OnMenuShortcutDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnMenuShortcut
        /// </summary>
        public void remove_OnMenuShortcut (IEdgeControlEvents_OnMenuShortcutEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // Read before the scan; the break right after the removal keeps it from being
                    // used as a bound on a shorter list.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // Equal delegates are matched by target and method, so an equal but
                        // separately built OnMenuShortcut handler removes the stored one.
                        if (((null != eventSinkHelper.m_OnMenuShortcutDelegate) 
                                    && ((eventSinkHelper.m_OnMenuShortcutDelegate == A_1) == true)))
                        {
                            m_aEventSinkHelpers.RemoveAt(index);
                            // Ends the COM registration whose cookie add_OnMenuShortcut stored on
                            // this helper.
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // Teardown on the final removal; the nulls that follow are what
                                // make the next add call Init.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnUserRefresh
        /// </summary>
        public void add_OnUserRefresh (IEdgeControlEvents_OnUserRefreshEventHandler A_1)
        {
            try
            {
                // The instance lock is held here for the whole add, as in every other accessor.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                // Each OnUserRefresh subscription gets its own helper and registration, even when
                // the handler is a duplicate.
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // Advise returns the registration cookie through the out parameter, and it is
                // stored on the helper next.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // Only the OnUserRefresh field is set, so this helper is found only by
                // remove_OnUserRefresh.
                eventSink.m_OnUserRefreshDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnUserRefresh
        /// </summary>
        public void remove_OnUserRefresh (IEdgeControlEvents_OnUserRefreshEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // Example: with [UserRefresh u], removing a different handler v reads 1, finds
                    // no match, and leaves the list and the connection point unchanged.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // A helper created with a null OnUserRefresh handler fails this test and
                        // is never removed by this method.
                        if (((null != eventSinkHelper.m_OnUserRefreshDelegate) 
                                    && ((eventSinkHelper.m_OnUserRefreshDelegate == A_1) == true)))
                        {
                            m_aEventSinkHelpers.RemoveAt(index);
                            // Ends the registration of the helper just taken out of the list;
                            // other helpers stay advised.
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // Only the last removal across all events releases the connection
                                // point, since every helper shares it.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnScreenCaptured
        /// </summary>
        public void add_OnScreenCaptured (IEdgeControlEvents_OnScreenCapturedEventHandler A_1)
        {
            try
            {
                // The same monitor that guards every other accessor, so screen-capture
                // subscriptions are ordered with all others.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                // A helper for each call; earlier OnScreenCaptured subscriptions are not reused.
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // The helper is registered before it is listed, so the list never holds a helper
                // without a cookie.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // Sets the one field by which remove_OnScreenCaptured later finds this helper.
                eventSink.m_OnScreenCapturedDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnScreenCaptured
        /// </summary>
        public void remove_OnScreenCaptured (IEdgeControlEvents_OnScreenCapturedEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // The count covers all events; a value of 1 here means this might be the very
                    // last subscription.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // The null test passes over helpers for other events; equality then finds
                        // the one holding this handler.
                        if (((null != eventSinkHelper.m_OnScreenCapturedDelegate) 
                                    && ((eventSinkHelper.m_OnScreenCapturedDelegate == A_1) == true)))
                        {
                            m_aEventSinkHelpers.RemoveAt(index);
                            // Uses the cookie stored by add_OnScreenCaptured for this helper,
                            // ending only its registration.
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // The release comes after Unadvise, so the last registration has
                                // ended before the connection point is let go.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnHistoryChanged
        /// </summary>
        public void add_OnHistoryChanged (IEdgeControlEvents_OnHistoryChangedEventHandler A_1)
        {
            try
            {
                // Locking first means the null test and any Init that follows see a consistent
                // m_ConnectionPoint.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                // Each add gets a new helper, so the number of helpers grows by one per
                // OnHistoryChanged subscription.
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // Each Advise returns a separate cookie, kept on this helper for the later
                // Unadvise.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // The only event field set, so this helper is visible to remove_OnHistoryChanged
                // alone.
                eventSink.m_OnHistoryChangedDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnHistoryChanged
        /// </summary>
        public void remove_OnHistoryChanged (IEdgeControlEvents_OnHistoryChangedEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // Example: with [HistoryChanged a, HistoryChanged b, ContentLoading c],
                    // removing b reads 3, skips index 0 since a does not equal b, removes index 1
                    // and breaks.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // Both conditions must hold; a helper from another add method has a null
                        // OnHistoryChanged field and is skipped.
                        if (((null != eventSinkHelper.m_OnHistoryChangedDelegate) 
                                    && ((eventSinkHelper.m_OnHistoryChangedDelegate == A_1) == true)))
                        {
                            m_aEventSinkHelpers.RemoveAt(index);
                            // The helper's own cookie ends its registration; later indexes, now
                            // shifted down, are never visited.
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // With the list empty, the connection point is released; both
                                // fields are nulled next so state matches a new instance.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnContentLoading
        /// </summary>
        public void add_OnContentLoading (IEdgeControlEvents_OnContentLoadingEventHandler A_1)
        {
            try
            {
                // Shared lock; OnContentLoading subscriptions cannot interleave with any other add
                // or remove.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                // A fresh helper each time; duplicates of the same handler become separate listed
                // entries.
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // Registration on the shared connection point; the cookie will be needed by
                // remove_OnContentLoading.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // The helper is tied to OnContentLoading by this field alone.
                eventSink.m_OnContentLoadingDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnContentLoading
        /// </summary>
        public void remove_OnContentLoading (IEdgeControlEvents_OnContentLoadingEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // Snapshot of the count across all events, used both as the loop bound and for
                    // the teardown choice.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // The stored handler is compared by value with A_1; the first equal one
                        // found ends the search.
                        if (((null != eventSinkHelper.m_OnContentLoadingDelegate) 
                                    && ((eventSinkHelper.m_OnContentLoadingDelegate == A_1) == true)))
                        {
                            m_aEventSinkHelpers.RemoveAt(index);
                            // Ends exactly the registration made by the matching
                            // add_OnContentLoading call.
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // Final removal across all events; the connection point is
                                // released and must be fetched again by a later add.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnWindowCloseRequested
        /// </summary>
        public void add_OnWindowCloseRequested (IEdgeControlEvents_OnWindowCloseRequestedEventHandler A_1)
        {
            try
            {
                // The lock is held across Init, Advise and Add so other threads see the
                // subscription either fully made or not at all.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                // A new helper per subscription; adding the same OnWindowCloseRequested handler
                // again registers it again.
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // The registration happens here, on the same connection point as every other
                // helper.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // The field that remove_OnWindowCloseRequested filters on; other event fields play
                // no part.
                eventSink.m_OnWindowCloseRequestedDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnWindowCloseRequested
        /// </summary>
        public void remove_OnWindowCloseRequested (IEdgeControlEvents_OnWindowCloseRequestedEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // The count includes helpers for every event; only the removal of the very
                    // last one triggers teardown below.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // A helper holding a different handler, or none for this event, is passed
                        // over without side effects.
                        if (((null != eventSinkHelper.m_OnWindowCloseRequestedDelegate) 
                                    && ((eventSinkHelper.m_OnWindowCloseRequestedDelegate == A_1) == true)))
                        {
                            m_aEventSinkHelpers.RemoveAt(index);
                            // The cookie read here was set by the add that created this helper, so
                            // exactly that registration ends.
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // Release follows the last Unadvise; the container stays
                                // referenced so Init can run on the next add.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnErrorInAsyncTask
        /// </summary>
        public void add_OnErrorInAsyncTask (IEdgeControlEvents_OnErrorInAsyncTaskEventHandler A_1)
        {
            try
            {
                // The instance lock guards all shared fields for the length of this add.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                // One helper for each add call; the OnErrorInAsyncTask handler gets its own
                // registration.
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // Advise returns the cookie for this registration; it is copied onto the helper on
                // the next step.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // Sets the only field that marks this helper as an OnErrorInAsyncTask
                // subscription.
                eventSink.m_OnErrorInAsyncTaskDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnErrorInAsyncTask
        /// </summary>
        public void remove_OnErrorInAsyncTask (IEdgeControlEvents_OnErrorInAsyncTaskEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // Example: with [ErrorInAsyncTask e], removing e reads 1, so the else branch
                    // below releases the connection point and nulls both fields.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // Matching uses delegate value equality after the null check, as in every
                        // remove method of this class.
                        if (((null != eventSinkHelper.m_OnErrorInAsyncTaskDelegate) 
                                    && ((eventSinkHelper.m_OnErrorInAsyncTaskDelegate == A_1) == true)))
                        {
                            m_aEventSinkHelpers.RemoveAt(index);
                            // Unadvises only this helper; any remaining helpers keep their
                            // registrations.
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // The last subscription of any kind is gone, so the connection
                                // point is released.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnCreatingWebViewEnvironment
        /// </summary>
        public void add_OnCreatingWebViewEnvironment (IEdgeControlEvents_OnCreatingWebViewEnvironmentEventHandler A_1)
        {
            try
            {
                // Taken before reading any field, so the test and the Init that may follow happen
                // atomically with respect to other accessors.
                System.Threading.Monitor.Enter(this);
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                // A separate helper per call; repeated OnCreatingWebViewEnvironment subscriptions
                // do not share one.
                IEdgeControlEvents_SinkHelper eventSink = new IEdgeControlEvents_SinkHelper();
                int cookie;
                // Registers the helper; the cookie links this registration to the helper for
                // remove_OnCreatingWebViewEnvironment.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                // This field alone links the helper to OnCreatingWebViewEnvironment; the remove
                // method filters on it.
                eventSink.m_OnCreatingWebViewEnvironmentDelegate = A_1;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Add/Remove EventHandler for OnCreatingWebViewEnvironment
        /// </summary>
        public void remove_OnCreatingWebViewEnvironment (IEdgeControlEvents_OnCreatingWebViewEnvironmentEventHandler A_1)
        {
            try
            {
                System.Threading.Monitor.Enter(this);
                if ((null != m_aEventSinkHelpers))
                {
                    // Read once; the loop breaks after its single removal, so indexes stay within
                    // the list.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index;
                    for (index = 0; (index < helperCount); index = (index + 1))
                    {
                        IEdgeControlEvents_SinkHelper eventSinkHelper = ((IEdgeControlEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // Only helpers whose OnCreatingWebViewEnvironment field holds an equal
                        // delegate match; no match leaves everything unchanged.
                        if (((null != eventSinkHelper.m_OnCreatingWebViewEnvironmentDelegate) 
                                    && ((eventSinkHelper.m_OnCreatingWebViewEnvironmentDelegate == A_1) == true)))
                        {
                            m_aEventSinkHelpers.RemoveAt(index);
                            // Ends the COM registration made for this helper when it was added.
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if ((helperCount > 1))
                            {
                                break;
                            }
                            else
                            {
                                // Once no helper remains, the connection point is released; the
                                // nulls below make the next add run Init.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        /// <summary>
        /// Stores the source object without querying it further; nothing is read from the container
        /// until the first add runs Init.
        /// </summary>
        public IEdgeControlEvents_EventProvider(object A_1)
        {
            // The cast fails with InvalidCastException if A_1 does not expose
            // IConnectionPointContainer. A null A_1 passes the cast, and the failure comes only
            // when Init uses the container.
            m_ConnectionPointContainer = ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(A_1));
        }
        /// <summary>
        /// Ends the object's finalization work on the calling thread. Dispose itself touches none
        /// of the fields directly.
        /// </summary>
        public void Dispose()
        {
            // MethodInfo.Invoke dispatches Finalize virtually on this instance, so any Finalize
            // override the class has runs now.
            typeof(object).GetMethod("Finalize", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(this, null);
            // Keeps the garbage collector from running the finalizer a second time after it was
            // just invoked explicitly.
            System.GC.SuppressFinalize(this);
        }
    }
}
#pragma warning restore 1591
