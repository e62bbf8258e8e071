/*
 * Bridges a COM object's outgoing event interface to .NET events. Each handler added on
 * _IHttpInterceptorEvents_EventProvider gets its own _IHttpInterceptorEvents_SinkHelper, which is
 * registered on the object's connection point with Advise. The COM source then calls the helper's
 * methods, and the helper forwards only the one delegate it holds. Removing a handler finds its
 * helper, calls Unadvise with the stored cookie, and releases the connection point once no helpers
 * of any event remain, so the next add looks it up again. All add and remove accessors lock the
 * provider instance, and HttpInterceptorClass is the imported COM class whose Start and Stop calls
 * go to the COM object.
 */
namespace BrowserUtil
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Implements the event interface for COM callbacks; with ClassInterfaceType.None no class
    /// interface is generated, so COM sees only the interface methods, and FHidden marks the type
    /// as hidden in the type library.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class _IHttpInterceptorEvents_SinkHelper : _IHttpInterceptorEvents
    {
        /// <summary>
        /// Each helper is built by one add accessor of the provider, which sets exactly one of
        /// these seven delegate fields; the rest stay null, so a helper forwards only the event it
        /// was created for even when its other methods are called.
        /// </summary>
        public _IHttpInterceptorEvents_OnResponseEventHandler m_OnResponseDelegate;
        public _IHttpInterceptorEvents_OnRequestEventHandler m_OnRequestDelegate;
        public _IHttpInterceptorEvents_OnTraceMessageEventHandler m_OnTraceMessageDelegate;
        public _IHttpInterceptorEvents_OnEmulationModeSetEventHandler m_OnEmulationModeSetDelegate;
        public _IHttpInterceptorEvents_OnEmulationModeMissingEventHandler m_OnEmulationModeMissingDelegate;
        public _IHttpInterceptorEvents_OnSecurityIssueEventHandler m_OnSecurityIssueDelegate;
        public _IHttpInterceptorEvents_OnCookiesSetEventHandler m_OnCookiesSetDelegate;
        /// <summary>
        /// Cookie returned by IConnectionPoint.Advise for this helper; the provider passes it to
        /// Unadvise when the matching handler is removed, so it must not change while the helper is
        /// advised.
        /// </summary>
        public int m_dwCookie;

        /// <summary>
        /// Internal, so only code in this assembly can create helpers; all delegates start null and
        /// the cookie starts at 0 until Advise fills it in.
        /// </summary>
        internal _IHttpInterceptorEvents_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_OnResponseDelegate = null;
            this.m_OnRequestDelegate = null;
            this.m_OnTraceMessageDelegate = null;
            this.m_OnEmulationModeSetDelegate = null;
            this.m_OnEmulationModeMissingDelegate = null;
            this.m_OnSecurityIssueDelegate = null;
            this.m_OnCookiesSetDelegate = null;
        }

        /// <summary>
        /// Called by the COM source; pfCancel is passed by reference so a handler can set it and
        /// the value travels back to the caller, while with no handler attached it comes back
        /// unchanged.
        /// </summary>
        public void OnResponse(string strMethod, string strUrl, ref bool pfCancel)
        {
            // The null check skips callbacks for events this helper was not created for, and also
            // any callback that arrives after Advise but before the provider assigns the delegate.
            if (this.m_OnResponseDelegate != null)
            {
                this.m_OnResponseDelegate(strMethod, strUrl, ref pfCancel);
            }
        }

        /// <summary>
        /// Same forwarding as OnResponse; a handler may set pfCancel, which is written back through
        /// the ref parameter.
        /// </summary>
        public void OnRequest(string strService, string strProtocol, ref bool pfCancel)
        {
            if (this.m_OnRequestDelegate != null)
            {
                this.m_OnRequestDelegate(strService, strProtocol, ref pfCancel);
            }
        }

        /// <summary>
        /// Notification-only callback: nothing is returned to the COM caller.
        /// </summary>
        public void OnTraceMessage(string strMessage)
        {
            if (this.m_OnTraceMessageDelegate != null)
            {
                this.m_OnTraceMessageDelegate(strMessage);
            }
        }

        /// <summary>
        /// Notification-only, like OnTraceMessage; both strings go to the handler unchanged.
        /// </summary>
        public void OnEmulationModeSet(string strExe, string strMode)
        {
            if (this.m_OnEmulationModeSetDelegate != null)
            {
                this.m_OnEmulationModeSetDelegate(strExe, strMode);
            }
        }

        /// <summary>
        /// strMode is by reference, so a handler can supply a mode string that goes back to the COM
        /// caller; without a handler the incoming value is returned as it came in.
        /// </summary>
        public void OnEmulationModeMissing(string strExe, ref string strMode)
        {
            if (this.m_OnEmulationModeMissingDelegate != null)
            {
                this.m_OnEmulationModeMissingDelegate(strExe, ref strMode);
            }
        }

        /// <summary>
        /// Carries a cancellation flag back to the caller the same way as OnResponse and OnRequest.
        /// </summary>
        public void OnSecurityIssue(string strInfo, string strExe, ref bool pfCancel)
        {
            if (this.m_OnSecurityIssueDelegate != null)
            {
                this.m_OnSecurityIssueDelegate(strInfo, strExe, ref pfCancel);
            }
        }

        /// <summary>
        /// Forwards the URL and the raw cookie string; no value flows back to the caller.
        /// </summary>
        public void OnCookiesSet(string requestURL, string cookieString)
        {
            if (this.m_OnCookiesSetDelegate != null)
            {
                this.m_OnCookiesSetDelegate(requestURL, cookieString);
            }
        }
    }
}

