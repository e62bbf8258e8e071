/*
 * Connects .NET handler methods to a COM connection point for a long list of browser events. The
 * constructor keeps the event source as an IConnectionPointContainer. The first add call runs
 * Init, which looks up one connection point by a fixed interface GUID and creates the shared sink
 * list. Each add method creates its own INativeBrowserEvents_SinkHelper, advises it on that
 * connection point, and stores the returned cookie and the handler on the helper before appending
 * it to the list. Each remove method unadvises the first helper whose field for that event equals
 * the handler; once the list is empty it releases the connection point and clears both fields, so
 * the next add starts over. All add and remove methods lock on the provider instance.
 */
namespace BrowserUtil {
    using System;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;
    using System.Collections;
    using System.Security.Permissions;
    
    internal sealed partial class INativeBrowserEvents_EventProvider : INativeBrowserEvents_Event, IDisposable {
        /// <summary>
        /// Event source taken from the constructor argument. Init queries it for the connection
        /// point every time the provider starts from the cleared state. Nothing in this class
        /// releases or resets this field, so it outlives every teardown of the connection point.
        /// </summary>
        private IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Every live sink helper for every event, in the order the helpers were added. It is null
        /// before the first add and again after the last remove. Its total count, not a per-event
        /// count, decides when the connection point is released.
        /// </summary>
        private ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Connection point on which every sink helper is advised. A null value is the signal the
        /// add methods use to run Init. It is released through Marshal.ReleaseComObject and set to
        /// null only when the last helper of any event is removed.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;
        /// <summary>
        /// Looks up the connection point for the GUID below and starts an empty sink list. It is
        /// called only from the add methods, under the instance lock, and only when
        /// m_ConnectionPoint is null. If FindConnectionPoint throws, m_ConnectionPoint stays null,
        /// so the next add tries the lookup again.
        /// </summary>
        private void Init() {
            IConnectionPoint tempConnectionPoint = null;
            // These sixteen bytes are the interface ID passed to FindConnectionPoint. The
            // Guid(byte[]) constructor reads the first three groups little-endian, so the byte
            // order here differs from the order in the printed GUID text.
            Guid connectionPointGuid = new Guid(new byte[] {
                        0x5a,
                        0xe5,
                        0x9c,
                        0x25,
                        0x98,
                        0x96,
                        0x61,
                        0x4e,
                        0xa9,
                        0x78,
                        0xab,
                        0x93,
                        0x2c,
                        0x70,
                        0xf8,
                        0x16});
            // The result goes into a local first and is copied into the field only after the call
            // returns. The field therefore changes only when a lookup completes.
            m_ConnectionPointContainer.FindConnectionPoint(ref connectionPointGuid, out tempConnectionPoint);
            m_ConnectionPoint = tempConnectionPoint;
            // Init creates a fresh list each time it runs. After a full teardown the old helpers
            // are gone and the new list starts at zero.
            m_aEventSinkHelpers = new ArrayList();
        }
        /// <summary>
        /// Subscribes a StatusTextChange handler. It creates a dedicated sink helper, advises it on
        /// the shared connection point, and records the cookie and the handler on it. The first add
        /// of any event also runs Init. The same pattern repeats in every add method below; only
        /// the delegate field set on the helper differs.
        /// </summary>
        public void add_StatusTextChange(INativeBrowserEvents_StatusTextChangeEventHandler handler) {
            // Locking the instance keeps the null check, Init, Advise and the list append
            // together. Two threads adding at the same time cannot both run Init or interleave
            // their writes to the list.
            lock (this) {
                // A null connection point means either that no handler has been added yet or that
                // the last one was removed. In both cases the list is also null and must be
                // rebuilt before Add is called on it.
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                // Each registration gets its own helper, even when the same handler is added
                // twice. The connection point therefore holds one advise per add call.
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                // Advise hands the helper to the event source and returns the cookie that Unadvise
                // needs later. If Advise throws, the helper never reaches the list, but anything
                // Init set up in this call stays in place.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                // The cookie is kept on the helper itself. The remove methods find a helper by its
                // delegate and then need this number to unadvise it.
                eventSink.m_dwCookie = cookie;
                // Only this event's delegate field is assigned here. The remove methods for other
                // events test their own field, so this helper is matched only by
                // remove_StatusTextChange.
                eventSink.m_StatusTextChangeDelegate = handler;
                // The helper is appended last, so list order follows add order. A later remove
                // therefore matches the earliest-added equal handler first.
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one StatusTextChange registration. It scans the shared list from the start,
        /// unadvises the first helper whose StatusTextChange field equals the handler, and releases
        /// the connection point if that helper was the only one left. Every remove method below
        /// follows the same steps for its own field.
        /// </summary>
        public void remove_StatusTextChange(INativeBrowserEvents_StatusTextChangeEventHandler handler) {
            // The same instance lock as the add methods, so a remove cannot run while an add is
            // between Init and the list append.
            lock (this) {
                // A null list means nothing has been added yet, or the last helper was already
                // removed. The call then does nothing and raises no error.
                if ((m_aEventSinkHelpers != null)) {
                    // len is the count before any removal. It tells the branch below whether the
                    // matched helper was the last one.
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        // Only helpers that carry a StatusTextChange delegate are candidates.
                        // Delegate.Equals compares target and method, so a new delegate built from
                        // the same instance and method also matches. A null handler never matches.
                        if (((sink.m_StatusTextChangeDelegate != null)
                                    && sink.m_StatusTextChangeDelegate.Equals(handler))) {
                            // Only the first match is removed. A handler added three times needs
                            // three remove calls.
                            m_aEventSinkHelpers.RemoveAt(i);
                            // The cookie stored at add time identifies this helper's advise on the
                            // connection point.
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            // Example: with one StatusTextChange helper and one TitleChange
                            // helper, len is 2, so this branch breaks and keeps the connection
                            // point for the TitleChange helper. With len 1 the list is now empty
                            // and the else branch tears down.
                            if ((len > 1)) {
                                // The break is needed because len is not updated after RemoveAt.
                                // Continuing the loop could index one slot past the shortened
                                // list.
                                break;
                            }
                            else {
                                // Drops the runtime's reference to the connection point. This
                                // happens only when no helper remains advised on it.
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                // Nulling both fields returns the provider to its starting state.
                                // The next add of any event runs Init again and gets a fresh
                                // connection point and list.
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers a ProgressChange handler through a new sink helper. The handler goes into the
        /// helper's ProgressChange field, which is the only field remove_ProgressChange checks. To
        /// undo the registration, pass the same delegate, or an equal one, to
        /// remove_ProgressChange.
        /// </summary>
        public void add_ProgressChange(INativeBrowserEvents_ProgressChangeEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                // A new helper per call means two add_ProgressChange calls with one handler
                // produce two advises with two distinct cookies.
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_ProgressChangeDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the earliest ProgressChange helper whose delegate equals the handler. Example:
        /// list [ProgressChange(h), TitleChange(g), ProgressChange(h)]; remove_ProgressChange(h)
        /// removes index 0 and unadvises its cookie. len was 3, so the connection point stays and
        /// one ProgressChange(h) remains.
        /// </summary>
        public void remove_ProgressChange(INativeBrowserEvents_ProgressChangeEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_ProgressChangeDelegate != null)
                                    && sink.m_ProgressChangeDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds a CommandStateChange handler under the instance lock. If Advise throws, nothing is
        /// appended and the exception reaches the caller. A connection point that Init found in the
        /// same call stays stored with an empty list.
        /// </summary>
        public void add_CommandStateChange(INativeBrowserEvents_CommandStateChangeEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_CommandStateChangeDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Unadvises one CommandStateChange registration. The release test counts helpers of every
        /// event, so removing the last CommandStateChange handler keeps the connection point alive
        /// while any other event still has a helper in the list.
        /// </summary>
        public void remove_CommandStateChange(INativeBrowserEvents_CommandStateChangeEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_CommandStateChangeDelegate != null)
                                    && sink.m_CommandStateChangeDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes a DownloadBegin handler. After the first add of any event, this call reuses
        /// the existing connection point and list and only adds one advise and one helper.
        /// </summary>
        public void add_DownloadBegin(INativeBrowserEvents_DownloadBeginEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_DownloadBeginDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one DownloadBegin handler. Calls made before any add, after a full teardown, or
        /// with a handler that was never added all leave the state unchanged.
        /// </summary>
        public void remove_DownloadBegin(INativeBrowserEvents_DownloadBeginEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_DownloadBeginDelegate != null)
                                    && sink.m_DownloadBeginDelegate.Equals(handler))) {
                            // Removal happens before Unadvise. From this point the helper is no
                            // longer reachable from the list, whether or not the Unadvise call
                            // that follows succeeds.
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers a DownloadComplete handler. Like every add method, it stores the handler only
        /// on a fresh helper and not in a shared delegate chain. Each handler therefore keeps its
        /// own COM advise for as long as it stays registered.
        /// </summary>
        public void add_DownloadComplete(INativeBrowserEvents_DownloadCompleteEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_DownloadCompleteDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the first matching DownloadComplete helper. Example: the list holds only
        /// DownloadComplete(h); remove_DownloadComplete(h) sees len 1, unadvises, releases the
        /// connection point and sets both fields to null. The next add of any event calls Init
        /// again.
        /// </summary>
        public void remove_DownloadComplete(INativeBrowserEvents_DownloadCompleteEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_DownloadCompleteDelegate != null)
                                    && sink.m_DownloadCompleteDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds a TitleChange handler. Any add method runs Init when the connection point is null.
        /// A TitleChange subscription made after every earlier handler was removed therefore gets a
        /// freshly looked-up connection point.
        /// </summary>
        public void add_TitleChange(INativeBrowserEvents_TitleChangeEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_TitleChangeDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one TitleChange registration. Only the TitleChange field is compared, so a helper
        /// created by another add method is never removed here, even if its delegate wraps the same
        /// target method.
        /// </summary>
        public void remove_TitleChange(INativeBrowserEvents_TitleChangeEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_TitleChangeDelegate != null)
                                    && sink.m_TitleChangeDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes a PropertyChange handler. The cookie Advise returns is stored on the helper
        /// before the helper joins the list. A helper in the list therefore always has the cookie
        /// its remove method needs.
        /// </summary>
        public void add_PropertyChange(INativeBrowserEvents_PropertyChangeEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_PropertyChangeDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one PropertyChange registration by delegate equality. The loop stops at the
        /// first match, so one call unadvises at most one helper, whatever the number of equal
        /// registrations.
        /// </summary>
        public void remove_PropertyChange(INativeBrowserEvents_PropertyChangeEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_PropertyChangeDelegate != null)
                                    && sink.m_PropertyChangeDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers a BeforeNavigate2 handler with its own sink helper and advise. The handler is
        /// stored in the helper's BeforeNavigate2 field, so remove_BeforeNavigate2 is the only
        /// method that can find it again.
        /// </summary>
        public void add_BeforeNavigate2(INativeBrowserEvents_BeforeNavigate2EventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_BeforeNavigate2Delegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the earliest matching BeforeNavigate2 helper. Example: BeforeNavigate2(a),
        /// BeforeNavigate2(b); remove_BeforeNavigate2(b) skips index 0 because a does not equal b,
        /// removes index 1 and breaks, because len was 2.
        /// </summary>
        public void remove_BeforeNavigate2(INativeBrowserEvents_BeforeNavigate2EventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_BeforeNavigate2Delegate != null)
                                    && sink.m_BeforeNavigate2Delegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds a NewWindow2 handler. The lock on this instance is the same one every add and
        /// remove method takes, so registrations for different events are serialized too.
        /// </summary>
        public void add_NewWindow2(INativeBrowserEvents_NewWindow2EventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_NewWindow2Delegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Unadvises one NewWindow2 registration. If that helper was the only entry in the list,
        /// the shared connection point is released and both fields are reset, whichever events were
        /// subscribed earlier.
        /// </summary>
        public void remove_NewWindow2(INativeBrowserEvents_NewWindow2EventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_NewWindow2Delegate != null)
                                    && sink.m_NewWindow2Delegate.Equals(handler))) {
                            // RemoveAt shifts later entries down one slot. Breaking right after
                            // the removal means the shift never disturbs the scan.
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes a NavigateComplete2 handler. The order of steps matters: Init, then Advise,
        /// then storing cookie and handler, then the append. A helper in the list has always been
        /// advised successfully.
        /// </summary>
        public void add_NavigateComplete2(INativeBrowserEvents_NavigateComplete2EventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_NavigateComplete2Delegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one NavigateComplete2 handler. An unknown handler makes the loop run to len
        /// without a match and return. The connection point and list are left as they were.
        /// </summary>
        public void remove_NavigateComplete2(INativeBrowserEvents_NavigateComplete2EventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_NavigateComplete2Delegate != null)
                                    && sink.m_NavigateComplete2Delegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers a DocumentComplete handler. Adding the same delegate twice creates two
        /// helpers. Each holds its own cookie, and each must be removed by its own
        /// remove_DocumentComplete call.
        /// </summary>
        public void add_DocumentComplete(INativeBrowserEvents_DocumentCompleteEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_DocumentCompleteDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the first DocumentComplete helper whose delegate equals the handler. Example: a
        /// second remove after the first has emptied the list finds m_aEventSinkHelpers null and
        /// returns at once.
        /// </summary>
        public void remove_DocumentComplete(INativeBrowserEvents_DocumentCompleteEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_DocumentCompleteDelegate != null)
                                    && sink.m_DocumentCompleteDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnQuit handler. The new helper's other delegate fields are not set here, so the
        /// remove methods for other events pass over it.
        /// </summary>
        public void add_OnQuit(INativeBrowserEvents_OnQuitEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnQuitDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one OnQuit registration. len counts every helper, not just OnQuit ones. Example:
        /// one OnQuit helper and five DocumentComplete helpers give len 6, so removing the OnQuit
        /// handler keeps the connection point.
        /// </summary>
        public void remove_OnQuit(INativeBrowserEvents_OnQuitEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnQuitDelegate != null)
                                    && sink.m_OnQuitDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an OnVisible handler through a dedicated helper advised on the shared
        /// connection point. The cookie lets remove_OnVisible end exactly this advise later.
        /// </summary>
        public void add_OnVisible(INativeBrowserEvents_OnVisibleEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnVisibleDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one OnVisible handler. If it was the last helper in the list, the connection
        /// point is released through Marshal.ReleaseComObject and set to null together with the
        /// list.
        /// </summary>
        public void remove_OnVisible(INativeBrowserEvents_OnVisibleEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnVisibleDelegate != null)
                                    && sink.m_OnVisibleDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers an OnToolBar handler. When the connection point is null, Init replaces both
        /// shared fields before Advise. A new list is created, and no helper from before a teardown
        /// is carried over.
        /// </summary>
        public void add_OnToolBar(INativeBrowserEvents_OnToolBarEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnToolBarDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the earliest OnToolBar helper equal to the handler. Example: OnToolBar(h) added
        /// at positions 1 and 4 of a five-entry list; the first call removes position 1 and leaves
        /// the one at 4.
        /// </summary>
        public void remove_OnToolBar(INativeBrowserEvents_OnToolBarEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnToolBarDelegate != null)
                                    && sink.m_OnToolBarDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnMenuBar handler. Advise is the only outgoing COM call here unless Init also
        /// runs, in which case FindConnectionPoint comes first.
        /// </summary>
        public void add_OnMenuBar(INativeBrowserEvents_OnMenuBarEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnMenuBarDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one OnMenuBar registration by unadvising its cookie. When the removed helper was
        /// the only one left, the release and the two null assignments also run inside the lock. A
        /// concurrent add then waits and afterwards calls Init.
        /// </summary>
        public void remove_OnMenuBar(INativeBrowserEvents_OnMenuBarEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnMenuBarDelegate != null)
                                    && sink.m_OnMenuBarDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an OnStatusBar handler. The handler is kept only inside the helper, which the
        /// list references until remove_OnStatusBar takes it out.
        /// </summary>
        public void add_OnStatusBar(INativeBrowserEvents_OnStatusBarEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnStatusBarDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one OnStatusBar handler. A null handler or one never added leaves everything
        /// unchanged, because Equals never matches.
        /// </summary>
        public void remove_OnStatusBar(INativeBrowserEvents_OnStatusBarEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnStatusBarDelegate != null)
                                    && sink.m_OnStatusBarDelegate.Equals(handler))) {
                            // The list entry goes first, then the advise is ended with the cookie
                            // saved when the helper was created.
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers an OnFullScreen handler with a fresh helper. Two registrations of the same
        /// handler mean two advises on the connection point until both are removed.
        /// </summary>
        public void add_OnFullScreen(INativeBrowserEvents_OnFullScreenEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnFullScreenDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the first matching OnFullScreen helper. Example: list [OnFullScreen(h)] alone
        /// gives len 1, so the connection point is released and the provider returns to the state
        /// it had right after construction.
        /// </summary>
        public void remove_OnFullScreen(INativeBrowserEvents_OnFullScreenEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnFullScreenDelegate != null)
                                    && sink.m_OnFullScreenDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnTheaterMode handler. The connection point found by the first Init is reused by
        /// every later add until a remove empties the list.
        /// </summary>
        public void add_OnTheaterMode(INativeBrowserEvents_OnTheaterModeEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnTheaterModeDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one OnTheaterMode registration. Only the OnTheaterMode field is tested; helpers
        /// from other add methods are stepped over even though they sit in the same list.
        /// </summary>
        public void remove_OnTheaterMode(INativeBrowserEvents_OnTheaterModeEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnTheaterModeDelegate != null)
                                    && sink.m_OnTheaterModeDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes a WindowSetResizable handler. Every add method appends exactly one helper per
        /// call, so the list count equals the number of live registrations across all events.
        /// </summary>
        public void add_WindowSetResizable(INativeBrowserEvents_WindowSetResizableEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_WindowSetResizableDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one WindowSetResizable helper and its advise. Example: list
        /// [WindowSetResizable(h), WindowSetLeft(g)]; remove_WindowSetResizable(h) removes index 0
        /// and breaks because len was 2. WindowSetLeft(g) stays advised.
        /// </summary>
        public void remove_WindowSetResizable(INativeBrowserEvents_WindowSetResizableEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_WindowSetResizableDelegate != null)
                                    && sink.m_WindowSetResizableDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers a WindowSetLeft handler. If Advise fails, the cookie is never stored and no
        /// helper is listed, so no remove call has anything to unadvise for this attempt.
        /// </summary>
        public void add_WindowSetLeft(INativeBrowserEvents_WindowSetLeftEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_WindowSetLeftDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the earliest WindowSetLeft helper equal to the handler. After a match, the
        /// method ends either by breaking with helpers still listed or by tearing down the shared
        /// state.
        /// </summary>
        public void remove_WindowSetLeft(INativeBrowserEvents_WindowSetLeftEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_WindowSetLeftDelegate != null)
                                    && sink.m_WindowSetLeftDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds a WindowSetTop handler with its own helper and cookie. Handlers for the four window
        /// position events are all kept separately, one helper per add call.
        /// </summary>
        public void add_WindowSetTop(INativeBrowserEvents_WindowSetTopEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_WindowSetTopDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one WindowSetTop registration. A remove for an event nobody subscribed to just
        /// walks the list, finds no WindowSetTop field equal to the handler, and returns.
        /// </summary>
        public void remove_WindowSetTop(INativeBrowserEvents_WindowSetTopEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_WindowSetTopDelegate != null)
                                    && sink.m_WindowSetTopDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes a WindowSetWidth handler. The first add of any event after construction or a
        /// full teardown performs the connection point lookup. This call then does that lookup as
        /// well as its own Advise.
        /// </summary>
        public void add_WindowSetWidth(INativeBrowserEvents_WindowSetWidthEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_WindowSetWidthDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one WindowSetWidth handler. Example: if three helpers remain, len is 3 and the
        /// connection point stays; only the helper whose WindowSetWidth field equals the handler is
        /// unadvised.
        /// </summary>
        public void remove_WindowSetWidth(INativeBrowserEvents_WindowSetWidthEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_WindowSetWidthDelegate != null)
                                    && sink.m_WindowSetWidthDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers a WindowSetHeight handler. The cookie and delegate are written to the helper
        /// under the lock, before any remove method can see the helper in the list.
        /// </summary>
        public void add_WindowSetHeight(INativeBrowserEvents_WindowSetHeightEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_WindowSetHeightDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the first WindowSetHeight helper equal to the handler. Equality uses
        /// Delegate.Equals, so passing a different delegate instance for the same target and method
        /// still finds it.
        /// </summary>
        public void remove_WindowSetHeight(INativeBrowserEvents_WindowSetHeightEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_WindowSetHeightDelegate != null)
                                    && sink.m_WindowSetHeightDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds a WindowClosing handler through a new advised helper. Registration order is
        /// preserved in the shared list, which decides which of several equal registrations a
        /// remove reaches first.
        /// </summary>
        public void add_WindowClosing(INativeBrowserEvents_WindowClosingEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_WindowClosingDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one WindowClosing registration. If it was the last helper of any event, the
        /// connection point is released. A later add_WindowClosing then performs the lookup again
        /// through Init.
        /// </summary>
        public void remove_WindowClosing(INativeBrowserEvents_WindowClosingEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_WindowClosingDelegate != null)
                                    && sink.m_WindowClosingDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes a ClientToHostWindow handler. A helper is created and advised for each call,
        /// whatever was registered before.
        /// </summary>
        public void add_ClientToHostWindow(INativeBrowserEvents_ClientToHostWindowEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_ClientToHostWindowDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one ClientToHostWindow handler. Example: two equal registrations and nothing
        /// else; the first call sees len 2 and keeps the connection point, the second sees len 1
        /// and releases it.
        /// </summary>
        public void remove_ClientToHostWindow(INativeBrowserEvents_ClientToHostWindowEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_ClientToHostWindowDelegate != null)
                                    && sink.m_ClientToHostWindowDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers a SetSecureLockIcon handler. The assignment to m_SetSecureLockIconDelegate is
        /// what lets remove_SetSecureLockIcon match this helper later.
        /// </summary>
        public void add_SetSecureLockIcon(INativeBrowserEvents_SetSecureLockIconEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_SetSecureLockIconDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the earliest SetSecureLockIcon helper equal to the handler, ends its advise by
        /// cookie, and tears down the shared connection point only if the list held just that
        /// helper.
        /// </summary>
        public void remove_SetSecureLockIcon(INativeBrowserEvents_SetSecureLockIconEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_SetSecureLockIconDelegate != null)
                                    && sink.m_SetSecureLockIconDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds a FileDownload handler. Init runs only on the null check above, so a connection
        /// point already looked up is never replaced while helpers remain.
        /// </summary>
        public void add_FileDownload(INativeBrowserEvents_FileDownloadEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_FileDownloadDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one FileDownload registration. A call with no matching helper changes nothing,
        /// and no error reports the missing match.
        /// </summary>
        public void remove_FileDownload(INativeBrowserEvents_FileDownloadEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_FileDownloadDelegate != null)
                                    && sink.m_FileDownloadDelegate.Equals(handler))) {
                            // The removed helper is still held by the local sink, so its cookie
                            // can be read on the next line.
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes a NavigateError handler with a dedicated helper. The handler is tied to one
        /// advise, identified by the cookie saved on that helper.
        /// </summary>
        public void add_NavigateError(INativeBrowserEvents_NavigateErrorEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_NavigateErrorDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one NavigateError handler. Example: list [NavigateError(h)]; the match at index
        /// 0 with len 1 leads to Unadvise, ReleaseComObject and both fields set to null. The loop
        /// then ends by break.
        /// </summary>
        public void remove_NavigateError(INativeBrowserEvents_NavigateErrorEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_NavigateErrorDelegate != null)
                                    && sink.m_NavigateErrorDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers a PrintTemplateInstantiation handler. Like all add methods, it depends on the
        /// constructor argument implementing IConnectionPointContainer when Init runs.
        /// </summary>
        public void add_PrintTemplateInstantiation(INativeBrowserEvents_PrintTemplateInstantiationEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_PrintTemplateInstantiationDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the first PrintTemplateInstantiation helper whose delegate equals the handler.
        /// Other helpers in the list keep their advises, and their positions shift down by one.
        /// </summary>
        public void remove_PrintTemplateInstantiation(INativeBrowserEvents_PrintTemplateInstantiationEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_PrintTemplateInstantiationDelegate != null)
                                    && sink.m_PrintTemplateInstantiationDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds a PrintTemplateTeardown handler. Each call costs one helper object, one Advise and
        /// one list entry, until the matching remove call undoes them.
        /// </summary>
        public void add_PrintTemplateTeardown(INativeBrowserEvents_PrintTemplateTeardownEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_PrintTemplateTeardownDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one PrintTemplateTeardown registration. The teardown branch runs only when len
        /// was 1, so a provider with helpers for many events keeps its connection point through
        /// removals until the final one.
        /// </summary>
        public void remove_PrintTemplateTeardown(INativeBrowserEvents_PrintTemplateTeardownEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_PrintTemplateTeardownDelegate != null)
                                    && sink.m_PrintTemplateTeardownDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an UpdatePageStatus handler. When m_ConnectionPoint is not null, the list is
        /// not null either, because both are set by Init and cleared together by the remove
        /// methods.
        /// </summary>
        public void add_UpdatePageStatus(INativeBrowserEvents_UpdatePageStatusEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_UpdatePageStatusDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one UpdatePageStatus handler. Example: [OnQuit(q), UpdatePageStatus(u)];
        /// remove_UpdatePageStatus(u) skips index 0 because its UpdatePageStatus field is not set,
        /// then removes index 1 with len 2 and keeps the connection point.
        /// </summary>
        public void remove_UpdatePageStatus(INativeBrowserEvents_UpdatePageStatusEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_UpdatePageStatusDelegate != null)
                                    && sink.m_UpdatePageStatusDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers a PrivacyImpactedStateChange handler through a fresh helper. The cookie
        /// returned by Advise is copied onto the helper, because the local variable is lost when
        /// the method returns.
        /// </summary>
        public void add_PrivacyImpactedStateChange(INativeBrowserEvents_PrivacyImpactedStateChangeEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_PrivacyImpactedStateChangeDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the earliest PrivacyImpactedStateChange helper equal to the handler. Handlers
        /// that do not match are left registered, and so are helpers for any other event.
        /// </summary>
        public void remove_PrivacyImpactedStateChange(INativeBrowserEvents_PrivacyImpactedStateChangeEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_PrivacyImpactedStateChangeDelegate != null)
                                    && sink.m_PrivacyImpactedStateChangeDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds a NewWindow3 handler. It is independent of add_NewWindow2: each has its own
        /// delegate field on the helper, so each is removed only by its own remove method.
        /// </summary>
        public void add_NewWindow3(INativeBrowserEvents_NewWindow3EventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_NewWindow3Delegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one NewWindow3 registration. Only m_NewWindow3Delegate is compared, so a
        /// NewWindow2 helper in the list is never taken by this method.
        /// </summary>
        public void remove_NewWindow3(INativeBrowserEvents_NewWindow3EventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_NewWindow3Delegate != null)
                                    && sink.m_NewWindow3Delegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an OnScriptError handler. If Init throws on a first add, neither field is set
        /// by that call, and the next add repeats the lookup.
        /// </summary>
        public void add_OnScriptError(INativeBrowserEvents_OnScriptErrorEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnScriptErrorDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one OnScriptError handler. Example: an empty-but-not-null list cannot occur
        /// here, because the last removal always sets the list to null together with the connection
        /// point.
        /// </summary>
        public void remove_OnScriptError(INativeBrowserEvents_OnScriptErrorEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnScriptErrorDelegate != null)
                                    && sink.m_OnScriptErrorDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers an OnUserRefresh handler with a new helper, advise and cookie. The list keeps
        /// the helper until remove_OnUserRefresh is called with an equal delegate.
        /// </summary>
        public void add_OnUserRefresh(INativeBrowserEvents_OnUserRefreshEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnUserRefreshDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the first OnUserRefresh helper equal to the handler. The release branch runs
        /// only if the list held just this helper before the call.
        /// </summary>
        public void remove_OnUserRefresh(INativeBrowserEvents_OnUserRefreshEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnUserRefreshDelegate != null)
                                    && sink.m_OnUserRefreshDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnUserNewWindow handler. Other add calls for this provider wait on the same
        /// lock, so registrations happen one at a time.
        /// </summary>
        public void add_OnUserNewWindow(INativeBrowserEvents_OnUserNewWindowEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnUserNewWindowDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one OnUserNewWindow registration. Example: list [OnUserNewWindow(h),
        /// OnUserNewWindow(h)]; one call removes index 0 only, because of the break, leaving one
        /// advise for h.
        /// </summary>
        public void remove_OnUserNewWindow(INativeBrowserEvents_OnUserNewWindowEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnUserNewWindowDelegate != null)
                                    && sink.m_OnUserNewWindowDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an OnUserZoomChanged handler. The helper is advised before it is listed, so a
        /// failure in Advise never leaves a listed helper without a cookie.
        /// </summary>
        public void add_OnUserZoomChanged(INativeBrowserEvents_OnUserZoomChangedEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnUserZoomChangedDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one OnUserZoomChanged handler. Non-matching or null handlers make the method a
        /// no-op.
        /// </summary>
        public void remove_OnUserZoomChanged(INativeBrowserEvents_OnUserZoomChangedEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnUserZoomChangedDelegate != null)
                                    && sink.m_OnUserZoomChangedDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers an OnUserRefreshCompletely handler. It is stored in its own field, separate
        /// from the OnUserRefresh one, so each event's handlers are added and removed
        /// independently.
        /// </summary>
        public void add_OnUserRefreshCompletely(INativeBrowserEvents_OnUserRefreshCompletelyEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnUserRefreshCompletelyDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the earliest OnUserRefreshCompletely helper equal to the handler and unadvises
        /// it. A remove_OnUserRefresh call cannot take this helper, because that method tests a
        /// different field.
        /// </summary>
        public void remove_OnUserRefreshCompletely(INativeBrowserEvents_OnUserRefreshCompletelyEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnUserRefreshCompletelyDelegate != null)
                                    && sink.m_OnUserRefreshCompletelyDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnDocumentHelp handler. The OnDocument add methods that follow use the same
        /// steps and the same shared connection point, each storing the handler in its own delegate
        /// field.
        /// </summary>
        public void add_OnDocumentHelp(INativeBrowserEvents_OnDocumentHelpEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentHelpDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one OnDocumentHelp registration. Example: list [OnDocumentHelp(h)] with len 1
        /// leads to full teardown, after which m_aEventSinkHelpers is null and further removes
        /// return immediately.
        /// </summary>
        public void remove_OnDocumentHelp(INativeBrowserEvents_OnDocumentHelpEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentHelpDelegate != null)
                                    && sink.m_OnDocumentHelpDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an OnDocumentClick handler with its own helper. Subscribing one handler to
        /// both OnDocumentClick and OnDocumentDblclick creates two helpers and two advises.
        /// </summary>
        public void add_OnDocumentClick(INativeBrowserEvents_OnDocumentClickEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentClickDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one OnDocumentClick handler. Only the first equal registration is removed; later
        /// equal ones stay advised until removed by further calls.
        /// </summary>
        public void remove_OnDocumentClick(INativeBrowserEvents_OnDocumentClickEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentClickDelegate != null)
                                    && sink.m_OnDocumentClickDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers an OnDocumentDblclick handler. The helper appended here is counted in len by
        /// every remove method, not only by remove_OnDocumentDblclick.
        /// </summary>
        public void add_OnDocumentDblclick(INativeBrowserEvents_OnDocumentDblclickEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentDblclickDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the first OnDocumentDblclick helper equal to the handler. If other helpers
        /// remain, the method breaks right after Unadvise and the connection point is kept.
        /// </summary>
        public void remove_OnDocumentDblclick(INativeBrowserEvents_OnDocumentDblclickEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentDblclickDelegate != null)
                                    && sink.m_OnDocumentDblclickDelegate.Equals(handler))) {
                            // RemoveAt uses the index found by the scan. The list is not read
                            // again after this point in the method.
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnDocumentKeydown handler. Each add under the lock either reuses the existing
        /// connection point or creates one through Init, never both.
        /// </summary>
        public void add_OnDocumentKeydown(INativeBrowserEvents_OnDocumentKeydownEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentKeydownDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one OnDocumentKeydown registration. Example: with ten helpers of mixed events,
        /// len is 10; after this removal nine remain and the shared state is untouched.
        /// </summary>
        public void remove_OnDocumentKeydown(INativeBrowserEvents_OnDocumentKeydownEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentKeydownDelegate != null)
                                    && sink.m_OnDocumentKeydownDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an OnDocumentKeyup handler. A fresh helper holds the handler and the cookie
        /// for this single advise.
        /// </summary>
        public void add_OnDocumentKeyup(INativeBrowserEvents_OnDocumentKeyupEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentKeyupDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one OnDocumentKeyup handler by delegate equality, unadvising its cookie.
        /// Handlers for OnDocumentKeydown and OnDocumentKeypress are unaffected even if they wrap
        /// the same method.
        /// </summary>
        public void remove_OnDocumentKeyup(INativeBrowserEvents_OnDocumentKeyupEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentKeyupDelegate != null)
                                    && sink.m_OnDocumentKeyupDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers an OnDocumentKeypress handler. After a teardown, this add gets a new list from
        /// Init and a connection point from a fresh lookup.
        /// </summary>
        public void add_OnDocumentKeypress(INativeBrowserEvents_OnDocumentKeypressEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentKeypressDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the earliest OnDocumentKeypress helper equal to the handler. If no helper was
        /// ever added, the list is null and the method returns at once.
        /// </summary>
        public void remove_OnDocumentKeypress(INativeBrowserEvents_OnDocumentKeypressEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentKeypressDelegate != null)
                                    && sink.m_OnDocumentKeypressDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnDocumentMousedown handler via a new helper advised on the shared connection
        /// point.
        /// </summary>
        public void add_OnDocumentMousedown(INativeBrowserEvents_OnDocumentMousedownEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentMousedownDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one OnDocumentMousedown registration. Example: [OnDocumentMousedown(h),
        /// OnDocumentMouseup(h)]; removing the first keeps the connection point because len was 2.
        /// Removing the second then tears it down.
        /// </summary>
        public void remove_OnDocumentMousedown(INativeBrowserEvents_OnDocumentMousedownEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentMousedownDelegate != null)
                                    && sink.m_OnDocumentMousedownDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an OnDocumentMousemove handler. Each call lengthens the list by one, and the
        /// list is scanned linearly by every remove call.
        /// </summary>
        public void add_OnDocumentMousemove(INativeBrowserEvents_OnDocumentMousemoveEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentMousemoveDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one OnDocumentMousemove handler. The scan cost grows with the total number of
        /// helpers of all events, since every entry up to the match is checked.
        /// </summary>
        public void remove_OnDocumentMousemove(INativeBrowserEvents_OnDocumentMousemoveEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentMousemoveDelegate != null)
                                    && sink.m_OnDocumentMousemoveDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers an OnDocumentMouseup handler, storing its cookie and delegate on a dedicated
        /// helper before listing it.
        /// </summary>
        public void add_OnDocumentMouseup(INativeBrowserEvents_OnDocumentMouseupEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentMouseupDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the first OnDocumentMouseup helper equal to the handler. The connection point is
        /// released only if that helper was the last one listed.
        /// </summary>
        public void remove_OnDocumentMouseup(INativeBrowserEvents_OnDocumentMouseupEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentMouseupDelegate != null)
                                    && sink.m_OnDocumentMouseupDelegate.Equals(handler))) {
                            // After this removal the loop must not go on, because index len-1 no
                            // longer exists in the list.
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnDocumentMouseout handler with its own advise. Adding it again with the same
        /// delegate creates another separate advise.
        /// </summary>
        public void add_OnDocumentMouseout(INativeBrowserEvents_OnDocumentMouseoutEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentMouseoutDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one OnDocumentMouseout registration. A handler that was never registered here,
        /// even one registered for OnDocumentMouseover, does not match.
        /// </summary>
        public void remove_OnDocumentMouseout(INativeBrowserEvents_OnDocumentMouseoutEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentMouseoutDelegate != null)
                                    && sink.m_OnDocumentMouseoutDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an OnDocumentMouseover handler. The instance lock covers the whole add,
        /// including any Init call on the first subscription.
        /// </summary>
        public void add_OnDocumentMouseover(INativeBrowserEvents_OnDocumentMouseoverEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentMouseoverDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one OnDocumentMouseover handler. Example: list [OnDocumentMouseover(h)] leads to
        /// Unadvise, then ReleaseComObject, then both fields set to null, in that order, all under
        /// the lock.
        /// </summary>
        public void remove_OnDocumentMouseover(INativeBrowserEvents_OnDocumentMouseoverEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentMouseoverDelegate != null)
                                    && sink.m_OnDocumentMouseoverDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers an OnDocumentReadystateChange handler through a new helper. Removal requires
        /// the same delegate or an equal one.
        /// </summary>
        public void add_OnDocumentReadystateChange(INativeBrowserEvents_OnDocumentReadystateChangeEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentReadystateChangeDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the earliest OnDocumentReadystateChange helper equal to the handler. Helpers
        /// added before it for other events are skipped because their OnDocumentReadystateChange
        /// field is not set.
        /// </summary>
        public void remove_OnDocumentReadystateChange(INativeBrowserEvents_OnDocumentReadystateChangeEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentReadystateChangeDelegate != null)
                                    && sink.m_OnDocumentReadystateChangeDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnDocumentBeforeUpdate handler. Its helper sits in the same list as every other
        /// event's helpers and shares their connection point.
        /// </summary>
        public void add_OnDocumentBeforeUpdate(INativeBrowserEvents_OnDocumentBeforeUpdateEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentBeforeUpdateDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one OnDocumentBeforeUpdate registration. If len was greater than 1, the break
        /// ends the method with the remaining helpers still advised.
        /// </summary>
        public void remove_OnDocumentBeforeUpdate(INativeBrowserEvents_OnDocumentBeforeUpdateEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentBeforeUpdateDelegate != null)
                                    && sink.m_OnDocumentBeforeUpdateDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an OnDocumentAfterUpdate handler with a dedicated helper. It has its own
        /// field, separate from the OnDocumentBeforeUpdate one, so removing one never removes the
        /// other.
        /// </summary>
        public void add_OnDocumentAfterUpdate(INativeBrowserEvents_OnDocumentAfterUpdateEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentAfterUpdateDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one OnDocumentAfterUpdate handler. Example: add_OnDocumentBeforeUpdate(h) then
        /// add_OnDocumentAfterUpdate(h); remove_OnDocumentAfterUpdate(h) skips index 0 and removes
        /// index 1.
        /// </summary>
        public void remove_OnDocumentAfterUpdate(INativeBrowserEvents_OnDocumentAfterUpdateEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentAfterUpdateDelegate != null)
                                    && sink.m_OnDocumentAfterUpdateDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers an OnDocumentRowExit handler. The lookup in Init happens at most once per
        /// period between construction or teardown and the next teardown.
        /// </summary>
        public void add_OnDocumentRowExit(INativeBrowserEvents_OnDocumentRowExitEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentRowExitDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the first OnDocumentRowExit helper equal to the handler. A non-matching call
        /// walks every entry and leaves all of them in place.
        /// </summary>
        public void remove_OnDocumentRowExit(INativeBrowserEvents_OnDocumentRowExitEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentRowExitDelegate != null)
                                    && sink.m_OnDocumentRowExitDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnDocumentRowEnter handler through a new helper, advise and cookie, appended at
        /// the end of the shared list.
        /// </summary>
        public void add_OnDocumentRowEnter(INativeBrowserEvents_OnDocumentRowEnterEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentRowEnterDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one OnDocumentRowEnter registration. If it was the only helper left, the
        /// connection point is released and a later add of any event starts again from Init.
        /// </summary>
        public void remove_OnDocumentRowEnter(INativeBrowserEvents_OnDocumentRowEnterEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentRowEnterDelegate != null)
                                    && sink.m_OnDocumentRowEnterDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an OnDocumentDragStart handler. The only per-event difference from the other
        /// add methods is the helper field that receives the handler.
        /// </summary>
        public void add_OnDocumentDragStart(INativeBrowserEvents_OnDocumentDragStartEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentDragStartDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one OnDocumentDragStart handler. Example: len 4 with the match at index 2; the
        /// entry at index 3 moves to index 2 and the loop breaks before reaching it.
        /// </summary>
        public void remove_OnDocumentDragStart(INativeBrowserEvents_OnDocumentDragStartEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentDragStartDelegate != null)
                                    && sink.m_OnDocumentDragStartDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers an OnDocumentSelectStart handler with its own helper. Duplicate registrations
        /// are allowed and each keeps a separate cookie.
        /// </summary>
        public void add_OnDocumentSelectStart(INativeBrowserEvents_OnDocumentSelectStartEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentSelectStartDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the earliest OnDocumentSelectStart helper equal to the handler and ends its
        /// advise. The remaining duplicates need further calls.
        /// </summary>
        public void remove_OnDocumentSelectStart(INativeBrowserEvents_OnDocumentSelectStartEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentSelectStartDelegate != null)
                                    && sink.m_OnDocumentSelectStartDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnDocumentErrorUpdate handler. Advise happens under the lock, so the cookie and
        /// the list entry for this helper are recorded before any remove can run.
        /// </summary>
        public void add_OnDocumentErrorUpdate(INativeBrowserEvents_OnDocumentErrorUpdateEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentErrorUpdateDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one OnDocumentErrorUpdate registration. With no match, the method leaves both
        /// shared fields exactly as it found them.
        /// </summary>
        public void remove_OnDocumentErrorUpdate(INativeBrowserEvents_OnDocumentErrorUpdateEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentErrorUpdateDelegate != null)
                                    && sink.m_OnDocumentErrorUpdateDelegate.Equals(handler))) {
                            // The helper leaves the list before its advise is ended on the next
                            // line.
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an OnDocumentContextMenu handler. A new helper is advised and listed for each
        /// call, so every subscription can be removed separately.
        /// </summary>
        public void add_OnDocumentContextMenu(INativeBrowserEvents_OnDocumentContextMenuEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentContextMenuDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one OnDocumentContextMenu handler. Example: len 1 with a match leads to full
        /// teardown, and m_ConnectionPoint becomes null, which makes the next add run Init.
        /// </summary>
        public void remove_OnDocumentContextMenu(INativeBrowserEvents_OnDocumentContextMenuEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentContextMenuDelegate != null)
                                    && sink.m_OnDocumentContextMenuDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers an OnDocumentStop handler. The shared connection point must already exist or
        /// be created by Init before Advise, which the null check guarantees.
        /// </summary>
        public void add_OnDocumentStop(INativeBrowserEvents_OnDocumentStopEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentStopDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the first OnDocumentStop helper equal to the handler. Helpers for all other
        /// events keep their positions, apart from the shift caused by RemoveAt.
        /// </summary>
        public void remove_OnDocumentStop(INativeBrowserEvents_OnDocumentStopEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentStopDelegate != null)
                                    && sink.m_OnDocumentStopDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnDocumentRowsDelete handler through a fresh helper advised on the shared
        /// connection point.
        /// </summary>
        public void add_OnDocumentRowsDelete(INativeBrowserEvents_OnDocumentRowsDeleteEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentRowsDeleteDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one OnDocumentRowsDelete registration. Example: [OnDocumentRowsInserted(a),
        /// OnDocumentRowsDelete(b)]; remove_OnDocumentRowsDelete(b) removes index 1, and len 2
        /// keeps the connection point for a.
        /// </summary>
        public void remove_OnDocumentRowsDelete(INativeBrowserEvents_OnDocumentRowsDeleteEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentRowsDeleteDelegate != null)
                                    && sink.m_OnDocumentRowsDeleteDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an OnDocumentRowsInserted handler. Its helper is matched only through the
        /// OnDocumentRowsInserted field, separately from OnDocumentRowsDelete helpers.
        /// </summary>
        public void add_OnDocumentRowsInserted(INativeBrowserEvents_OnDocumentRowsInsertedEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentRowsInsertedDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one OnDocumentRowsInserted handler, unadvising its stored cookie. The teardown
        /// branch runs only when this was the sole helper.
        /// </summary>
        public void remove_OnDocumentRowsInserted(INativeBrowserEvents_OnDocumentRowsInsertedEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentRowsInsertedDelegate != null)
                                    && sink.m_OnDocumentRowsInsertedDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers an OnDocumentCellChange handler. Each registration adds one entry to the list
        /// that all remove methods scan and count.
        /// </summary>
        public void add_OnDocumentCellChange(INativeBrowserEvents_OnDocumentCellChangeEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentCellChangeDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the earliest OnDocumentCellChange helper equal to the handler. A null handler
        /// never matches, because Equals with a null argument returns false.
        /// </summary>
        public void remove_OnDocumentCellChange(INativeBrowserEvents_OnDocumentCellChangeEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentCellChangeDelegate != null)
                                    && sink.m_OnDocumentCellChangeDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnDocumentPropertyChange handler with its own helper. It is distinct from
        /// add_PropertyChange, which fills a different field on the helper.
        /// </summary>
        public void add_OnDocumentPropertyChange(INativeBrowserEvents_OnDocumentPropertyChangeEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentPropertyChangeDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one OnDocumentPropertyChange registration. A PropertyChange helper holding an
        /// equal delegate is not touched, because only m_OnDocumentPropertyChangeDelegate is
        /// compared.
        /// </summary>
        public void remove_OnDocumentPropertyChange(INativeBrowserEvents_OnDocumentPropertyChangeEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentPropertyChangeDelegate != null)
                                    && sink.m_OnDocumentPropertyChangeDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an OnDocumentDatasetChanged handler via a new advised helper. The cookie on
        /// the helper is what ties it to the advise on the connection point.
        /// </summary>
        public void add_OnDocumentDatasetChanged(INativeBrowserEvents_OnDocumentDatasetChangedEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentDatasetChangedDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one OnDocumentDatasetChanged handler. Example: three equal registrations need
        /// three calls; the third sees len 1 only if no helpers of other events remain.
        /// </summary>
        public void remove_OnDocumentDatasetChanged(INativeBrowserEvents_OnDocumentDatasetChangedEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentDatasetChangedDelegate != null)
                                    && sink.m_OnDocumentDatasetChangedDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers an OnDocumentDataAvailable handler. Init runs first if this is the first
        /// subscription since construction or since the last helper was removed.
        /// </summary>
        public void add_OnDocumentDataAvailable(INativeBrowserEvents_OnDocumentDataAvailableEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentDataAvailableDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the first OnDocumentDataAvailable helper equal to the handler. The loop bound
        /// comes from the count taken before removal, and the break keeps the loop within the list.
        /// </summary>
        public void remove_OnDocumentDataAvailable(INativeBrowserEvents_OnDocumentDataAvailableEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentDataAvailableDelegate != null)
                                    && sink.m_OnDocumentDataAvailableDelegate.Equals(handler))) {
                            // Only the matched index is removed; the other entries stay in the
                            // list in their original order.
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnDocumentDatasetComplete handler. A separate helper per call means equal
        /// handlers are removed one registration at a time.
        /// </summary>
        public void add_OnDocumentDatasetComplete(INativeBrowserEvents_OnDocumentDatasetCompleteEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentDatasetCompleteDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one OnDocumentDatasetComplete registration. If the list held only this helper,
        /// the release and null assignments leave the provider ready for a new Init.
        /// </summary>
        public void remove_OnDocumentDatasetComplete(INativeBrowserEvents_OnDocumentDatasetCompleteEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentDatasetCompleteDelegate != null)
                                    && sink.m_OnDocumentDatasetCompleteDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an OnDocumentBeforeEditFocus handler through a fresh helper, advise and list
        /// entry.
        /// </summary>
        public void add_OnDocumentBeforeEditFocus(INativeBrowserEvents_OnDocumentBeforeEditFocusEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentBeforeEditFocusDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one OnDocumentBeforeEditFocus handler. Example: [OnDocumentBeforeEditFocus(h)]
        /// followed by another remove with h; the first call tears down, and the second finds the
        /// list null and does nothing.
        /// </summary>
        public void remove_OnDocumentBeforeEditFocus(INativeBrowserEvents_OnDocumentBeforeEditFocusEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentBeforeEditFocusDelegate != null)
                                    && sink.m_OnDocumentBeforeEditFocusDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers an OnDocumentSelectionChange handler. Its helper holds the handler and cookie,
        /// and the shared list holds the helper.
        /// </summary>
        public void add_OnDocumentSelectionChange(INativeBrowserEvents_OnDocumentSelectionChangeEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentSelectionChangeDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the earliest OnDocumentSelectionChange helper equal to the handler. The
        /// connection point is kept unless the list had exactly one entry before the call.
        /// </summary>
        public void remove_OnDocumentSelectionChange(INativeBrowserEvents_OnDocumentSelectionChangeEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentSelectionChangeDelegate != null)
                                    && sink.m_OnDocumentSelectionChangeDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnDocumentControlSelect handler. A new helper is advised even if another helper
        /// already holds the same handler.
        /// </summary>
        public void add_OnDocumentControlSelect(INativeBrowserEvents_OnDocumentControlSelectEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentControlSelectDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one OnDocumentControlSelect registration, matching by delegate equality on that
        /// field only and ending the advise with the stored cookie.
        /// </summary>
        public void remove_OnDocumentControlSelect(INativeBrowserEvents_OnDocumentControlSelectEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentControlSelectDelegate != null)
                                    && sink.m_OnDocumentControlSelectDelegate.Equals(handler))) {
                            // The matched helper is dropped from the list. Its advise is ended on
                            // the next line with the cookie stored at add time.
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an OnDocumentMousewheel handler with a dedicated helper on the shared
        /// connection point.
        /// </summary>
        public void add_OnDocumentMousewheel(INativeBrowserEvents_OnDocumentMousewheelEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentMousewheelDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one OnDocumentMousewheel handler. Example: with helpers for OnDocumentMousewheel
        /// and OnDocumentFocusIn, len is 2, so only the Mousewheel helper is unadvised and the
        /// connection point remains.
        /// </summary>
        public void remove_OnDocumentMousewheel(INativeBrowserEvents_OnDocumentMousewheelEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentMousewheelDelegate != null)
                                    && sink.m_OnDocumentMousewheelDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers an OnDocumentFocusIn handler. This field is separate from the
        /// OnDocumentFocusOut one, so subscribing to both needs two add calls and two remove calls.
        /// </summary>
        public void add_OnDocumentFocusIn(INativeBrowserEvents_OnDocumentFocusInEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentFocusInDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the first OnDocumentFocusIn helper equal to the handler. Unknown handlers and
        /// calls with no list leave all state unchanged.
        /// </summary>
        public void remove_OnDocumentFocusIn(INativeBrowserEvents_OnDocumentFocusInEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentFocusInDelegate != null)
                                    && sink.m_OnDocumentFocusInDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnDocumentFocusOut handler. Under the lock it reuses or creates the connection
        /// point, advises a new helper and appends it.
        /// </summary>
        public void add_OnDocumentFocusOut(INativeBrowserEvents_OnDocumentFocusOutEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentFocusOutDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one OnDocumentFocusOut registration. When that helper was the only one left, the
        /// whole shared state is released and reset.
        /// </summary>
        public void remove_OnDocumentFocusOut(INativeBrowserEvents_OnDocumentFocusOutEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentFocusOutDelegate != null)
                                    && sink.m_OnDocumentFocusOutDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an OnDocumentActivate handler with a fresh helper. It is counted in the
        /// shared list alongside every other event's helpers.
        /// </summary>
        public void add_OnDocumentActivate(INativeBrowserEvents_OnDocumentActivateEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentActivateDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one OnDocumentActivate handler. Example: [OnDocumentActivate(h),
        /// OnDocumentDeactivate(h)]; this call removes index 0 and breaks, since len was 2.
        /// </summary>
        public void remove_OnDocumentActivate(INativeBrowserEvents_OnDocumentActivateEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentActivateDelegate != null)
                                    && sink.m_OnDocumentActivateDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers an OnDocumentDeactivate handler. Its helper can be removed only by
        /// remove_OnDocumentDeactivate, even if the same delegate is also registered for
        /// OnDocumentActivate.
        /// </summary>
        public void add_OnDocumentDeactivate(INativeBrowserEvents_OnDocumentDeactivateEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentDeactivateDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes the earliest OnDocumentDeactivate helper equal to the handler. It ends that
        /// helper's advise and tears down the shared state only if no other helper remains.
        /// </summary>
        public void remove_OnDocumentDeactivate(INativeBrowserEvents_OnDocumentDeactivateEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentDeactivateDelegate != null)
                                    && sink.m_OnDocumentDeactivateDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnDocumentBeforeActivate handler through a new helper advised on the shared
        /// connection point, with its cookie stored for removal.
        /// </summary>
        public void add_OnDocumentBeforeActivate(INativeBrowserEvents_OnDocumentBeforeActivateEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentBeforeActivateDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Undoes one OnDocumentBeforeActivate registration. A remove_OnDocumentActivate call
        /// cannot remove this helper, because each method tests only its own field.
        /// </summary>
        public void remove_OnDocumentBeforeActivate(INativeBrowserEvents_OnDocumentBeforeActivateEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentBeforeActivateDelegate != null)
                                    && sink.m_OnDocumentBeforeActivateDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an OnDocumentBeforeDeactivate handler, the last event in this set. It follows
        /// the same lock, Init, Advise and append order as every add method above.
        /// </summary>
        public void add_OnDocumentBeforeDeactivate(INativeBrowserEvents_OnDocumentBeforeDeactivateEventHandler handler) {
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                INativeBrowserEvents_SinkHelper eventSink = new INativeBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_OnDocumentBeforeDeactivateDelegate = handler;
                m_aEventSinkHelpers.Add(eventSink);
            }
        }
        /// <summary>
        /// Removes one OnDocumentBeforeDeactivate handler. Example: this helper alone in the list
        /// gives len 1, so Unadvise, ReleaseComObject and the two null assignments run, and a later
        /// add starts again from Init.
        /// </summary>
        public void remove_OnDocumentBeforeDeactivate(INativeBrowserEvents_OnDocumentBeforeDeactivateEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int len = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < len); i = (i + 1)) {
                        INativeBrowserEvents_SinkHelper sink = ((INativeBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sink.m_OnDocumentBeforeDeactivateDelegate != null)
                                    && sink.m_OnDocumentBeforeDeactivateDelegate.Equals(handler))) {
                            // The entry is dropped from the shared list first; its advise is ended
                            // right after.
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                            if ((len > 1)) {
                                break;
                            }
                            else {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Stores the event source for Init to query later; no connection point is looked up here.
        /// The cast throws InvalidCastException if the object does not implement
        /// IConnectionPointContainer. A null argument passes the cast and fails only when Init
        /// calls FindConnectionPoint.
        /// </summary>
        public INativeBrowserEvents_EventProvider(object container) {
            m_ConnectionPointContainer = ((IConnectionPointContainer)(container));
        }
        /// <summary>
        /// Runs this object's Finalize through reflection, then tells the GC not to finalize it
        /// again. MethodInfo.Invoke on the virtual Object.Finalize dispatches to the most derived
        /// override, so the finalizer declared by the runtime type runs now, or Object's empty one
        /// if there is none.
        /// </summary>
        public void Dispose() {
            typeof(object).GetMethod("Finalize", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(this, null);
            // Suppressing after the invoke keeps the finalizer from running a second time when the
            // object is collected. If the invoked Finalize throws, reflection wraps the exception
            // in a TargetInvocationException and this line is skipped.
            GC.SuppressFinalize(this);
        }
    }
}
