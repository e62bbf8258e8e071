/*
 * Wraps a registered ActiveX browser control as a Windows Forms control, so form code can drive an
 * embedded web view through ordinary .NET properties, methods and events. AttachInterfaces casts
 * the hosted COM object to IEdgeControl and stores it in the ocx field. Every property and method
 * checks that field, throws InvalidActiveXStateException while it is null, and otherwise forwards
 * the call unchanged. CreateSink connects a sink object to the control's IEdgeControlEvents
 * connection point, and it reads ocx, so it only succeeds after AttachInterfaces has set that
 * field. DetachSink undoes the connection. Each public event keeps its subscribers in a private
 * delegate field, updated by lock-free compare-and-swap loops and invoked by an internal Raise
 * method.
 */
using System;
using System.Runtime.InteropServices;
namespace AxEdgeAxControl {
    using System.ComponentModel;
    using System.Drawing.Design;
    using AxHost = System.Windows.Forms.AxHost;
    


    /// <summary>
    /// ClsidAttribute names the COM class behind this wrapper and carries the same GUID that the
    /// constructor passes to AxHost, so the two must change together. DefaultEvent makes the
    /// designer wire OnScriptFinished when the control is double-clicked, and
    /// DesignTimeVisible(true) lets the control appear in the designer.
    /// </summary>
    [AxHost.ClsidAttribute("{E3FDC01C-31EA-45FF-A4B4-DE4F1E5379A1}")]
    [DesignTimeVisible(true)]
    [DefaultEvent("OnScriptFinished")]
    public class AxEdgeControl : AxHost {
        /// <summary>
        /// Typed reference to the hosted COM object, assigned only in AttachInterfaces. It stays
        /// null before the control is created, and also when the cast there fails. Each public
        /// member tests it first, so a call made too early throws InvalidActiveXStateException
        /// instead of a NullReferenceException.
        /// </summary>
        private EdgeAxControl.IEdgeControl ocx;
        /// <summary>
        /// Sink created in CreateSink around this wrapper and handed to the connection point as the
        /// receiver of control events. Holding it in a field keeps it referenced for as long as the
        /// connection exists.
        /// </summary>
        private AxEdgeControlEventMulticaster eventMulticaster;
        /// <summary>
        /// Connection handle created in CreateSink and used only by DetachSink to disconnect. It is
        /// null when CreateSink never ran or threw before the assignment.
        /// </summary>
        private AxHost.ConnectionPointCookie cookie;
        /// <summary>
        /// Each event declared below stores its combined handler list in one of these private
        /// fields, and the field is null while nobody subscribes. The add and remove accessors
        /// replace a field atomically, and the matching internal Raise method reads it to invoke
        /// the handlers.
        /// </summary>
        private IEdgeControlEvents_OnScriptFinishedEventHandler OnOnScriptFinishedEvent;
        private IEdgeControlEvents_OnNavigationStartingEventHandler OnOnNavigationStartingEvent;
        private IEdgeControlEvents_OnSourceChangedEventHandler OnOnSourceChangedEvent;
        private IEdgeControlEvents_OnNavigationCompleteEventHandler OnOnNavigationCompleteEvent;
        private IEdgeControlEvents_OnTabOutEventHandler OnOnTabOutEvent;
        /// <summary>
        /// Events whose notifications carry no data use the standard EventHandler and receive plain
        /// EventArgs. The others use delegate types specific to each event, paired with argument
        /// types of the same name without the Handler suffix.
        /// </summary>
        private EventHandler OnOnGotFocusEvent;
        private EventHandler OnOnLostFocusEvent;
        private IEdgeControlEvents_OnDocumentTitleChangedEventHandler OnOnDocumentTitleChangedEvent;
        private IEdgeControlEvents_OnZoomFactorChangedEventHandler OnOnZoomFactorChangedEvent;
        private IEdgeControlEvents_OnProcessFailedEventHandler OnOnProcessFailedEvent;
        private IEdgeControlEvents_OnWebMessageReceivedEventHandler OnOnWebMessageReceivedEvent;
        private IEdgeControlEvents_OnPermissionRequestedEventHandler OnOnPermissionRequestedEvent;
        private IEdgeControlEvents_OnScriptDialogOpeningEventHandler OnOnScriptDialogOpeningEvent;
        private IEdgeControlEvents_OnNewWindowRequestedEventHandler OnOnNewWindowRequestedEvent;
        private EventHandler OnOnWebViewCreatedEvent;
        private IEdgeControlEvents_OnQueryFinishedEventHandler OnOnQueryFinishedEvent;
        private IEdgeControlEvents_OnWebResourceRequestedEventHandler OnOnWebResourceRequestedEvent;
        private IEdgeControlEvents_OnDevtoolsEventEventHandler OnOnDevtoolsEventEvent;
        private IEdgeControlEvents_OnContainsFullScreenElementChangedEventHandler OnOnContainsFullScreenElementChangedEvent;
        private IEdgeControlEvents_OnAcceleratorKeyPressedEventHandler OnOnAcceleratorKeyPressedEvent;
        private EventHandler OnOnMenuShortcutEvent;
        private EventHandler OnOnUserRefreshEvent;
        private IEdgeControlEvents_OnScreenCapturedEventHandler OnOnScreenCapturedEvent;
        private IEdgeControlEvents_OnHistoryChangedEventHandler OnOnHistoryChangedEvent;
        private IEdgeControlEvents_OnContentLoadingEventHandler OnOnContentLoadingEvent;
        private EventHandler OnOnWindowCloseRequestedEvent;
        private IEdgeControlEvents_OnErrorInAsyncTaskEventHandler OnOnErrorInAsyncTaskEvent;
        private IEdgeControlEvents_OnCreatingWebViewEnvironmentEventHandler OnOnCreatingWebViewEnvironmentEvent;
        
        /// <summary>
        /// Passes the class ID, as a string, to AxHost. Nothing in this constructor creates the COM
        /// object or sets ocx, so every property and method throws until AttachInterfaces has run.
        /// </summary>
        public AxEdgeControl() : 
                base("E3FDC01C-31EA-45FF-A4B4-DE4F1E5379A1") {
        }