namespace BrowserUtil
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;
    using System.Threading;

    internal sealed partial class _IHttpInterceptorEvents_EventProvider : _IHttpInterceptorEvents_Event, IDisposable
    {
        /// <summary>
        /// The COM object seen through its connection-point container; set once in the constructor
        /// and read only by Init to look up the event connection point.
        /// </summary>
        private IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Advised helpers, one per added handler across all seven events; null before the first
        /// add and again after the last remove, and created together with m_ConnectionPoint in
        /// Init.
        /// </summary>
        private ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Connection point for the event interface; null means it has not been looked up yet or
        /// was released after the last remove, and every add checks it to decide whether Init must
        /// run.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;

        public _IHttpInterceptorEvents_EventProvider(object RCWObject)
        {
            // The cast throws InvalidCastException if the runtime-callable wrapper does not expose
            // IConnectionPointContainer; no connection point is looked up until a handler is
            // added.
            this.m_ConnectionPointContainer = (IConnectionPointContainer) RCWObject;
        }

        /// <summary>
        /// Every event below follows this same add/remove pattern; only the delegate field that is
        /// set and compared differs.
        /// </summary>
        public event _IHttpInterceptorEvents_OnCookiesSetEventHandler OnCookiesSet
        {
            add
            {
                _IHttpInterceptorEvents_SinkHelper helper;
                bool lockTaken = false;
                try
                {
                    // The lock is on the provider itself and is shared by all add and remove
                    // accessors, so Init, Advise, Unadvise and list updates never interleave;
                    // lockTaken tells the finally block whether Exit is due.
                    Monitor.Enter(this, ref lockTaken);
                    // Lazy setup: the connection point and helper list are created on the first
                    // add and created again after a remove has released them.
                    if (this.m_ConnectionPoint == null)
                    {
                        this.Init();
                    }
                    // A fresh helper per handler, even when the same delegate is added twice; each
                    // one gets its own Advise cookie.
                    helper = new _IHttpInterceptorEvents_SinkHelper();
                    int cookie = 0;
                    // If Advise throws, the helper is never put in the list and the finally block
                    // still releases the lock.
                    this.m_ConnectionPoint.Advise(helper, out cookie);
                    helper.m_dwCookie = cookie;
                    // The delegate is assigned only after Advise succeeds; until then the helper's
                    // null check ignores any callback.
                    helper.m_OnCookiesSetDelegate = value;
                    this.m_aEventSinkHelpers.Add(helper);
                }
                finally
                {
                    if (lockTaken)
                    {
                        Monitor.Exit(this);
                    }
                }
            }
            remove
            {
                bool lockTaken = false;
                try
                {
                    Monitor.Enter(this, ref lockTaken);
                    // A null list means nothing is advised, so removing is a no-op; removing a
                    // delegate that was never added also falls through without change.
                    if (this.m_aEventSinkHelpers != null)
                    {
                        // count is read once before the loop; removing inside the loop is sound
                        // only because it breaks right after the first match.
                        int count = this.m_aEventSinkHelpers.Count;
                        for (int i = 0; i < count; i++)
                        {
                            _IHttpInterceptorEvents_SinkHelper helper = (_IHttpInterceptorEvents_SinkHelper) this.m_aEventSinkHelpers[i];
                            // Delegate.Equals compares target and method rather than reference, so
                            // an equal delegate matches; only the first matching helper goes, so a
                            // handler added twice must be removed twice.
                            if ((helper.m_OnCookiesSetDelegate != null) && helper.m_OnCookiesSetDelegate.Equals(value))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                // Unadvise uses the cookie saved at add time, after which the COM
                                // source stops calling this helper.
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                // count is the size before RemoveAt, so count <= 1 means the list
                                // is now empty: with one helper, count is 1, it is removed, then
                                // the connection point is released and both fields reset so the
                                // next add runs Init again.
                                if (count <= 1)
                                {
                                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                        }
                    }
                }
                finally
                {
                    if (lockTaken)
                    {
                        Monitor.Exit(this);
                    }
                }
            }
        }

        /// <summary>
        /// Same pattern as OnCookiesSet, keyed on m_OnEmulationModeMissingDelegate.
        /// </summary>
        public event _IHttpInterceptorEvents_OnEmulationModeMissingEventHandler OnEmulationModeMissing
        {
            add
            {
                _IHttpInterceptorEvents_SinkHelper helper;
                bool lockTaken = false;
                try
                {
                    Monitor.Enter(this, ref lockTaken);
                    if (this.m_ConnectionPoint == null)
                    {
                        // Init also runs here when the last handler of a different event was
                        // removed, because all seven events share one connection point and one
                        // list.
                        this.Init();
                    }
                    helper = new _IHttpInterceptorEvents_SinkHelper();
                    int cookie = 0;
                    this.m_ConnectionPoint.Advise(helper, out cookie);
                    helper.m_dwCookie = cookie;
                    helper.m_OnEmulationModeMissingDelegate = value;
                    this.m_aEventSinkHelpers.Add(helper);
                }
                finally
                {
                    if (lockTaken)
                    {
                        Monitor.Exit(this);
                    }
                }
            }
            remove
            {
                bool lockTaken = false;
                try
                {
                    Monitor.Enter(this, ref lockTaken);
                    if (this.m_aEventSinkHelpers != null)
                    {
                        // count covers helpers of all seven events, so the connection point is
                        // released only when the last handler of any kind is removed.
                        int count = this.m_aEventSinkHelpers.Count;
                        for (int i = 0; i < count; i++)
                        {
                            _IHttpInterceptorEvents_SinkHelper helper = (_IHttpInterceptorEvents_SinkHelper) this.m_aEventSinkHelpers[i];
                            if ((helper.m_OnEmulationModeMissingDelegate != null) && helper.m_OnEmulationModeMissingDelegate.Equals(value))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if (count <= 1)
                                {
                                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                        }
                    }
                }
                finally
                {
                    if (lockTaken)
                    {
                        Monitor.Exit(this);
                    }
                }
            }
        }

        /// <summary>
        /// Same pattern, keyed on m_OnEmulationModeSetDelegate.
        /// </summary>
        public event _IHttpInterceptorEvents_OnEmulationModeSetEventHandler OnEmulationModeSet
        {
            add
            {
                _IHttpInterceptorEvents_SinkHelper helper;
                bool lockTaken = false;
                try
                {
                    Monitor.Enter(this, ref lockTaken);
                    if (this.m_ConnectionPoint == null)
                    {
                        this.Init();
                    }
                    helper = new _IHttpInterceptorEvents_SinkHelper();
                    int cookie = 0;
                    this.m_ConnectionPoint.Advise(helper, out cookie);
                    helper.m_dwCookie = cookie;
                    // The helper built here forwards only OnEmulationModeSet calls.
                    helper.m_OnEmulationModeSetDelegate = value;
                    this.m_aEventSinkHelpers.Add(helper);
                }
                finally
                {
                    if (lockTaken)
                    {
                        Monitor.Exit(this);
                    }
                }
            }
            remove
            {
                bool lockTaken = false;
                try
                {
                    Monitor.Enter(this, ref lockTaken);
                    if (this.m_aEventSinkHelpers != null)
                    {
                        int count = this.m_aEventSinkHelpers.Count;
                        for (int i = 0; i < count; i++)
                        {
                            _IHttpInterceptorEvents_SinkHelper helper = (_IHttpInterceptorEvents_SinkHelper) this.m_aEventSinkHelpers[i];
                            if ((helper.m_OnEmulationModeSetDelegate != null) && helper.m_OnEmulationModeSetDelegate.Equals(value))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if (count <= 1)
                                {
                                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                        }
                    }
                }
                finally
                {
                    if (lockTaken)
                    {
                        Monitor.Exit(this);
                    }
                }
            }
        }

        /// <summary>
        /// Same pattern, keyed on m_OnRequestDelegate; the helper built here forwards OnRequest
        /// calls, including writes to pfCancel.
        /// </summary>
        public event _IHttpInterceptorEvents_OnRequestEventHandler OnRequest
        {
            add
            {
                _IHttpInterceptorEvents_SinkHelper helper;
                bool lockTaken = false;
                try
                {
                    Monitor.Enter(this, ref lockTaken);
                    if (this.m_ConnectionPoint == null)
                    {
                        this.Init();
                    }
                    helper = new _IHttpInterceptorEvents_SinkHelper();
                    int cookie = 0;
                    this.m_ConnectionPoint.Advise(helper, out cookie);
                    helper.m_dwCookie = cookie;
                    helper.m_OnRequestDelegate = value;
                    this.m_aEventSinkHelpers.Add(helper);
                }
                finally
                {
                    if (lockTaken)
                    {
                        Monitor.Exit(this);
                    }
                }
            }
            remove
            {
                bool lockTaken = false;
                try
                {
                    Monitor.Enter(this, ref lockTaken);
                    if (this.m_aEventSinkHelpers != null)
                    {
                        int count = this.m_aEventSinkHelpers.Count;
                        for (int i = 0; i < count; i++)
                        {
                            _IHttpInterceptorEvents_SinkHelper helper = (_IHttpInterceptorEvents_SinkHelper) this.m_aEventSinkHelpers[i];
                            // Compared by delegate equality, so a different lambda with the same
                            // body does not match and nothing is removed.
                            if ((helper.m_OnRequestDelegate != null) && helper.m_OnRequestDelegate.Equals(value))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if (count <= 1)
                                {
                                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                        }
                    }
                }
                finally
                {
                    if (lockTaken)
                    {
                        Monitor.Exit(this);
                    }
                }
            }
        }

        /// <summary>
        /// Same pattern, keyed on m_OnResponseDelegate.
        /// </summary>
        public event _IHttpInterceptorEvents_OnResponseEventHandler OnResponse
        {
            add
            {
                _IHttpInterceptorEvents_SinkHelper helper;
                bool lockTaken = false;
                try
                {
                    Monitor.Enter(this, ref lockTaken);
                    if (this.m_ConnectionPoint == null)
                    {
                        this.Init();
                    }
                    helper = new _IHttpInterceptorEvents_SinkHelper();
                    int cookie = 0;
                    this.m_ConnectionPoint.Advise(helper, out cookie);
                    helper.m_dwCookie = cookie;
                    helper.m_OnResponseDelegate = value;
                    this.m_aEventSinkHelpers.Add(helper);
                }
                finally
                {
                    if (lockTaken)
                    {
                        Monitor.Exit(this);
                    }
                }
            }
            remove
            {
                bool lockTaken = false;
                try
                {
                    Monitor.Enter(this, ref lockTaken);
                    if (this.m_aEventSinkHelpers != null)
                    {
                        int count = this.m_aEventSinkHelpers.Count;
                        for (int i = 0; i < count; i++)
                        {
                            _IHttpInterceptorEvents_SinkHelper helper = (_IHttpInterceptorEvents_SinkHelper) this.m_aEventSinkHelpers[i];
                            if ((helper.m_OnResponseDelegate != null) && helper.m_OnResponseDelegate.Equals(value))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                // The helper is taken out of the list before Unadvise; if Unadvise
                                // throws, the helper is already gone from the list.
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if (count <= 1)
                                {
                                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                        }
                    }
                }
                finally
                {
                    if (lockTaken)
                    {
                        Monitor.Exit(this);
                    }
                }
            }
        }

        /// <summary>
        /// Same pattern, keyed on m_OnSecurityIssueDelegate.
        /// </summary>
        public event _IHttpInterceptorEvents_OnSecurityIssueEventHandler OnSecurityIssue
        {
            add
            {
                _IHttpInterceptorEvents_SinkHelper helper;
                bool lockTaken = false;
                try
                {
                    Monitor.Enter(this, ref lockTaken);
                    if (this.m_ConnectionPoint == null)
                    {
                        this.Init();
                    }
                    helper = new _IHttpInterceptorEvents_SinkHelper();
                    int cookie = 0;
                    this.m_ConnectionPoint.Advise(helper, out cookie);
                    helper.m_dwCookie = cookie;
                    helper.m_OnSecurityIssueDelegate = value;
                    this.m_aEventSinkHelpers.Add(helper);
                }
                finally
                {
                    if (lockTaken)
                    {
                        Monitor.Exit(this);
                    }
                }
            }
            remove
            {
                bool lockTaken = false;
                try
                {
                    Monitor.Enter(this, ref lockTaken);
                    if (this.m_aEventSinkHelpers != null)
                    {
                        int count = this.m_aEventSinkHelpers.Count;
                        for (int i = 0; i < count; i++)
                        {
                            _IHttpInterceptorEvents_SinkHelper helper = (_IHttpInterceptorEvents_SinkHelper) this.m_aEventSinkHelpers[i];
                            if ((helper.m_OnSecurityIssueDelegate != null) && helper.m_OnSecurityIssueDelegate.Equals(value))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if (count <= 1)
                                {
                                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                        }
                    }
                }
                finally
                {
                    if (lockTaken)
                    {
                        Monitor.Exit(this);
                    }
                }
            }
        }

        /// <summary>
        /// Same pattern, keyed on m_OnTraceMessageDelegate.
        /// </summary>
        public event _IHttpInterceptorEvents_OnTraceMessageEventHandler OnTraceMessage
        {
            add
            {
                _IHttpInterceptorEvents_SinkHelper helper;
                bool lockTaken = false;
                try
                {
                    Monitor.Enter(this, ref lockTaken);
                    if (this.m_ConnectionPoint == null)
                    {
                        this.Init();
                    }
                    helper = new _IHttpInterceptorEvents_SinkHelper();
                    int cookie = 0;
                    this.m_ConnectionPoint.Advise(helper, out cookie);
                    helper.m_dwCookie = cookie;
                    helper.m_OnTraceMessageDelegate = value;
                    this.m_aEventSinkHelpers.Add(helper);
                }
                finally
                {
                    if (lockTaken)
                    {
                        Monitor.Exit(this);
                    }
                }
            }
            remove
            {
                bool lockTaken = false;
                try
                {
                    Monitor.Enter(this, ref lockTaken);
                    if (this.m_aEventSinkHelpers != null)
                    {
                        int count = this.m_aEventSinkHelpers.Count;
                        for (int i = 0; i < count; i++)
                        {
                            _IHttpInterceptorEvents_SinkHelper helper = (_IHttpInterceptorEvents_SinkHelper) this.m_aEventSinkHelpers[i];
                            if ((helper.m_OnTraceMessageDelegate != null) && helper.m_OnTraceMessageDelegate.Equals(value))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if (count <= 1)
                                {
                                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    // Resetting the list to null makes later removes no-ops until
                                    // an add runs Init again.
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                        }
                    }
                }
                finally
                {
                    if (lockTaken)
                    {
                        Monitor.Exit(this);
                    }
                }
            }
        }

        /// <summary>
        /// Looks up the connection point for the event interface and starts an empty helper list;
        /// called only from add accessors while the lock is held.
        /// </summary>
        private void Init()
        {
            IConnectionPoint ppCP = null;
            // Interface ID of the event interface, given to the Guid constructor as its 16 raw
            // bytes.
            Guid riid = new Guid(new byte[] { 
                200, 0xe2, 0x61, 0x44, 0x13, 0x9b, 0x22, 0x47, 0xa9, 0x5d, 4, 0xc9, 0x92, 0x84, 50, 0x93
             });
            // If no connection point matches, the call throws and m_ConnectionPoint stays null, so
            // the add fails and a later add tries Init again.
            this.m_ConnectionPointContainer.FindConnectionPoint(ref riid, out ppCP);
            this.m_ConnectionPoint = ppCP;
            // Created right after the connection point is stored, so after Init both fields are
            // set and after the last remove both are null.
            this.m_aEventSinkHelpers = new ArrayList();
        }

        public void Dispose()
        {
            // Invokes object's non-public Finalize method on this instance through reflection.
            typeof(object).GetMethod("Finalize", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(this, null);
            // Then tells the runtime not to run a finalizer for this instance.
            GC.SuppressFinalize(this);
        }
    }
}

namespace BrowserUtil
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComSourceInterfaces(typeof(_IHttpInterceptorEvents)), ClassInterface(ClassInterfaceType.None), Guid("5D9B489A-C163-4388-84F4-8D3A28697F3E"), TypeLibType((short) 2), ComImport]
    public partial class HttpInterceptorClass : IHttpInterceptor, HttpInterceptor, _IHttpInterceptorEvents_Event
	{
        // Methods
        [DispId(1), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Start();
        /// <summary>
        /// Stop has DispId 2 and, like Start, has no managed body: the runtime's COM interop
        /// forwards the call to the COM object.
        /// </summary>
        [DispId(2), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Stop();
    }
}