        /// <summary>
        /// Hidden keeps the designer from saving this value. DispId 22 ties the property to the
        /// control's dispatch member with that number, and the numbers continue upward through the
        /// other properties. The property is read-only here and simply reports what the control
        /// answers.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(22)]
        public virtual bool canGoBack {
            get {
                // The exception names the member and the kind of access, a property read, so the
                // error message shows which call was made before the COM interface was attached.
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("canGoBack", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.canGoBack;
            }
        }

        /// <summary>
        /// Read-only counterpart to canGoBack with DispId 23. It has the same null check, so asking
        /// before the control exists throws rather than returning false.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(23)]
        public virtual bool canGoForward {
            get {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("canGoForward", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.canGoForward;
            }
        }

        /// <summary>
        /// Returns the control's title string as given, with no caching. A caller that needs to
        /// notice changes can subscribe to OnDocumentTitleChanged.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(24)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public virtual string DocumentTitle {
            get {
                // The check runs on every read, so the value is never served from a stale copy
                // after the control is gone and ocx is null.
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("DocumentTitle", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.DocumentTitle;
            }
        }

        /// <summary>
        /// Read and write both go straight to the control; the wrapper keeps no copy, so the value
        /// seen is always what the control reports at that moment.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(25)]
        public virtual bool IsScriptEnabled {
            get {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("IsScriptEnabled", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.IsScriptEnabled;
            }
            // The setter passes PropertySet as the access kind, so the exception message tells a
            // failed write apart from a failed read of the same property.
            set {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("IsScriptEnabled", AxHost.ActiveXInvokeKind.PropertySet);
                }
                ocx.IsScriptEnabled = value;
            }
        }

        /// <summary>
        /// Boolean switch forwarded to the control. Its value plays no part in whether
        /// OnWebMessageReceived is subscribed or raised in this class, because those paths never
        /// read the property.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(26)]
        public virtual bool IsWebMessageEnabled {
            get {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("IsWebMessageEnabled", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.IsWebMessageEnabled;
            }
            // Assigning before the control exists throws instead of being remembered for later, so
            // any setup code has to run after the handle and interface are in place.
            set {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("IsWebMessageEnabled", AxHost.ActiveXInvokeKind.PropertySet);
                }
                ocx.IsWebMessageEnabled = value;
            }
        }

        /// <summary>
        /// Forwarded boolean with DispId 27. Its effect on OnScriptDialogOpening depends entirely
        /// on the control; this wrapper adds no logic between the two.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(27)]
        public virtual bool AreDefaultScriptDialogsEnabled {
            get {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("AreDefaultScriptDialogsEnabled", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.AreDefaultScriptDialogsEnabled;
            }
            set {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("AreDefaultScriptDialogsEnabled", AxHost.ActiveXInvokeKind.PropertySet);
                }
                ocx.AreDefaultScriptDialogsEnabled = value;
            }
        }

        /// <summary>
        /// Boolean forwarded unchanged with DispId 28. Because designer serialization is hidden, a
        /// value chosen in the designer would not persist, so set it in code.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(28)]
        public virtual bool AreDefaultContextMenusEnabled {
            get {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("AreDefaultContextMenusEnabled", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.AreDefaultContextMenusEnabled;
            }
            set {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("AreDefaultContextMenusEnabled", AxHost.ActiveXInvokeKind.PropertySet);
                }
                ocx.AreDefaultContextMenusEnabled = value;
            }
        }

        /// <summary>
        /// Forwarded boolean with DispId 29; reading and writing follow the same null check as the
        /// other properties.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(29)]
        public virtual bool IsStatusBarEnabled {
            get {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("IsStatusBarEnabled", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.IsStatusBarEnabled;
            }
            set {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("IsStatusBarEnabled", AxHost.ActiveXInvokeKind.PropertySet);
                }
                ocx.IsStatusBarEnabled = value;
            }
        }

        /// <summary>
        /// Forwarded boolean with DispId 30. It is separate from OpenDevtoolsWindow, which this
        /// wrapper also forwards without consulting this property.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(30)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public virtual bool AreDevToolsEnabled {
            get {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("AreDevToolsEnabled", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.AreDevToolsEnabled;
            }
            set {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("AreDevToolsEnabled", AxHost.ActiveXInvokeKind.PropertySet);
                }
                ocx.AreDevToolsEnabled = value;
            }
        }

        /// <summary>
        /// Read-only here, so changing the current address goes through Navigate or
        /// NavigateToString. The returned string comes from the control, and null is passed through
        /// if the control returns it.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(31)]
        public virtual string Source {
            get {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("Source", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.Source;
            }
        }

        /// <summary>
        /// Integer forwarded in both directions. No range is checked in this wrapper, so zero,
        /// negative or very large values reach the control as given, and any rejection comes from
        /// the control.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(32)]
        public virtual int OpticalZoom {
            get {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("OpticalZoom", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.OpticalZoom;
            }
            // The value goes straight to the COM setter. An error raised by the control propagates
            // to the caller, and nothing here restores the previous value.
            set {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("OpticalZoom", AxHost.ActiveXInvokeKind.PropertySet);
                }
                ocx.OpticalZoom = value;
            }
        }

        /// <summary>
        /// Integer read from the control on each access with no caching, so after the browser
        /// process is replaced a later read can return a different number.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(33)]
        public virtual int BrowserProcessId {
            get {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("BrowserProcessId", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.BrowserProcessId;
            }
        }

        /// <summary>
        /// Returned as a plain object, so callers must cast or use late binding themselves. The
        /// wrapper does not wrap the returned COM object or manage its lifetime.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(34)]
        public virtual object WebView {
            get {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("WebView", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.WebView;
            }
        }

        /// <summary>
        /// String property forwarded both ways. Empty or null values pass through unchanged, and
        /// how the control treats them is up to the control.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(35)]
        public virtual string ScriptToExecuteOnDocumentCreated {
            get {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("ScriptToExecuteOnDocumentCreated", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.ScriptToExecuteOnDocumentCreated;
            }
            // A write before the interface is attached throws instead of being queued, so this
            // script has to be set after the control has been created.
            set {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("ScriptToExecuteOnDocumentCreated", AxHost.ActiveXInvokeKind.PropertySet);
                }
                ocx.ScriptToExecuteOnDocumentCreated = value;
            }
        }

        /// <summary>
        /// Boolean with DispId 36, forwarded both ways. It is independent of AddRemoteObject in
        /// this class, since that method does not read it.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(36)]
        public virtual bool AreHostObjectsAllowed {
            get {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("AreHostObjectsAllowed", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.AreHostObjectsAllowed;
            }
            set {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("AreHostObjectsAllowed", AxHost.ActiveXInvokeKind.PropertySet);
                }
                ocx.AreHostObjectsAllowed = value;
            }
        }

        /// <summary>
        /// Boolean with DispId 37. The wrapper does not tie it to OpticalZoom or
        /// OnZoomFactorChanged; both are forwarded separately.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(37)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public virtual bool IsZoomControlEnabled {
            get {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("IsZoomControlEnabled", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.IsZoomControlEnabled;
            }
            set {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("IsZoomControlEnabled", AxHost.ActiveXInvokeKind.PropertySet);
                }
                ocx.IsZoomControlEnabled = value;
            }
        }

        /// <summary>
        /// Read-only string with DispId 39, fetched from the control on each read and returned
        /// without parsing.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(39)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public virtual string BrowserVersionString {
            get {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("BrowserVersionString", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.BrowserVersionString;
            }
        }
        
        /// <summary>
        /// Subscribers receive IEdgeControlEvents_OnScriptFinishedEvent arguments. The accessors
        /// work like a standard field-like event but are written out, so the backing field can also
        /// be read by RaiseOnOnScriptFinished.
        /// </summary>
        public event IEdgeControlEvents_OnScriptFinishedEventHandler OnScriptFinished {
            add {
                IEdgeControlEvents_OnScriptFinishedEventHandler handler_OnScriptFinished = this.OnOnScriptFinishedEvent;
                IEdgeControlEvents_OnScriptFinishedEventHandler handler_Prev_OnScriptFinished;
                // Lock-free subscribe: take a snapshot, build a new combined delegate from it, and
                // publish it only if the field still holds that snapshot. Delegates are immutable,
                // so a failed attempt leaves nothing half-changed and the loop just tries again
                // with the newer value.
                do {
                    handler_Prev_OnScriptFinished = handler_OnScriptFinished;
                    IEdgeControlEvents_OnScriptFinishedEventHandler handler_New_OnScriptFinished = ((IEdgeControlEvents_OnScriptFinishedEventHandler)(System.Delegate.Combine(handler_Prev_OnScriptFinished, value)));
                    // CompareExchange returns what the field held before the call. Example: this
                    // thread reads null and builds H1, but another thread stores H2 first;
                    // CompareExchange returns H2, which differs from the null snapshot, so the
                    // loop repeats, combines H2 with H1 and publishes both.
                    handler_OnScriptFinished = System.Threading.Interlocked.CompareExchange(ref this.OnOnScriptFinishedEvent, handler_New_OnScriptFinished, handler_Prev_OnScriptFinished);
                }
                while ((handler_OnScriptFinished != handler_Prev_OnScriptFinished));
            }
            // Lock-free unsubscribe using the same snapshot-and-exchange loop as add, so a removal
            // racing with another add or remove is retried rather than lost.
            remove {
                IEdgeControlEvents_OnScriptFinishedEventHandler handler_OnScriptFinished = this.OnOnScriptFinishedEvent;
                IEdgeControlEvents_OnScriptFinishedEventHandler handler_Prev_OnScriptFinished;
                do {
                    handler_Prev_OnScriptFinished = handler_OnScriptFinished;
                    // Delegate.Remove drops the last occurrence of the handler. Example: with A,
                    // B, A subscribed, removing A leaves A, B. Removing a handler that was never
                    // added returns the same list, so the exchange succeeds and nothing changes;
                    // removing the only handler leaves null.
                    IEdgeControlEvents_OnScriptFinishedEventHandler handler_New_OnScriptFinished = ((IEdgeControlEvents_OnScriptFinishedEventHandler)(System.Delegate.Remove(handler_Prev_OnScriptFinished, value)));
                    handler_OnScriptFinished = System.Threading.Interlocked.CompareExchange(ref this.OnOnScriptFinishedEvent, handler_New_OnScriptFinished, handler_Prev_OnScriptFinished);
                }
                while ((handler_OnScriptFinished != handler_Prev_OnScriptFinished));
            }
        }
        
        /// <summary>
        /// Handlers get IEdgeControlEvents_OnNavigationStartingEvent arguments. Adding the same
        /// handler twice puts it in the list twice, so it runs twice per notification until it is
        /// removed twice.
        /// </summary>
        public event IEdgeControlEvents_OnNavigationStartingEventHandler OnNavigationStarting {
            add {
                IEdgeControlEvents_OnNavigationStartingEventHandler handler_OnNavigationStarting = this.OnOnNavigationStartingEvent;
                IEdgeControlEvents_OnNavigationStartingEventHandler handler_Prev_OnNavigationStarting;
                do {
                    handler_Prev_OnNavigationStarting = handler_OnNavigationStarting;
                    // Delegate.Combine with a null snapshot returns value itself, so the first
                    // subscription stores the handler directly instead of wrapping it.
                    IEdgeControlEvents_OnNavigationStartingEventHandler handler_New_OnNavigationStarting = ((IEdgeControlEvents_OnNavigationStartingEventHandler)(System.Delegate.Combine(handler_Prev_OnNavigationStarting, value)));
                    handler_OnNavigationStarting = System.Threading.Interlocked.CompareExchange(ref this.OnOnNavigationStartingEvent, handler_New_OnNavigationStarting, handler_Prev_OnNavigationStarting);
                }
                while ((handler_OnNavigationStarting != handler_Prev_OnNavigationStarting));
            }
            remove {
                IEdgeControlEvents_OnNavigationStartingEventHandler handler_OnNavigationStarting = this.OnOnNavigationStartingEvent;
                IEdgeControlEvents_OnNavigationStartingEventHandler handler_Prev_OnNavigationStarting;
                do {
                    handler_Prev_OnNavigationStarting = handler_OnNavigationStarting;
                    IEdgeControlEvents_OnNavigationStartingEventHandler handler_New_OnNavigationStarting = ((IEdgeControlEvents_OnNavigationStartingEventHandler)(System.Delegate.Remove(handler_Prev_OnNavigationStarting, value)));
                    handler_OnNavigationStarting = System.Threading.Interlocked.CompareExchange(ref this.OnOnNavigationStartingEvent, handler_New_OnNavigationStarting, handler_Prev_OnNavigationStarting);
                }
                while ((handler_OnNavigationStarting != handler_Prev_OnNavigationStarting));
            }
        }
        
        /// <summary>
        /// Same thread-safe add and remove scheme as OnScriptFinished. Subscribing a null handler
        /// leaves the list as it was, because combining or removing null returns the other operand.
        /// </summary>
        public event IEdgeControlEvents_OnSourceChangedEventHandler OnSourceChanged {
            add {
                IEdgeControlEvents_OnSourceChangedEventHandler handler_OnSourceChanged = this.OnOnSourceChangedEvent;
                IEdgeControlEvents_OnSourceChangedEventHandler handler_Prev_OnSourceChanged;
                do {
                    handler_Prev_OnSourceChanged = handler_OnSourceChanged;
                    IEdgeControlEvents_OnSourceChangedEventHandler handler_New_OnSourceChanged = ((IEdgeControlEvents_OnSourceChangedEventHandler)(System.Delegate.Combine(handler_Prev_OnSourceChanged, value)));
                    handler_OnSourceChanged = System.Threading.Interlocked.CompareExchange(ref this.OnOnSourceChangedEvent, handler_New_OnSourceChanged, handler_Prev_OnSourceChanged);
                }
                while ((handler_OnSourceChanged != handler_Prev_OnSourceChanged));
            }
            remove {
                IEdgeControlEvents_OnSourceChangedEventHandler handler_OnSourceChanged = this.OnOnSourceChangedEvent;
                IEdgeControlEvents_OnSourceChangedEventHandler handler_Prev_OnSourceChanged;
                do {
                    handler_Prev_OnSourceChanged = handler_OnSourceChanged;
                    IEdgeControlEvents_OnSourceChangedEventHandler handler_New_OnSourceChanged = ((IEdgeControlEvents_OnSourceChangedEventHandler)(System.Delegate.Remove(handler_Prev_OnSourceChanged, value)));
                    handler_OnSourceChanged = System.Threading.Interlocked.CompareExchange(ref this.OnOnSourceChangedEvent, handler_New_OnSourceChanged, handler_Prev_OnSourceChanged);
                }
                while ((handler_OnSourceChanged != handler_Prev_OnSourceChanged));
            }
        }
        
        /// <summary>
        /// Handlers are stored in OnOnNavigationCompleteEvent and fire only when
        /// RaiseOnOnNavigationComplete is called. Subscribing before the control is created is
        /// allowed, since the accessors never touch ocx.
        /// </summary>
        public event IEdgeControlEvents_OnNavigationCompleteEventHandler OnNavigationComplete {
            add {
                IEdgeControlEvents_OnNavigationCompleteEventHandler handler_OnNavigationComplete = this.OnOnNavigationCompleteEvent;
                IEdgeControlEvents_OnNavigationCompleteEventHandler handler_Prev_OnNavigationComplete;
                do {
                    handler_Prev_OnNavigationComplete = handler_OnNavigationComplete;
                    IEdgeControlEvents_OnNavigationCompleteEventHandler handler_New_OnNavigationComplete = ((IEdgeControlEvents_OnNavigationCompleteEventHandler)(System.Delegate.Combine(handler_Prev_OnNavigationComplete, value)));
                    handler_OnNavigationComplete = System.Threading.Interlocked.CompareExchange(ref this.OnOnNavigationCompleteEvent, handler_New_OnNavigationComplete, handler_Prev_OnNavigationComplete);
                }
                while ((handler_OnNavigationComplete != handler_Prev_OnNavigationComplete));
            }
            remove {
                IEdgeControlEvents_OnNavigationCompleteEventHandler handler_OnNavigationComplete = this.OnOnNavigationCompleteEvent;
                IEdgeControlEvents_OnNavigationCompleteEventHandler handler_Prev_OnNavigationComplete;
                do {
                    handler_Prev_OnNavigationComplete = handler_OnNavigationComplete;
                    IEdgeControlEvents_OnNavigationCompleteEventHandler handler_New_OnNavigationComplete = ((IEdgeControlEvents_OnNavigationCompleteEventHandler)(System.Delegate.Remove(handler_Prev_OnNavigationComplete, value)));
                    handler_OnNavigationComplete = System.Threading.Interlocked.CompareExchange(ref this.OnOnNavigationCompleteEvent, handler_New_OnNavigationComplete, handler_Prev_OnNavigationComplete);
                }
                while ((handler_OnNavigationComplete != handler_Prev_OnNavigationComplete));
            }
        }
        
        /// <summary>
        /// Carries IEdgeControlEvents_OnTabOutEvent arguments. As with every event here, adding or
        /// removing handlers needs no live COM object and never throws
        /// InvalidActiveXStateException.
        /// </summary>
        public event IEdgeControlEvents_OnTabOutEventHandler OnTabOut {
            add {
                IEdgeControlEvents_OnTabOutEventHandler handler_OnTabOut = this.OnOnTabOutEvent;
                IEdgeControlEvents_OnTabOutEventHandler handler_Prev_OnTabOut;
                do {
                    handler_Prev_OnTabOut = handler_OnTabOut;
                    IEdgeControlEvents_OnTabOutEventHandler handler_New_OnTabOut = ((IEdgeControlEvents_OnTabOutEventHandler)(System.Delegate.Combine(handler_Prev_OnTabOut, value)));
                    handler_OnTabOut = System.Threading.Interlocked.CompareExchange(ref this.OnOnTabOutEvent, handler_New_OnTabOut, handler_Prev_OnTabOut);
                }
                while ((handler_OnTabOut != handler_Prev_OnTabOut));
            }
            remove {
                IEdgeControlEvents_OnTabOutEventHandler handler_OnTabOut = this.OnOnTabOutEvent;
                IEdgeControlEvents_OnTabOutEventHandler handler_Prev_OnTabOut;
                do {
                    handler_Prev_OnTabOut = handler_OnTabOut;
                    IEdgeControlEvents_OnTabOutEventHandler handler_New_OnTabOut = ((IEdgeControlEvents_OnTabOutEventHandler)(System.Delegate.Remove(handler_Prev_OnTabOut, value)));
                    handler_OnTabOut = System.Threading.Interlocked.CompareExchange(ref this.OnOnTabOutEvent, handler_New_OnTabOut, handler_Prev_OnTabOut);
                }
                while ((handler_OnTabOut != handler_Prev_OnTabOut));
            }
        }
        
        /// <summary>
        /// Separate from the GotFocus event inherited from Control: Windows Forms focus changes do
        /// not fire it. Its handlers run only when RaiseOnOnGotFocus is called, and they receive
        /// plain EventArgs.
        /// </summary>
        public event EventHandler OnGotFocus {
            add {
                EventHandler handler_OnGotFocus = this.OnOnGotFocusEvent;
                EventHandler handler_Prev_OnGotFocus;
                do {
                    handler_Prev_OnGotFocus = handler_OnGotFocus;
                    EventHandler handler_New_OnGotFocus = ((EventHandler)(System.Delegate.Combine(handler_Prev_OnGotFocus, value)));
                    handler_OnGotFocus = System.Threading.Interlocked.CompareExchange(ref this.OnOnGotFocusEvent, handler_New_OnGotFocus, handler_Prev_OnGotFocus);
                }
                while ((handler_OnGotFocus != handler_Prev_OnGotFocus));
            }
            remove {
                EventHandler handler_OnGotFocus = this.OnOnGotFocusEvent;
                EventHandler handler_Prev_OnGotFocus;
                do {
                    handler_Prev_OnGotFocus = handler_OnGotFocus;
                    EventHandler handler_New_OnGotFocus = ((EventHandler)(System.Delegate.Remove(handler_Prev_OnGotFocus, value)));
                    handler_OnGotFocus = System.Threading.Interlocked.CompareExchange(ref this.OnOnGotFocusEvent, handler_New_OnGotFocus, handler_Prev_OnGotFocus);
                }
                while ((handler_OnGotFocus != handler_Prev_OnGotFocus));
            }
        }
        
        /// <summary>
        /// Like OnGotFocus, this event is unrelated to the inherited LostFocus event; only
        /// RaiseOnOnLostFocus invokes its handlers.
        /// </summary>
        public event EventHandler OnLostFocus {
            add {
                EventHandler handler_OnLostFocus = this.OnOnLostFocusEvent;
                EventHandler handler_Prev_OnLostFocus;
                do {
                    handler_Prev_OnLostFocus = handler_OnLostFocus;
                    EventHandler handler_New_OnLostFocus = ((EventHandler)(System.Delegate.Combine(handler_Prev_OnLostFocus, value)));
                    handler_OnLostFocus = System.Threading.Interlocked.CompareExchange(ref this.OnOnLostFocusEvent, handler_New_OnLostFocus, handler_Prev_OnLostFocus);
                }
                while ((handler_OnLostFocus != handler_Prev_OnLostFocus));
            }
            remove {
                EventHandler handler_OnLostFocus = this.OnOnLostFocusEvent;
                EventHandler handler_Prev_OnLostFocus;
                do {
                    handler_Prev_OnLostFocus = handler_OnLostFocus;
                    EventHandler handler_New_OnLostFocus = ((EventHandler)(System.Delegate.Remove(handler_Prev_OnLostFocus, value)));
                    handler_OnLostFocus = System.Threading.Interlocked.CompareExchange(ref this.OnOnLostFocusEvent, handler_New_OnLostFocus, handler_Prev_OnLostFocus);
                }
                while ((handler_OnLostFocus != handler_Prev_OnLostFocus));
            }
        }
        
        /// <summary>
        /// Title notifications arrive with IEdgeControlEvents_OnDocumentTitleChangedEvent
        /// arguments. The DocumentTitle property can be read from a handler, but reading it throws
        /// if the interface has since been detached.
        /// </summary>
        public event IEdgeControlEvents_OnDocumentTitleChangedEventHandler OnDocumentTitleChanged {
            add {
                IEdgeControlEvents_OnDocumentTitleChangedEventHandler handler_OnDocumentTitleChanged = this.OnOnDocumentTitleChangedEvent;
                IEdgeControlEvents_OnDocumentTitleChangedEventHandler handler_Prev_OnDocumentTitleChanged;
                do {
                    handler_Prev_OnDocumentTitleChanged = handler_OnDocumentTitleChanged;
                    IEdgeControlEvents_OnDocumentTitleChangedEventHandler handler_New_OnDocumentTitleChanged = ((IEdgeControlEvents_OnDocumentTitleChangedEventHandler)(System.Delegate.Combine(handler_Prev_OnDocumentTitleChanged, value)));
                    handler_OnDocumentTitleChanged = System.Threading.Interlocked.CompareExchange(ref this.OnOnDocumentTitleChangedEvent, handler_New_OnDocumentTitleChanged, handler_Prev_OnDocumentTitleChanged);
                }
                while ((handler_OnDocumentTitleChanged != handler_Prev_OnDocumentTitleChanged));
            }
            remove {
                IEdgeControlEvents_OnDocumentTitleChangedEventHandler handler_OnDocumentTitleChanged = this.OnOnDocumentTitleChangedEvent;
                IEdgeControlEvents_OnDocumentTitleChangedEventHandler handler_Prev_OnDocumentTitleChanged;
                do {
                    handler_Prev_OnDocumentTitleChanged = handler_OnDocumentTitleChanged;
                    IEdgeControlEvents_OnDocumentTitleChangedEventHandler handler_New_OnDocumentTitleChanged = ((IEdgeControlEvents_OnDocumentTitleChangedEventHandler)(System.Delegate.Remove(handler_Prev_OnDocumentTitleChanged, value)));
                    handler_OnDocumentTitleChanged = System.Threading.Interlocked.CompareExchange(ref this.OnOnDocumentTitleChangedEvent, handler_New_OnDocumentTitleChanged, handler_Prev_OnDocumentTitleChanged);
                }
                while ((handler_OnDocumentTitleChanged != handler_Prev_OnDocumentTitleChanged));
            }
        }
        
        /// <summary>
        /// Stores handlers in OnOnZoomFactorChangedEvent using the compare-and-swap loop, so
        /// subscriptions made from several threads at once all survive.
        /// </summary>
        public event IEdgeControlEvents_OnZoomFactorChangedEventHandler OnZoomFactorChanged {
            add {
                IEdgeControlEvents_OnZoomFactorChangedEventHandler handler_OnZoomFactorChanged = this.OnOnZoomFactorChangedEvent;
                IEdgeControlEvents_OnZoomFactorChangedEventHandler handler_Prev_OnZoomFactorChanged;
                do {
                    handler_Prev_OnZoomFactorChanged = handler_OnZoomFactorChanged;
                    IEdgeControlEvents_OnZoomFactorChangedEventHandler handler_New_OnZoomFactorChanged = ((IEdgeControlEvents_OnZoomFactorChangedEventHandler)(System.Delegate.Combine(handler_Prev_OnZoomFactorChanged, value)));
                    handler_OnZoomFactorChanged = System.Threading.Interlocked.CompareExchange(ref this.OnOnZoomFactorChangedEvent, handler_New_OnZoomFactorChanged, handler_Prev_OnZoomFactorChanged);
                }
                while ((handler_OnZoomFactorChanged != handler_Prev_OnZoomFactorChanged));
            }
            remove {
                IEdgeControlEvents_OnZoomFactorChangedEventHandler handler_OnZoomFactorChanged = this.OnOnZoomFactorChangedEvent;
                IEdgeControlEvents_OnZoomFactorChangedEventHandler handler_Prev_OnZoomFactorChanged;
                do {
                    handler_Prev_OnZoomFactorChanged = handler_OnZoomFactorChanged;
                    IEdgeControlEvents_OnZoomFactorChangedEventHandler handler_New_OnZoomFactorChanged = ((IEdgeControlEvents_OnZoomFactorChangedEventHandler)(System.Delegate.Remove(handler_Prev_OnZoomFactorChanged, value)));
                    handler_OnZoomFactorChanged = System.Threading.Interlocked.CompareExchange(ref this.OnOnZoomFactorChangedEvent, handler_New_OnZoomFactorChanged, handler_Prev_OnZoomFactorChanged);
                }
                while ((handler_OnZoomFactorChanged != handler_Prev_OnZoomFactorChanged));
            }
        }
        
        /// <summary>
        /// Handlers receive IEdgeControlEvents_OnProcessFailedEvent arguments. Subscribing does not
        /// keep the control alive or stop it from failing; it only records the delegate.
        /// </summary>
        public event IEdgeControlEvents_OnProcessFailedEventHandler OnProcessFailed {
            add {
                IEdgeControlEvents_OnProcessFailedEventHandler handler_OnProcessFailed = this.OnOnProcessFailedEvent;
                IEdgeControlEvents_OnProcessFailedEventHandler handler_Prev_OnProcessFailed;
                do {
                    handler_Prev_OnProcessFailed = handler_OnProcessFailed;
                    IEdgeControlEvents_OnProcessFailedEventHandler handler_New_OnProcessFailed = ((IEdgeControlEvents_OnProcessFailedEventHandler)(System.Delegate.Combine(handler_Prev_OnProcessFailed, value)));
                    handler_OnProcessFailed = System.Threading.Interlocked.CompareExchange(ref this.OnOnProcessFailedEvent, handler_New_OnProcessFailed, handler_Prev_OnProcessFailed);
                }
                while ((handler_OnProcessFailed != handler_Prev_OnProcessFailed));
            }
            remove {
                IEdgeControlEvents_OnProcessFailedEventHandler handler_OnProcessFailed = this.OnOnProcessFailedEvent;
                IEdgeControlEvents_OnProcessFailedEventHandler handler_Prev_OnProcessFailed;
                do {
                    handler_Prev_OnProcessFailed = handler_OnProcessFailed;
                    IEdgeControlEvents_OnProcessFailedEventHandler handler_New_OnProcessFailed = ((IEdgeControlEvents_OnProcessFailedEventHandler)(System.Delegate.Remove(handler_Prev_OnProcessFailed, value)));
                    handler_OnProcessFailed = System.Threading.Interlocked.CompareExchange(ref this.OnOnProcessFailedEvent, handler_New_OnProcessFailed, handler_Prev_OnProcessFailed);
                }
                while ((handler_OnProcessFailed != handler_Prev_OnProcessFailed));
            }
        }
        
        /// <summary>
        /// The event exists whatever IsWebMessageEnabled is set to; this class never checks that
        /// property before adding, removing or raising.
        /// </summary>
        public event IEdgeControlEvents_OnWebMessageReceivedEventHandler OnWebMessageReceived {
            add {
                IEdgeControlEvents_OnWebMessageReceivedEventHandler handler_OnWebMessageReceived = this.OnOnWebMessageReceivedEvent;
                IEdgeControlEvents_OnWebMessageReceivedEventHandler handler_Prev_OnWebMessageReceived;
                do {
                    handler_Prev_OnWebMessageReceived = handler_OnWebMessageReceived;
                    IEdgeControlEvents_OnWebMessageReceivedEventHandler handler_New_OnWebMessageReceived = ((IEdgeControlEvents_OnWebMessageReceivedEventHandler)(System.Delegate.Combine(handler_Prev_OnWebMessageReceived, value)));
                    handler_OnWebMessageReceived = System.Threading.Interlocked.CompareExchange(ref this.OnOnWebMessageReceivedEvent, handler_New_OnWebMessageReceived, handler_Prev_OnWebMessageReceived);
                }
                while ((handler_OnWebMessageReceived != handler_Prev_OnWebMessageReceived));
            }
            remove {
                IEdgeControlEvents_OnWebMessageReceivedEventHandler handler_OnWebMessageReceived = this.OnOnWebMessageReceivedEvent;
                IEdgeControlEvents_OnWebMessageReceivedEventHandler handler_Prev_OnWebMessageReceived;
                do {
                    handler_Prev_OnWebMessageReceived = handler_OnWebMessageReceived;
                    IEdgeControlEvents_OnWebMessageReceivedEventHandler handler_New_OnWebMessageReceived = ((IEdgeControlEvents_OnWebMessageReceivedEventHandler)(System.Delegate.Remove(handler_Prev_OnWebMessageReceived, value)));
                    handler_OnWebMessageReceived = System.Threading.Interlocked.CompareExchange(ref this.OnOnWebMessageReceivedEvent, handler_New_OnWebMessageReceived, handler_Prev_OnWebMessageReceived);
                }
                while ((handler_OnWebMessageReceived != handler_Prev_OnWebMessageReceived));
            }
        }
        
        /// <summary>
        /// Handlers receive IEdgeControlEvents_OnPermissionRequestedEvent arguments. Any response a
        /// handler sets on those arguments is left to the argument type and the control, since this
        /// class adds nothing in between.
        /// </summary>
        public event IEdgeControlEvents_OnPermissionRequestedEventHandler OnPermissionRequested {
            add {
                IEdgeControlEvents_OnPermissionRequestedEventHandler handler_OnPermissionRequested = this.OnOnPermissionRequestedEvent;
                IEdgeControlEvents_OnPermissionRequestedEventHandler handler_Prev_OnPermissionRequested;
                do {
                    handler_Prev_OnPermissionRequested = handler_OnPermissionRequested;
                    IEdgeControlEvents_OnPermissionRequestedEventHandler handler_New_OnPermissionRequested = ((IEdgeControlEvents_OnPermissionRequestedEventHandler)(System.Delegate.Combine(handler_Prev_OnPermissionRequested, value)));
                    handler_OnPermissionRequested = System.Threading.Interlocked.CompareExchange(ref this.OnOnPermissionRequestedEvent, handler_New_OnPermissionRequested, handler_Prev_OnPermissionRequested);
                }
                while ((handler_OnPermissionRequested != handler_Prev_OnPermissionRequested));
            }
            remove {
                IEdgeControlEvents_OnPermissionRequestedEventHandler handler_OnPermissionRequested = this.OnOnPermissionRequestedEvent;
                IEdgeControlEvents_OnPermissionRequestedEventHandler handler_Prev_OnPermissionRequested;
                do {
                    handler_Prev_OnPermissionRequested = handler_OnPermissionRequested;
                    IEdgeControlEvents_OnPermissionRequestedEventHandler handler_New_OnPermissionRequested = ((IEdgeControlEvents_OnPermissionRequestedEventHandler)(System.Delegate.Remove(handler_Prev_OnPermissionRequested, value)));
                    handler_OnPermissionRequested = System.Threading.Interlocked.CompareExchange(ref this.OnOnPermissionRequestedEvent, handler_New_OnPermissionRequested, handler_Prev_OnPermissionRequested);
                }
                while ((handler_OnPermissionRequested != handler_Prev_OnPermissionRequested));
            }
        }
        
        /// <summary>
        /// Stores script-dialog handlers in OnOnScriptDialogOpeningEvent. The remove loop tolerates
        /// removing a handler that was never added and leaves the list untouched.
        /// </summary>
        public event IEdgeControlEvents_OnScriptDialogOpeningEventHandler OnScriptDialogOpening {
            add {
                IEdgeControlEvents_OnScriptDialogOpeningEventHandler handler_OnScriptDialogOpening = this.OnOnScriptDialogOpeningEvent;
                IEdgeControlEvents_OnScriptDialogOpeningEventHandler handler_Prev_OnScriptDialogOpening;
                do {
                    handler_Prev_OnScriptDialogOpening = handler_OnScriptDialogOpening;
                    IEdgeControlEvents_OnScriptDialogOpeningEventHandler handler_New_OnScriptDialogOpening = ((IEdgeControlEvents_OnScriptDialogOpeningEventHandler)(System.Delegate.Combine(handler_Prev_OnScriptDialogOpening, value)));
                    handler_OnScriptDialogOpening = System.Threading.Interlocked.CompareExchange(ref this.OnOnScriptDialogOpeningEvent, handler_New_OnScriptDialogOpening, handler_Prev_OnScriptDialogOpening);
                }
                while ((handler_OnScriptDialogOpening != handler_Prev_OnScriptDialogOpening));
            }
            remove {
                IEdgeControlEvents_OnScriptDialogOpeningEventHandler handler_OnScriptDialogOpening = this.OnOnScriptDialogOpeningEvent;
                IEdgeControlEvents_OnScriptDialogOpeningEventHandler handler_Prev_OnScriptDialogOpening;
                do {
                    handler_Prev_OnScriptDialogOpening = handler_OnScriptDialogOpening;
                    IEdgeControlEvents_OnScriptDialogOpeningEventHandler handler_New_OnScriptDialogOpening = ((IEdgeControlEvents_OnScriptDialogOpeningEventHandler)(System.Delegate.Remove(handler_Prev_OnScriptDialogOpening, value)));
                    handler_OnScriptDialogOpening = System.Threading.Interlocked.CompareExchange(ref this.OnOnScriptDialogOpeningEvent, handler_New_OnScriptDialogOpening, handler_Prev_OnScriptDialogOpening);
                }
                while ((handler_OnScriptDialogOpening != handler_Prev_OnScriptDialogOpening));
            }
        }
        
        /// <summary>
        /// Handlers get IEdgeControlEvents_OnNewWindowRequestedEvent arguments. ProvideNewWindow is
        /// the method in this class that passes a defer token and a window object back to the
        /// control.
        /// </summary>
        public event IEdgeControlEvents_OnNewWindowRequestedEventHandler OnNewWindowRequested {
            add {
                IEdgeControlEvents_OnNewWindowRequestedEventHandler handler_OnNewWindowRequested = this.OnOnNewWindowRequestedEvent;
                IEdgeControlEvents_OnNewWindowRequestedEventHandler handler_Prev_OnNewWindowRequested;
                do {
                    handler_Prev_OnNewWindowRequested = handler_OnNewWindowRequested;
                    IEdgeControlEvents_OnNewWindowRequestedEventHandler handler_New_OnNewWindowRequested = ((IEdgeControlEvents_OnNewWindowRequestedEventHandler)(System.Delegate.Combine(handler_Prev_OnNewWindowRequested, value)));
                    handler_OnNewWindowRequested = System.Threading.Interlocked.CompareExchange(ref this.OnOnNewWindowRequestedEvent, handler_New_OnNewWindowRequested, handler_Prev_OnNewWindowRequested);
                }
                while ((handler_OnNewWindowRequested != handler_Prev_OnNewWindowRequested));
            }
            remove {
                IEdgeControlEvents_OnNewWindowRequestedEventHandler handler_OnNewWindowRequested = this.OnOnNewWindowRequestedEvent;
                IEdgeControlEvents_OnNewWindowRequestedEventHandler handler_Prev_OnNewWindowRequested;
                do {
                    handler_Prev_OnNewWindowRequested = handler_OnNewWindowRequested;
                    IEdgeControlEvents_OnNewWindowRequestedEventHandler handler_New_OnNewWindowRequested = ((IEdgeControlEvents_OnNewWindowRequestedEventHandler)(System.Delegate.Remove(handler_Prev_OnNewWindowRequested, value)));
                    handler_OnNewWindowRequested = System.Threading.Interlocked.CompareExchange(ref this.OnOnNewWindowRequestedEvent, handler_New_OnNewWindowRequested, handler_Prev_OnNewWindowRequested);
                }
                while ((handler_OnNewWindowRequested != handler_Prev_OnNewWindowRequested));
            }
        }
        
        /// <summary>
        /// Uses plain EventHandler, so no data about the created view travels with the
        /// notification; the WebView property can be read afterwards to get the object.
        /// </summary>
        public event EventHandler OnWebViewCreated {
            add {
                EventHandler handler_OnWebViewCreated = this.OnOnWebViewCreatedEvent;
                EventHandler handler_Prev_OnWebViewCreated;
                do {
                    handler_Prev_OnWebViewCreated = handler_OnWebViewCreated;
                    EventHandler handler_New_OnWebViewCreated = ((EventHandler)(System.Delegate.Combine(handler_Prev_OnWebViewCreated, value)));
                    handler_OnWebViewCreated = System.Threading.Interlocked.CompareExchange(ref this.OnOnWebViewCreatedEvent, handler_New_OnWebViewCreated, handler_Prev_OnWebViewCreated);
                }
                while ((handler_OnWebViewCreated != handler_Prev_OnWebViewCreated));
            }
            remove {
                EventHandler handler_OnWebViewCreated = this.OnOnWebViewCreatedEvent;
                EventHandler handler_Prev_OnWebViewCreated;
                do {
                    handler_Prev_OnWebViewCreated = handler_OnWebViewCreated;
                    EventHandler handler_New_OnWebViewCreated = ((EventHandler)(System.Delegate.Remove(handler_Prev_OnWebViewCreated, value)));
                    handler_OnWebViewCreated = System.Threading.Interlocked.CompareExchange(ref this.OnOnWebViewCreatedEvent, handler_New_OnWebViewCreated, handler_Prev_OnWebViewCreated);
                }
                while ((handler_OnWebViewCreated != handler_Prev_OnWebViewCreated));
            }
        }
        
        /// <summary>
        /// Handlers receive IEdgeControlEvents_OnQueryFinishedEvent arguments. QueryAllCookies and
        /// QueryCookies return void, so none of their results reach the caller directly from those
        /// calls.
        /// </summary>
        public event IEdgeControlEvents_OnQueryFinishedEventHandler OnQueryFinished {
            add {
                IEdgeControlEvents_OnQueryFinishedEventHandler handler_OnQueryFinished = this.OnOnQueryFinishedEvent;
                IEdgeControlEvents_OnQueryFinishedEventHandler handler_Prev_OnQueryFinished;
                do {
                    handler_Prev_OnQueryFinished = handler_OnQueryFinished;
                    IEdgeControlEvents_OnQueryFinishedEventHandler handler_New_OnQueryFinished = ((IEdgeControlEvents_OnQueryFinishedEventHandler)(System.Delegate.Combine(handler_Prev_OnQueryFinished, value)));
                    handler_OnQueryFinished = System.Threading.Interlocked.CompareExchange(ref this.OnOnQueryFinishedEvent, handler_New_OnQueryFinished, handler_Prev_OnQueryFinished);
                }
                while ((handler_OnQueryFinished != handler_Prev_OnQueryFinished));
            }
            remove {
                IEdgeControlEvents_OnQueryFinishedEventHandler handler_OnQueryFinished = this.OnOnQueryFinishedEvent;
                IEdgeControlEvents_OnQueryFinishedEventHandler handler_Prev_OnQueryFinished;
                do {
                    handler_Prev_OnQueryFinished = handler_OnQueryFinished;
                    IEdgeControlEvents_OnQueryFinishedEventHandler handler_New_OnQueryFinished = ((IEdgeControlEvents_OnQueryFinishedEventHandler)(System.Delegate.Remove(handler_Prev_OnQueryFinished, value)));
                    handler_OnQueryFinished = System.Threading.Interlocked.CompareExchange(ref this.OnOnQueryFinishedEvent, handler_New_OnQueryFinished, handler_Prev_OnQueryFinished);
                }
                while ((handler_OnQueryFinished != handler_Prev_OnQueryFinished));
            }
        }
        
        /// <summary>
        /// Stores handlers for IEdgeControlEvents_OnWebResourceRequestedEvent. AddRequestFilter,
        /// RemoveRequestFilter and ProvideWebResponse are forwarded separately and do not read this
        /// field.
        /// </summary>
        public event IEdgeControlEvents_OnWebResourceRequestedEventHandler OnWebResourceRequested {
            add {
                IEdgeControlEvents_OnWebResourceRequestedEventHandler handler_OnWebResourceRequested = this.OnOnWebResourceRequestedEvent;
                IEdgeControlEvents_OnWebResourceRequestedEventHandler handler_Prev_OnWebResourceRequested;
                do {
                    handler_Prev_OnWebResourceRequested = handler_OnWebResourceRequested;
                    IEdgeControlEvents_OnWebResourceRequestedEventHandler handler_New_OnWebResourceRequested = ((IEdgeControlEvents_OnWebResourceRequestedEventHandler)(System.Delegate.Combine(handler_Prev_OnWebResourceRequested, value)));
                    handler_OnWebResourceRequested = System.Threading.Interlocked.CompareExchange(ref this.OnOnWebResourceRequestedEvent, handler_New_OnWebResourceRequested, handler_Prev_OnWebResourceRequested);
                }
                while ((handler_OnWebResourceRequested != handler_Prev_OnWebResourceRequested));
            }
            remove {
                IEdgeControlEvents_OnWebResourceRequestedEventHandler handler_OnWebResourceRequested = this.OnOnWebResourceRequestedEvent;
                IEdgeControlEvents_OnWebResourceRequestedEventHandler handler_Prev_OnWebResourceRequested;
                do {
                    handler_Prev_OnWebResourceRequested = handler_OnWebResourceRequested;
                    IEdgeControlEvents_OnWebResourceRequestedEventHandler handler_New_OnWebResourceRequested = ((IEdgeControlEvents_OnWebResourceRequestedEventHandler)(System.Delegate.Remove(handler_Prev_OnWebResourceRequested, value)));
                    handler_OnWebResourceRequested = System.Threading.Interlocked.CompareExchange(ref this.OnOnWebResourceRequestedEvent, handler_New_OnWebResourceRequested, handler_Prev_OnWebResourceRequested);
                }
                while ((handler_OnWebResourceRequested != handler_Prev_OnWebResourceRequested));
            }
        }
        
        /// <summary>
        /// Handlers receive IEdgeControlEvents_OnDevtoolsEventEvent arguments. The doubled "Event"
        /// in the names comes from the event being called OnDevtoolsEvent plus the usual Event
        /// suffix.
        /// </summary>
        public event IEdgeControlEvents_OnDevtoolsEventEventHandler OnDevtoolsEvent {
            add {
                IEdgeControlEvents_OnDevtoolsEventEventHandler handler_OnDevtoolsEvent = this.OnOnDevtoolsEventEvent;
                IEdgeControlEvents_OnDevtoolsEventEventHandler handler_Prev_OnDevtoolsEvent;
                do {
                    handler_Prev_OnDevtoolsEvent = handler_OnDevtoolsEvent;
                    IEdgeControlEvents_OnDevtoolsEventEventHandler handler_New_OnDevtoolsEvent = ((IEdgeControlEvents_OnDevtoolsEventEventHandler)(System.Delegate.Combine(handler_Prev_OnDevtoolsEvent, value)));
                    handler_OnDevtoolsEvent = System.Threading.Interlocked.CompareExchange(ref this.OnOnDevtoolsEventEvent, handler_New_OnDevtoolsEvent, handler_Prev_OnDevtoolsEvent);
                }
                while ((handler_OnDevtoolsEvent != handler_Prev_OnDevtoolsEvent));
            }
            remove {
                IEdgeControlEvents_OnDevtoolsEventEventHandler handler_OnDevtoolsEvent = this.OnOnDevtoolsEventEvent;
                IEdgeControlEvents_OnDevtoolsEventEventHandler handler_Prev_OnDevtoolsEvent;
                do {
                    handler_Prev_OnDevtoolsEvent = handler_OnDevtoolsEvent;
                    IEdgeControlEvents_OnDevtoolsEventEventHandler handler_New_OnDevtoolsEvent = ((IEdgeControlEvents_OnDevtoolsEventEventHandler)(System.Delegate.Remove(handler_Prev_OnDevtoolsEvent, value)));
                    handler_OnDevtoolsEvent = System.Threading.Interlocked.CompareExchange(ref this.OnOnDevtoolsEventEvent, handler_New_OnDevtoolsEvent, handler_Prev_OnDevtoolsEvent);
                }
                while ((handler_OnDevtoolsEvent != handler_Prev_OnDevtoolsEvent));
            }
        }
        
        /// <summary>
        /// Same add and remove loops as the other events, over
        /// OnOnContainsFullScreenElementChangedEvent; raising it is left to
        /// RaiseOnOnContainsFullScreenElementChanged.
        /// </summary>
        public event IEdgeControlEvents_OnContainsFullScreenElementChangedEventHandler OnContainsFullScreenElementChanged {
            add {
                IEdgeControlEvents_OnContainsFullScreenElementChangedEventHandler handler_OnContainsFullScreenElementChanged = this.OnOnContainsFullScreenElementChangedEvent;
                IEdgeControlEvents_OnContainsFullScreenElementChangedEventHandler handler_Prev_OnContainsFullScreenElementChanged;
                do {
                    handler_Prev_OnContainsFullScreenElementChanged = handler_OnContainsFullScreenElementChanged;
                    IEdgeControlEvents_OnContainsFullScreenElementChangedEventHandler handler_New_OnContainsFullScreenElementChanged = ((IEdgeControlEvents_OnContainsFullScreenElementChangedEventHandler)(System.Delegate.Combine(handler_Prev_OnContainsFullScreenElementChanged, value)));
                    handler_OnContainsFullScreenElementChanged = System.Threading.Interlocked.CompareExchange(ref this.OnOnContainsFullScreenElementChangedEvent, handler_New_OnContainsFullScreenElementChanged, handler_Prev_OnContainsFullScreenElementChanged);
                }
                while ((handler_OnContainsFullScreenElementChanged != handler_Prev_OnContainsFullScreenElementChanged));
            }
            remove {
                IEdgeControlEvents_OnContainsFullScreenElementChangedEventHandler handler_OnContainsFullScreenElementChanged = this.OnOnContainsFullScreenElementChangedEvent;
                IEdgeControlEvents_OnContainsFullScreenElementChangedEventHandler handler_Prev_OnContainsFullScreenElementChanged;
                do {
                    handler_Prev_OnContainsFullScreenElementChanged = handler_OnContainsFullScreenElementChanged;
                    IEdgeControlEvents_OnContainsFullScreenElementChangedEventHandler handler_New_OnContainsFullScreenElementChanged = ((IEdgeControlEvents_OnContainsFullScreenElementChangedEventHandler)(System.Delegate.Remove(handler_Prev_OnContainsFullScreenElementChanged, value)));
                    handler_OnContainsFullScreenElementChanged = System.Threading.Interlocked.CompareExchange(ref this.OnOnContainsFullScreenElementChangedEvent, handler_New_OnContainsFullScreenElementChanged, handler_Prev_OnContainsFullScreenElementChanged);
                }
                while ((handler_OnContainsFullScreenElementChanged != handler_Prev_OnContainsFullScreenElementChanged));
            }
        }
        
        /// <summary>
        /// Handlers receive IEdgeControlEvents_OnAcceleratorKeyPressedEvent arguments. The event is
        /// independent of the key events inherited from Control.
        /// </summary>
        public event IEdgeControlEvents_OnAcceleratorKeyPressedEventHandler OnAcceleratorKeyPressed {
            add {
                IEdgeControlEvents_OnAcceleratorKeyPressedEventHandler handler_OnAcceleratorKeyPressed = this.OnOnAcceleratorKeyPressedEvent;
                IEdgeControlEvents_OnAcceleratorKeyPressedEventHandler handler_Prev_OnAcceleratorKeyPressed;
                do {
                    handler_Prev_OnAcceleratorKeyPressed = handler_OnAcceleratorKeyPressed;
                    IEdgeControlEvents_OnAcceleratorKeyPressedEventHandler handler_New_OnAcceleratorKeyPressed = ((IEdgeControlEvents_OnAcceleratorKeyPressedEventHandler)(System.Delegate.Combine(handler_Prev_OnAcceleratorKeyPressed, value)));
                    handler_OnAcceleratorKeyPressed = System.Threading.Interlocked.CompareExchange(ref this.OnOnAcceleratorKeyPressedEvent, handler_New_OnAcceleratorKeyPressed, handler_Prev_OnAcceleratorKeyPressed);
                }
                while ((handler_OnAcceleratorKeyPressed != handler_Prev_OnAcceleratorKeyPressed));
            }
            remove {
                IEdgeControlEvents_OnAcceleratorKeyPressedEventHandler handler_OnAcceleratorKeyPressed = this.OnOnAcceleratorKeyPressedEvent;
                IEdgeControlEvents_OnAcceleratorKeyPressedEventHandler handler_Prev_OnAcceleratorKeyPressed;
                do {
                    handler_Prev_OnAcceleratorKeyPressed = handler_OnAcceleratorKeyPressed;
                    IEdgeControlEvents_OnAcceleratorKeyPressedEventHandler handler_New_OnAcceleratorKeyPressed = ((IEdgeControlEvents_OnAcceleratorKeyPressedEventHandler)(System.Delegate.Remove(handler_Prev_OnAcceleratorKeyPressed, value)));
                    handler_OnAcceleratorKeyPressed = System.Threading.Interlocked.CompareExchange(ref this.OnOnAcceleratorKeyPressedEvent, handler_New_OnAcceleratorKeyPressed, handler_Prev_OnAcceleratorKeyPressed);
                }
                while ((handler_OnAcceleratorKeyPressed != handler_Prev_OnAcceleratorKeyPressed));
            }
        }
        
        /// <summary>
        /// Plain EventHandler event; subscribers learn only that the notification happened and who
        /// sent it, as supplied to RaiseOnOnMenuShortcut.
        /// </summary>
        public event EventHandler OnMenuShortcut {
            add {
                EventHandler handler_OnMenuShortcut = this.OnOnMenuShortcutEvent;
                EventHandler handler_Prev_OnMenuShortcut;
                do {
                    handler_Prev_OnMenuShortcut = handler_OnMenuShortcut;
                    EventHandler handler_New_OnMenuShortcut = ((EventHandler)(System.Delegate.Combine(handler_Prev_OnMenuShortcut, value)));
                    handler_OnMenuShortcut = System.Threading.Interlocked.CompareExchange(ref this.OnOnMenuShortcutEvent, handler_New_OnMenuShortcut, handler_Prev_OnMenuShortcut);
                }
                while ((handler_OnMenuShortcut != handler_Prev_OnMenuShortcut));
            }
            remove {
                EventHandler handler_OnMenuShortcut = this.OnOnMenuShortcutEvent;
                EventHandler handler_Prev_OnMenuShortcut;
                do {
                    handler_Prev_OnMenuShortcut = handler_OnMenuShortcut;
                    EventHandler handler_New_OnMenuShortcut = ((EventHandler)(System.Delegate.Remove(handler_Prev_OnMenuShortcut, value)));
                    handler_OnMenuShortcut = System.Threading.Interlocked.CompareExchange(ref this.OnOnMenuShortcutEvent, handler_New_OnMenuShortcut, handler_Prev_OnMenuShortcut);
                }
                while ((handler_OnMenuShortcut != handler_Prev_OnMenuShortcut));
            }
        }
        
        /// <summary>
        /// Plain EventHandler event. It is not raised by Reload in this class, which only forwards
        /// the reload request to the control.
        /// </summary>
        public event EventHandler OnUserRefresh {
            add {
                EventHandler handler_OnUserRefresh = this.OnOnUserRefreshEvent;
                EventHandler handler_Prev_OnUserRefresh;
                do {
                    handler_Prev_OnUserRefresh = handler_OnUserRefresh;
                    EventHandler handler_New_OnUserRefresh = ((EventHandler)(System.Delegate.Combine(handler_Prev_OnUserRefresh, value)));
                    handler_OnUserRefresh = System.Threading.Interlocked.CompareExchange(ref this.OnOnUserRefreshEvent, handler_New_OnUserRefresh, handler_Prev_OnUserRefresh);
                }
                while ((handler_OnUserRefresh != handler_Prev_OnUserRefresh));
            }
            remove {
                EventHandler handler_OnUserRefresh = this.OnOnUserRefreshEvent;
                EventHandler handler_Prev_OnUserRefresh;
                do {
                    handler_Prev_OnUserRefresh = handler_OnUserRefresh;
                    EventHandler handler_New_OnUserRefresh = ((EventHandler)(System.Delegate.Remove(handler_Prev_OnUserRefresh, value)));
                    handler_OnUserRefresh = System.Threading.Interlocked.CompareExchange(ref this.OnOnUserRefreshEvent, handler_New_OnUserRefresh, handler_Prev_OnUserRefresh);
                }
                while ((handler_OnUserRefresh != handler_Prev_OnUserRefresh));
            }
        }
        
        /// <summary>
        /// Handlers receive IEdgeControlEvents_OnScreenCapturedEvent arguments. CaptureScreen
        /// returns void, so nothing captured comes back from that call directly.
        /// </summary>
        public event IEdgeControlEvents_OnScreenCapturedEventHandler OnScreenCaptured {
            add {
                IEdgeControlEvents_OnScreenCapturedEventHandler handler_OnScreenCaptured = this.OnOnScreenCapturedEvent;
                IEdgeControlEvents_OnScreenCapturedEventHandler handler_Prev_OnScreenCaptured;
                do {
                    handler_Prev_OnScreenCaptured = handler_OnScreenCaptured;
                    IEdgeControlEvents_OnScreenCapturedEventHandler handler_New_OnScreenCaptured = ((IEdgeControlEvents_OnScreenCapturedEventHandler)(System.Delegate.Combine(handler_Prev_OnScreenCaptured, value)));
                    handler_OnScreenCaptured = System.Threading.Interlocked.CompareExchange(ref this.OnOnScreenCapturedEvent, handler_New_OnScreenCaptured, handler_Prev_OnScreenCaptured);
                }
                while ((handler_OnScreenCaptured != handler_Prev_OnScreenCaptured));
            }
            remove {
                IEdgeControlEvents_OnScreenCapturedEventHandler handler_OnScreenCaptured = this.OnOnScreenCapturedEvent;
                IEdgeControlEvents_OnScreenCapturedEventHandler handler_Prev_OnScreenCaptured;
                do {
                    handler_Prev_OnScreenCaptured = handler_OnScreenCaptured;
                    IEdgeControlEvents_OnScreenCapturedEventHandler handler_New_OnScreenCaptured = ((IEdgeControlEvents_OnScreenCapturedEventHandler)(System.Delegate.Remove(handler_Prev_OnScreenCaptured, value)));
                    handler_OnScreenCaptured = System.Threading.Interlocked.CompareExchange(ref this.OnOnScreenCapturedEvent, handler_New_OnScreenCaptured, handler_Prev_OnScreenCaptured);
                }
                while ((handler_OnScreenCaptured != handler_Prev_OnScreenCaptured));
            }
        }
        
        /// <summary>
        /// Stores history handlers in OnOnHistoryChangedEvent. The canGoBack and canGoForward
        /// properties can be read from a handler to refresh navigation buttons.
        /// </summary>
        public event IEdgeControlEvents_OnHistoryChangedEventHandler OnHistoryChanged {
            add {
                IEdgeControlEvents_OnHistoryChangedEventHandler handler_OnHistoryChanged = this.OnOnHistoryChangedEvent;
                IEdgeControlEvents_OnHistoryChangedEventHandler handler_Prev_OnHistoryChanged;
                do {
                    handler_Prev_OnHistoryChanged = handler_OnHistoryChanged;
                    IEdgeControlEvents_OnHistoryChangedEventHandler handler_New_OnHistoryChanged = ((IEdgeControlEvents_OnHistoryChangedEventHandler)(System.Delegate.Combine(handler_Prev_OnHistoryChanged, value)));
                    handler_OnHistoryChanged = System.Threading.Interlocked.CompareExchange(ref this.OnOnHistoryChangedEvent, handler_New_OnHistoryChanged, handler_Prev_OnHistoryChanged);
                }
                while ((handler_OnHistoryChanged != handler_Prev_OnHistoryChanged));
            }
            remove {
                IEdgeControlEvents_OnHistoryChangedEventHandler handler_OnHistoryChanged = this.OnOnHistoryChangedEvent;
                IEdgeControlEvents_OnHistoryChangedEventHandler handler_Prev_OnHistoryChanged;
                do {
                    handler_Prev_OnHistoryChanged = handler_OnHistoryChanged;
                    IEdgeControlEvents_OnHistoryChangedEventHandler handler_New_OnHistoryChanged = ((IEdgeControlEvents_OnHistoryChangedEventHandler)(System.Delegate.Remove(handler_Prev_OnHistoryChanged, value)));
                    handler_OnHistoryChanged = System.Threading.Interlocked.CompareExchange(ref this.OnOnHistoryChangedEvent, handler_New_OnHistoryChanged, handler_Prev_OnHistoryChanged);
                }
                while ((handler_OnHistoryChanged != handler_Prev_OnHistoryChanged));
            }
        }
        
        /// <summary>
        /// Handlers receive IEdgeControlEvents_OnContentLoadingEvent arguments and are invoked only
        /// through RaiseOnOnContentLoading.
        /// </summary>
        public event IEdgeControlEvents_OnContentLoadingEventHandler OnContentLoading {
            add {
                IEdgeControlEvents_OnContentLoadingEventHandler handler_OnContentLoading = this.OnOnContentLoadingEvent;
                IEdgeControlEvents_OnContentLoadingEventHandler handler_Prev_OnContentLoading;
                do {
                    handler_Prev_OnContentLoading = handler_OnContentLoading;
                    IEdgeControlEvents_OnContentLoadingEventHandler handler_New_OnContentLoading = ((IEdgeControlEvents_OnContentLoadingEventHandler)(System.Delegate.Combine(handler_Prev_OnContentLoading, value)));
                    handler_OnContentLoading = System.Threading.Interlocked.CompareExchange(ref this.OnOnContentLoadingEvent, handler_New_OnContentLoading, handler_Prev_OnContentLoading);
                }
                while ((handler_OnContentLoading != handler_Prev_OnContentLoading));
            }
            remove {
                IEdgeControlEvents_OnContentLoadingEventHandler handler_OnContentLoading = this.OnOnContentLoadingEvent;
                IEdgeControlEvents_OnContentLoadingEventHandler handler_Prev_OnContentLoading;
                do {
                    handler_Prev_OnContentLoading = handler_OnContentLoading;
                    IEdgeControlEvents_OnContentLoadingEventHandler handler_New_OnContentLoading = ((IEdgeControlEvents_OnContentLoadingEventHandler)(System.Delegate.Remove(handler_Prev_OnContentLoading, value)));
                    handler_OnContentLoading = System.Threading.Interlocked.CompareExchange(ref this.OnOnContentLoadingEvent, handler_New_OnContentLoading, handler_Prev_OnContentLoading);
                }
                while ((handler_OnContentLoading != handler_Prev_OnContentLoading));
            }
        }
        
        /// <summary>
        /// Plain EventHandler event. Nothing in this class closes the form or disposes the control
        /// when it fires; handlers decide what to do.
        /// </summary>
        public event EventHandler OnWindowCloseRequested {
            add {
                EventHandler handler_OnWindowCloseRequested = this.OnOnWindowCloseRequestedEvent;
                EventHandler handler_Prev_OnWindowCloseRequested;
                do {
                    handler_Prev_OnWindowCloseRequested = handler_OnWindowCloseRequested;
                    EventHandler handler_New_OnWindowCloseRequested = ((EventHandler)(System.Delegate.Combine(handler_Prev_OnWindowCloseRequested, value)));
                    handler_OnWindowCloseRequested = System.Threading.Interlocked.CompareExchange(ref this.OnOnWindowCloseRequestedEvent, handler_New_OnWindowCloseRequested, handler_Prev_OnWindowCloseRequested);
                }
                while ((handler_OnWindowCloseRequested != handler_Prev_OnWindowCloseRequested));
            }
            remove {
                EventHandler handler_OnWindowCloseRequested = this.OnOnWindowCloseRequestedEvent;
                EventHandler handler_Prev_OnWindowCloseRequested;
                do {
                    handler_Prev_OnWindowCloseRequested = handler_OnWindowCloseRequested;
                    EventHandler handler_New_OnWindowCloseRequested = ((EventHandler)(System.Delegate.Remove(handler_Prev_OnWindowCloseRequested, value)));
                    handler_OnWindowCloseRequested = System.Threading.Interlocked.CompareExchange(ref this.OnOnWindowCloseRequestedEvent, handler_New_OnWindowCloseRequested, handler_Prev_OnWindowCloseRequested);
                }
                while ((handler_OnWindowCloseRequested != handler_Prev_OnWindowCloseRequested));
            }
        }
        
        /// <summary>
        /// Handlers receive IEdgeControlEvents_OnErrorInAsyncTaskEvent arguments. Exceptions thrown
        /// by the forwarding methods still reach their callers directly and do not go through this
        /// event.
        /// </summary>
        public event IEdgeControlEvents_OnErrorInAsyncTaskEventHandler OnErrorInAsyncTask {
            add {
                IEdgeControlEvents_OnErrorInAsyncTaskEventHandler handler_OnErrorInAsyncTask = this.OnOnErrorInAsyncTaskEvent;
                IEdgeControlEvents_OnErrorInAsyncTaskEventHandler handler_Prev_OnErrorInAsyncTask;
                do {
                    handler_Prev_OnErrorInAsyncTask = handler_OnErrorInAsyncTask;
                    IEdgeControlEvents_OnErrorInAsyncTaskEventHandler handler_New_OnErrorInAsyncTask = ((IEdgeControlEvents_OnErrorInAsyncTaskEventHandler)(System.Delegate.Combine(handler_Prev_OnErrorInAsyncTask, value)));
                    handler_OnErrorInAsyncTask = System.Threading.Interlocked.CompareExchange(ref this.OnOnErrorInAsyncTaskEvent, handler_New_OnErrorInAsyncTask, handler_Prev_OnErrorInAsyncTask);
                }
                while ((handler_OnErrorInAsyncTask != handler_Prev_OnErrorInAsyncTask));
            }
            remove {
                IEdgeControlEvents_OnErrorInAsyncTaskEventHandler handler_OnErrorInAsyncTask = this.OnOnErrorInAsyncTaskEvent;
                IEdgeControlEvents_OnErrorInAsyncTaskEventHandler handler_Prev_OnErrorInAsyncTask;
                do {
                    handler_Prev_OnErrorInAsyncTask = handler_OnErrorInAsyncTask;
                    IEdgeControlEvents_OnErrorInAsyncTaskEventHandler handler_New_OnErrorInAsyncTask = ((IEdgeControlEvents_OnErrorInAsyncTaskEventHandler)(System.Delegate.Remove(handler_Prev_OnErrorInAsyncTask, value)));
                    handler_OnErrorInAsyncTask = System.Threading.Interlocked.CompareExchange(ref this.OnOnErrorInAsyncTaskEvent, handler_New_OnErrorInAsyncTask, handler_Prev_OnErrorInAsyncTask);
                }
                while ((handler_OnErrorInAsyncTask != handler_Prev_OnErrorInAsyncTask));
            }
        }
        
        /// <summary>
        /// Last event, with the same lock-free add and remove as the rest. Subscribing must happen
        /// before RaiseOnOnCreatingWebViewEnvironment is called for a handler to see that
        /// notification, since past notifications are not replayed.
        /// </summary>
        public event IEdgeControlEvents_OnCreatingWebViewEnvironmentEventHandler OnCreatingWebViewEnvironment {
            add {
                IEdgeControlEvents_OnCreatingWebViewEnvironmentEventHandler handler_OnCreatingWebViewEnvironment = this.OnOnCreatingWebViewEnvironmentEvent;
                IEdgeControlEvents_OnCreatingWebViewEnvironmentEventHandler handler_Prev_OnCreatingWebViewEnvironment;
                do {
                    handler_Prev_OnCreatingWebViewEnvironment = handler_OnCreatingWebViewEnvironment;
                    IEdgeControlEvents_OnCreatingWebViewEnvironmentEventHandler handler_New_OnCreatingWebViewEnvironment = ((IEdgeControlEvents_OnCreatingWebViewEnvironmentEventHandler)(System.Delegate.Combine(handler_Prev_OnCreatingWebViewEnvironment, value)));
                    handler_OnCreatingWebViewEnvironment = System.Threading.Interlocked.CompareExchange(ref this.OnOnCreatingWebViewEnvironmentEvent, handler_New_OnCreatingWebViewEnvironment, handler_Prev_OnCreatingWebViewEnvironment);
                }
                while ((handler_OnCreatingWebViewEnvironment != handler_Prev_OnCreatingWebViewEnvironment));
            }
            remove {
                IEdgeControlEvents_OnCreatingWebViewEnvironmentEventHandler handler_OnCreatingWebViewEnvironment = this.OnOnCreatingWebViewEnvironmentEvent;
                IEdgeControlEvents_OnCreatingWebViewEnvironmentEventHandler handler_Prev_OnCreatingWebViewEnvironment;
                do {
                    handler_Prev_OnCreatingWebViewEnvironment = handler_OnCreatingWebViewEnvironment;
                    IEdgeControlEvents_OnCreatingWebViewEnvironmentEventHandler handler_New_OnCreatingWebViewEnvironment = ((IEdgeControlEvents_OnCreatingWebViewEnvironmentEventHandler)(System.Delegate.Remove(handler_Prev_OnCreatingWebViewEnvironment, value)));
                    handler_OnCreatingWebViewEnvironment = System.Threading.Interlocked.CompareExchange(ref this.OnOnCreatingWebViewEnvironmentEvent, handler_New_OnCreatingWebViewEnvironment, handler_Prev_OnCreatingWebViewEnvironment);
                }
                while ((handler_OnCreatingWebViewEnvironment != handler_Prev_OnCreatingWebViewEnvironment));
            }
        }

        /// <summary>
        /// Hands the uri string to the control unchanged; no parsing or validation is done here, so
        /// an empty, null or malformed value is the control's to reject.
        /// </summary>
        public virtual void Navigate(string uri) {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("Navigate", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.Navigate(uri);

        }
        
        /// <summary>
        /// Passes raw HTML text straight through. The Source property may afterwards report
        /// whatever the control chooses for content loaded this way.
        /// </summary>
        public virtual void NavigateToString(string html) {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("NavigateToString", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.NavigateToString(html);

        }

        /// <summary>
        /// Forwards without checking canGoBack first, so calling it when there is no earlier entry
        /// leaves the outcome to the control.
        /// </summary>
        public virtual void GoBack() {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("GoBack", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.GoBack();

        }

        /// <summary>
        /// Forwards without consulting canGoForward; callers that want to avoid a pointless call
        /// can check that property themselves.
        /// </summary>
        public virtual void GoForward() {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("GoForward", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.GoForward();

        }
        
        /// <summary>
        /// Forwards the reload request; it does not raise OnUserRefresh or any other event of this
        /// class itself.
        /// </summary>
        public virtual void Reload() {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("Reload", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.Reload();

        }
        
        /// <summary>
        /// Forwards the stop request with no arguments and returns once the COM call returns.
        /// </summary>
        public virtual void Stop() {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("Stop", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.Stop();

        }
        
        /// <summary>
        /// The script text is passed as given. The call returns void, so this wrapper gives the
        /// caller no script result directly.
        /// </summary>
        public virtual void ExecuteScript(string script) {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("ExecuteScript", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.ExecuteScript(script);

        }
        
        /// <summary>
        /// Both arguments are plain objects passed through as received; the wrapper neither checks
        /// nor holds onto the token or the window object.
        /// </summary>
        public virtual void ProvideNewWindow(object deferToken, object newWindow) {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("ProvideNewWindow", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.ProvideNewWindow(deferToken, newWindow);

        }
        
        /// <summary>
        /// Returns void and takes no arguments; the wrapper stores nothing about the query.
        /// </summary>
        public virtual void QueryAllCookies() {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("QueryAllCookies", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.QueryAllCookies();

        }
        
        /// <summary>
        /// The uris string is forwarded unchanged, so any list format inside it is for the control
        /// to interpret.
        /// </summary>
        public virtual void QueryCookies(string uris) {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("QueryCookies", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.QueryCookies(uris);

        }
        
        public virtual void QueryDevToolsProtocol(string method, string @params) {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("QueryDevToolsProtocol", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.QueryDevToolsProtocol(method, @params);

        }
        
        /// <summary>
        /// Pattern and integer context are forwarded unchanged. The wrapper keeps no record of
        /// added filters, so duplicate adds and their matching are handled entirely by the control.
        /// </summary>
        public virtual void AddRequestFilter(string urlPattern, int requestContext) {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("AddRequestFilter", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.AddRequestFilter(urlPattern, requestContext);

        }
        
        /// <summary>
        /// Takes the same two arguments as AddRequestFilter. Because no list of filters is kept
        /// here, nothing in this class checks that the pair was added before.
        /// </summary>
        public virtual void RemoveRequestFilter(string urlPattern, int requestContext) {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("RemoveRequestFilter", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.RemoveRequestFilter(urlPattern, requestContext);

        }
        
        /// <summary>
        /// Registers the given object under the given name in the control. The wrapper does not
        /// track names, so adding the same name twice is resolved by the control.
        /// </summary>
        public virtual void AddRemoteObject(string name, object remoteObject) {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("AddRemoteObject", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.AddRemoteObject(name, remoteObject);

        }
        
        /// <summary>
        /// Only the name is passed; whatever object was registered under it is not touched or
        /// released by this wrapper.
        /// </summary>
        public virtual void RemoveRemoteObject(string name) {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("RemoveRemoteObject", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.RemoveRemoteObject(name);

        }
        
        /// <summary>
        /// Forwards all five arguments, including the out parameter, to the control's method of the
        /// same name. Flags and args are not checked here, and result holds whatever the control
        /// writes into it.
        /// </summary>
        public virtual void InvokeIDispatchMember(object dispObject, string member, int flags, object args, out object result) {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("InvokeIDispatchMember", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.InvokeIDispatchMember(dispObject, member, flags, args, out result);

        }
        
        /// <summary>
        /// Forwards the event name unchanged. Notifications that follow would reach subscribers
        /// through OnDevtoolsEvent only if RaiseOnOnDevtoolsEvent is called.
        /// </summary>
        public virtual void RegisterDevToolsProtocolEvent(string eventName) {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("RegisterDevToolsProtocolEvent", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.RegisterDevToolsProtocolEvent(eventName);

        }
        
        /// <summary>
        /// Same single string as RegisterDevToolsProtocolEvent; the wrapper keeps no registration
        /// list to compare against.
        /// </summary>
        public virtual void UnregisterDevToolsProtocolEvent(string eventName) {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("UnregisterDevToolsProtocolEvent", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.UnregisterDevToolsProtocolEvent(eventName);

        }
        
        /// <summary>
        /// Status code, reason phrase, header string and content object are forwarded as given. No
        /// range check on the status code and no header parsing happen in this wrapper.
        /// </summary>
        public virtual void ProvideWebResponse(object deferToken, int responseStatusCode, string responseReasonPhrase, string responseHeaders, object responseContent) {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("ProvideWebResponse", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.ProvideWebResponse(deferToken, responseStatusCode, responseReasonPhrase, responseHeaders, responseContent);

        }
        
        /// <summary>
        /// Forwards with no arguments and does not read AreDevToolsEnabled first.
        /// </summary>
        public virtual void OpenDevtoolsWindow() {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("OpenDevtoolsWindow", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.OpenDevtoolsWindow();

        }
        
        /// <summary>
        /// Forwards the capture request; the call itself returns nothing to the caller.
        /// </summary>
        public virtual void CaptureScreen() {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("CaptureScreen", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.CaptureScreen();

        }
        
        /// <summary>
        /// The message string goes to the control unchanged; this wrapper does not check that it is
        /// valid JSON.
        /// </summary>
        public virtual void PostWebMessageAsJson(string message) {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("PostWebMessageAsJson", AxHost.ActiveXInvokeKind.MethodInvoke);
            }

            ocx.PostWebMessageAsJson(message);

        }
        
        /// <summary>
        /// AxHost override for connecting control events. It must run after AttachInterfaces,
        /// because the connection is made on ocx.
        /// </summary>
        protected override void CreateSink() {
            try {
                // The sink is built around this wrapper; keeping it in a field ties its lifetime
                // to the wrapper for as long as the connection lasts.
                this.eventMulticaster = new AxEdgeControlEventMulticaster(this);
                // The ConnectionPointCookie constructor finds the control's connection point for
                // IEdgeControlEvents and advises the sink on it. If ocx is null or the interface
                // is not supported, it throws, the catch below swallows the exception, and cookie
                // stays null, so the control runs without events.
                this.cookie = new AxHost.ConnectionPointCookie(this.ocx, eventMulticaster, typeof(EdgeAxControl.IEdgeControlEvents));
            }
            catch (System.Exception ) {
            }
        }
        
        /// <summary>
        /// AxHost override that ends the event connection made in CreateSink.
        /// </summary>
        protected override void DetachSink() {
            try {
                // When CreateSink failed, cookie is null and this call throws; that exception,
                // like any failure from Disconnect, is caught and dropped so detaching does not
                // stop teardown.
                this.cookie.Disconnect();
            }
            catch (System.Exception ) {
            }
        }
        
        /// <summary>
        /// AxHost override that stores a typed COM interface for later calls. Every property and
        /// method depends on the ocx field it sets.
        /// </summary>
        protected override void AttachInterfaces() {
            try {
                // GetOcx returns the underlying COM object, and the cast requests IEdgeControl
                // from it. If the cast fails, the exception is discarded and ocx keeps its old
                // value, null on the first attach, so later member calls throw
                // InvalidActiveXStateException.
                this.ocx = ((EdgeAxControl.IEdgeControl)(this.GetOcx()));
            }
            catch (System.Exception ) {
            }
        }

        /// <summary>
        /// Invokes the OnScriptFinished handlers with sender and arguments exactly as given, and
        /// does nothing when there are none. Handlers run synchronously on the calling thread in
        /// the order added, and an exception in one skips the rest and reaches the caller. No
        /// member of this class calls any Raise method; being internal, they are reachable only
        /// from this assembly.
        /// </summary>
        internal void RaiseOnOnScriptFinished(object sender, IEdgeControlEvents_OnScriptFinishedEvent e) {
            if ((this.OnOnScriptFinishedEvent != null)) {
                this.OnOnScriptFinishedEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnNavigationStarting with the caller's sender, which need not be this wrapper;
        /// with no subscribers the call is a no-op.
        /// </summary>
        internal void RaiseOnOnNavigationStarting(object sender, IEdgeControlEvents_OnNavigationStartingEvent e) {
            if ((this.OnOnNavigationStartingEvent != null)) {
                this.OnOnNavigationStartingEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Delivers source-change notifications to every subscribed handler in subscription order.
        /// </summary>
        internal void RaiseOnOnSourceChanged(object sender, IEdgeControlEvents_OnSourceChangedEvent e) {
            if ((this.OnOnSourceChangedEvent != null)) {
                this.OnOnSourceChangedEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Runs the navigation-complete handlers synchronously, so the caller waits until all of
        /// them return.
        /// </summary>
        internal void RaiseOnOnNavigationComplete(object sender, IEdgeControlEvents_OnNavigationCompleteEvent e) {
            if ((this.OnOnNavigationCompleteEvent != null)) {
                this.OnOnNavigationCompleteEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Invokes OnTabOut subscribers; a null handler list skips the call without error.
        /// </summary>
        internal void RaiseOnOnTabOut(object sender, IEdgeControlEvents_OnTabOutEvent e) {
            if ((this.OnOnTabOutEvent != null)) {
                this.OnOnTabOutEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Raises the OnGotFocus event defined here, not the inherited GotFocus event, with plain
        /// EventArgs supplied by the caller.
        /// </summary>
        internal void RaiseOnOnGotFocus(object sender, EventArgs e) {
            if ((this.OnOnGotFocusEvent != null)) {
                this.OnOnGotFocusEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Raises the class's own OnLostFocus event; handlers of the inherited LostFocus event are
        /// not called.
        /// </summary>
        internal void RaiseOnOnLostFocus(object sender, EventArgs e) {
            if ((this.OnOnLostFocusEvent != null)) {
                this.OnOnLostFocusEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Passes the title-change arguments through unchanged to each subscriber.
        /// </summary>
        internal void RaiseOnOnDocumentTitleChanged(object sender, IEdgeControlEvents_OnDocumentTitleChangedEvent e) {
            if ((this.OnOnDocumentTitleChangedEvent != null)) {
                this.OnOnDocumentTitleChangedEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnZoomFactorChanged; handlers run on whatever thread calls this method.
        /// </summary>
        internal void RaiseOnOnZoomFactorChanged(object sender, IEdgeControlEvents_OnZoomFactorChangedEvent e) {
            if ((this.OnOnZoomFactorChangedEvent != null)) {
                this.OnOnZoomFactorChangedEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Notifies process-failure subscribers; an exception from a handler propagates out of this
        /// method to its caller.
        /// </summary>
        internal void RaiseOnOnProcessFailed(object sender, IEdgeControlEvents_OnProcessFailedEvent e) {
            if ((this.OnOnProcessFailedEvent != null)) {
                this.OnOnProcessFailedEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Invokes OnWebMessageReceived handlers regardless of IsWebMessageEnabled, which this
        /// method does not read.
        /// </summary>
        internal void RaiseOnOnWebMessageReceived(object sender, IEdgeControlEvents_OnWebMessageReceivedEvent e) {
            if ((this.OnOnWebMessageReceivedEvent != null)) {
                this.OnOnWebMessageReceivedEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Delivers permission-request arguments to every handler in turn, so each sees whatever
        /// the earlier ones left on the shared argument object.
        /// </summary>
        internal void RaiseOnOnPermissionRequested(object sender, IEdgeControlEvents_OnPermissionRequestedEvent e) {
            if ((this.OnOnPermissionRequestedEvent != null)) {
                this.OnOnPermissionRequestedEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Runs the script-dialog handlers in order; all of them share one arguments object.
        /// </summary>
        internal void RaiseOnOnScriptDialogOpening(object sender, IEdgeControlEvents_OnScriptDialogOpeningEvent e) {
            if ((this.OnOnScriptDialogOpeningEvent != null)) {
                this.OnOnScriptDialogOpeningEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnNewWindowRequested; the arguments object is passed through to each handler
        /// unchanged.
        /// </summary>
        internal void RaiseOnOnNewWindowRequested(object sender, IEdgeControlEvents_OnNewWindowRequestedEvent e) {
            if ((this.OnOnNewWindowRequestedEvent != null)) {
                this.OnOnNewWindowRequestedEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Raises OnWebViewCreated with plain EventArgs; nothing else about the new view is passed.
        /// </summary>
        internal void RaiseOnOnWebViewCreated(object sender, EventArgs e) {
            if ((this.OnOnWebViewCreatedEvent != null)) {
                this.OnOnWebViewCreatedEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Invokes query-finished handlers; with no subscribers the arguments are simply dropped.
        /// </summary>
        internal void RaiseOnOnQueryFinished(object sender, IEdgeControlEvents_OnQueryFinishedEvent e) {
            if ((this.OnOnQueryFinishedEvent != null)) {
                this.OnOnQueryFinishedEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Delivers web-resource request arguments to each subscriber in subscription order.
        /// </summary>
        internal void RaiseOnOnWebResourceRequested(object sender, IEdgeControlEvents_OnWebResourceRequestedEvent e) {
            if ((this.OnOnWebResourceRequestedEvent != null)) {
                this.OnOnWebResourceRequestedEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnDevtoolsEvent; handlers run on the caller's thread, one after another.
        /// </summary>
        internal void RaiseOnOnDevtoolsEvent(object sender, IEdgeControlEvents_OnDevtoolsEventEvent e) {
            if ((this.OnOnDevtoolsEventEvent != null)) {
                this.OnOnDevtoolsEventEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Notifies full-screen state subscribers with the arguments as given.
        /// </summary>
        internal void RaiseOnOnContainsFullScreenElementChanged(object sender, IEdgeControlEvents_OnContainsFullScreenElementChangedEvent e) {
            if ((this.OnOnContainsFullScreenElementChangedEvent != null)) {
                this.OnOnContainsFullScreenElementChangedEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Runs accelerator-key handlers in order; all receive the same arguments object.
        /// </summary>
        internal void RaiseOnOnAcceleratorKeyPressed(object sender, IEdgeControlEvents_OnAcceleratorKeyPressedEvent e) {
            if ((this.OnOnAcceleratorKeyPressedEvent != null)) {
                this.OnOnAcceleratorKeyPressedEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Raises OnMenuShortcut with plain EventArgs from the caller.
        /// </summary>
        internal void RaiseOnOnMenuShortcut(object sender, EventArgs e) {
            if ((this.OnOnMenuShortcutEvent != null)) {
                this.OnOnMenuShortcutEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Raises OnUserRefresh; Reload in this class does not call it.
        /// </summary>
        internal void RaiseOnOnUserRefresh(object sender, EventArgs e) {
            if ((this.OnOnUserRefreshEvent != null)) {
                this.OnOnUserRefreshEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Delivers screen-capture arguments to each handler in subscription order.
        /// </summary>
        internal void RaiseOnOnScreenCaptured(object sender, IEdgeControlEvents_OnScreenCapturedEvent e) {
            if ((this.OnOnScreenCapturedEvent != null)) {
                this.OnOnScreenCapturedEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnHistoryChanged; handlers may read canGoBack or canGoForward, which throw if ocx
        /// is null at that point.
        /// </summary>
        internal void RaiseOnOnHistoryChanged(object sender, IEdgeControlEvents_OnHistoryChangedEvent e) {
            if ((this.OnOnHistoryChangedEvent != null)) {
                this.OnOnHistoryChangedEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Invokes content-loading subscribers; a handler exception stops later ones from running.
        /// </summary>
        internal void RaiseOnOnContentLoading(object sender, IEdgeControlEvents_OnContentLoadingEvent e) {
            if ((this.OnOnContentLoadingEvent != null)) {
                this.OnOnContentLoadingEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Raises OnWindowCloseRequested with plain EventArgs; nothing here closes or disposes
        /// anything.
        /// </summary>
        internal void RaiseOnOnWindowCloseRequested(object sender, EventArgs e) {
            if ((this.OnOnWindowCloseRequestedEvent != null)) {
                this.OnOnWindowCloseRequestedEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Delivers async-error arguments to subscribers; with none subscribed the notification is
        /// discarded.
        /// </summary>
        internal void RaiseOnOnErrorInAsyncTask(object sender, IEdgeControlEvents_OnErrorInAsyncTaskEvent e) {
            if ((this.OnOnErrorInAsyncTaskEvent != null)) {
                this.OnOnErrorInAsyncTaskEvent(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnCreatingWebViewEnvironment; only handlers subscribed at the time of the call
        /// receive it.
        /// </summary>
        internal void RaiseOnOnCreatingWebViewEnvironment(object sender, IEdgeControlEvents_OnCreatingWebViewEnvironmentEvent e) {
            if ((this.OnOnCreatingWebViewEnvironmentEvent != null)) {
                this.OnOnCreatingWebViewEnvironmentEvent(sender, e);
            }
        }
    }
}
