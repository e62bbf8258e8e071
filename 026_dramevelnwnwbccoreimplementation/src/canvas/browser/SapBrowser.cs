using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.config;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.core.implementation.runtime;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using MessageDialog = dramevel.nw.nwbc.core.implementation.ui.windows.MessageDialog;

using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.browser.api;
using IWebBrowserCtrl = dramevel.nw.nwbc.browser.api.IWebBrowserCtrl;
using dramevel.nw.nwbc.browser.util;
using dramevel.nw.nwbc.browser.html;
using dramevel.nw.nwbc.browser.events;
using dramevel.nw.nwbc.browser_com.api;
using dramevel.nw.nwbc.browser_com.implementation;
using dramevel.nw.nwbc.browser.ie.util;

// this namespace contains *the* Browser control implementation!!! (alternatively we could use a WPF wrapper)
namespace dramevel.nw.nwbc.core.implementation.canvas.browser
{
    /// <summary>
    /// One instance per browser session, registered with BrowserSessionManager under Id from the
    /// end of construction until the end of Dispose.
    /// </summary>
    public class SapBrowser : UserControl, ICanvasControl
    {
        /// <summary> contains a soft reference to the browser object </summary>
        private IBrowser _browser;
        /// <summary> contains a soft reference back to the controller </summary>
        private BrowserController _controller;

		/// <summary>
		/// Raised at the end of InternalCreate, after the control is laid out, stored and wired. It
		/// fires again on every later InternalCreate, for example after a pipe shutdown rebuilds
		/// the browser, so subscribers must tolerate repeated calls.
		/// </summary>
		public event EventHandler SapBrowserReadyToUse;

		/// <summary>
		/// DateTime.MinValue means no logoff request is in flight. Any other value is the moment
		/// InternalSendLogoffUrl fired, and it makes CheckWaitingForUserLogoff hold back queued
		/// navigations for up to five seconds.
		/// </summary>
		private DateTime _lastLogoffReqTime = DateTime.MinValue;

		/// <summary>
		/// The order matters: InitializeComponent obtains the browser first, TryLoadContextMenuX
		/// then reads WebBrowser, which is still null unless the browser was ready synchronously,
		/// and only afterwards is the instance numbered and registered.
		/// </summary>
		public SapBrowser()
		{
			InitializeComponent(false);
            TryLoadContextMenuX();
			// _idCount is static, so numbering runs across all instances in the process: the third
			// SapBrowser constructed gets the Id BrowserSession_3.
			++_idCount;
			_id = "BrowserSession_" + _idCount;
			BrowserSessionManager.Instance.AddBrowserSession(this, _id);
            // Starting at 100 means a later BrowserZoom = 100 counts as no change and is not
            // written to the control.
            _currentBrowserZoom = 100;
		}

        /// <summary>
        /// Sets the window text of this control's native handle to SapBrowser; every other creation
        /// parameter comes unchanged from the base class.
        /// </summary>
        protected override CreateParams CreateParams {
            get {
                CreateParams createParams = base.CreateParams;
                createParams.Caption = "SapBrowser";
                return createParams;
            }
        }
		/// <summary>
		/// With a controller, true only for an EXE-style browser. Before any controller exists it
		/// depends on the FS_USE_COM option: false when that option is on, true otherwise.
		/// </summary>
		public bool IsInternalProcess { 
			get {
                bool isInternalProcess = true;
                if (_controller != null) {
                    isInternalProcess = _controller.Style == BrowserStyle.EXE;
                }
                else { 
                    if (ConfigManager.Instance.ReadValue<bool>(ConfigEntry.FS_USE_COM) == true) {
                        isInternalProcess = false;
                    }
                }
				return isInternalProcess;
			}
		}

		/// <summary>
		/// Both values are static, so DoSetZoom and DoSetTextSize change them for every instance,
		/// and Internal_sapWebBrowserCtrl_DocumentComplete applies them to any control that has not
		/// had a zoom or text size applied yet.
		/// </summary>
		private static int _defaultZoomValue = 100;
		private static NwbcCanvasFontSize _textSizeValue = NwbcCanvasFontSize.FONTSIZE_MEDIUM;

		/// <summary>
		/// The last zoom requested through the BrowserZoom setter; it only serves to suppress
		/// repeated writes of the same value.
		/// </summary>
		private int _currentBrowserZoom;

        #region additional public interfaces

        /// <summary>
        /// The getter reads the live OpticalZoom from the control and falls back to the static
        /// default when no control exists, so it can differ from _currentBrowserZoom.
        /// </summary>
        public int BrowserZoom {
			get {
                //First try to get the Actual Zoom from the Underlying Reference to IWebBrowserCtrl
                if (sapWebBrowserCtrl != null) {
                    return this.sapWebBrowserCtrl.OpticalZoom;
                }
                return _defaultZoomValue;
			}
			set {
				int NewZoom = value;
				// Example: with the remembered zoom at 100 and a control present, setting 125
				// writes 125 to OpticalZoom and marks zoom as applied, and setting 125 again does
				// nothing. Without a control, 125 is only remembered and the flag stays false, so
				// a later DocumentComplete writes the default instead.
				if (_currentBrowserZoom != NewZoom)
				{
					_currentBrowserZoom = NewZoom;
                    if (sapWebBrowserCtrl != null)
                    {
                        sapWebBrowserCtrl.OpticalZoom = _currentBrowserZoom;
                        // Once true, Internal_sapWebBrowserCtrl_DocumentComplete stops writing the
                        // default zoom over the user's or caller's value.
                        _isZoomSetAtStartUp = true;
                    }
                }
			}
		}

        /// <summary>
        /// Goes through the setter, so nothing is written when the remembered zoom already equals
        /// the default.
        /// </summary>
        internal void ResetZoomToDefault() {
            this.BrowserZoom = _defaultZoomValue;
        }

		private bool _isInterceptorWnd;
		/// <summary>
		/// The setter mirrors the flag into BrowserSessionManager under this instance's Id on every
		/// assignment, even when the value does not change.
		/// </summary>
		public bool IsInterceptorWnd
		{
			get { return _isInterceptorWnd; }
			set
			{
				_isInterceptorWnd = value;
				BrowserSessionManager.Instance.SetInterceptorWnd(this._id, _isInterceptorWnd);
			}
		}
        
		private string _id;
		private static int _idCount;
		public string Id { get { return this._id; } }
		private DomAccessor _domAccessor;
		/// <summary>
		/// Null until InitBrowser runs, and null again after Dispose.
		/// </summary>
		public DomAccessor domAccessor { get { return this._domAccessor; } }
		#endregion

		#region private methods
		/// <summary>
		/// Set at the start of Dispose so that any later call returns immediately; volatile makes
		/// that write visible to other threads.
		/// </summary>
		private volatile bool _alreadyDisposed = false;
		/// <summary>
		/// Holds whatever CMXInit.Create returned, keeping it referenced for the lifetime of this
		/// control.
		/// </summary>
		private object _cmxInitInstance;
		/// <summary>
		/// Limits the context-menu extension to one load attempt per instance, successful or not.
		/// </summary>
		private bool _cmxAlreadyTried;
		/// <summary>
		/// The wrapper stored by InitBrowser. Many members below dereference it without a null
		/// check, so they may only be used after InternalCreate has run.
		/// </summary>
		private IWebBrowserCtrl sapWebBrowserCtrl;
		/// <summary>
		/// These become true once a zoom or a text size has reached a live control;
		/// DocumentComplete applies the static defaults only while they are false.
		/// </summary>
		private bool _isZoomSetAtStartUp;
		private bool _isTextSizeSetAtStartUp;
		/// <summary>
		/// The last object passed to SetExternal, kept so RecreateActiveXControl can hand the same
		/// object to the replacement control.
		/// </summary>
		private object _currentExternalObj;

		/// <summary>
		/// With FS_USE_COM an existing controller may be reused and its wrapper reparented into
		/// this control; otherwise, or when none is found, a new controller builds a FILE-style
		/// browser. Subscribing to PipeShutDown lets OnBrowserDestroyed rebuild the browser when
		/// the controller's process goes away. If the browser is already ready, InternalCreate runs
		/// synchronously; otherwise it runs later through OnBrowserCreated.
		/// </summary>
		private void InitializeComponent(bool performLayout)
		{
            if (ConfigManager.Instance.ReadValue<bool>(ConfigEntry.FS_USE_COM) == true) {
                _controller = BrowserProcessManager.Instance.FindAnyControllerToReUse();
            }
            if (_controller == null) {
                _controller = new BrowserController();
                _browser = _controller.CreateBrowser("", this, BrowserStyle.FILE);
            }
            else { 
                _browser = _controller.GetBrowser();
                _controller.ReparentWrapper(_browser.BrowserWrapper, this);
            }
            // We are getting notification then process died
            _controller.PipeShutDown += OnBrowserDestroyed;

            if (_browser.IsReady == true) {
                InternalCreate();
            }
            else { 
                _browser.BrowserCreated += OnBrowserCreated;
            }
        }

        /// <summary>
        /// Runs on the pipe thread, so the whole rebuild is posted to the UI thread, where the
        /// control and its children may be touched.
        /// </summary>
        private void OnBrowserDestroyed(object sender, EventArgs e) {
            // We are now running in NwbcPipe thread. We have to switch thread before we can process 
            // anything within XAML.
            dramevel.nw.nwbc.uiutil.api.UI.Thread.BeginRun((state, args) =>
            {
                // Detaching from the old controller first keeps a further shutdown notice from it
                // from triggering a second rebuild for this instance.
                if (_controller != null) {
                    _controller.PipeShutDown -= OnBrowserDestroyed;
                }
                // The replacement is always an EXE-style browser, whatever style the lost one had;
                // it is then awaited in the same way as in InitializeComponent.
                _controller = new BrowserController();
                _browser = _controller.CreateBrowser("", this, BrowserStyle.EXE);
                _controller.PipeShutDown += OnBrowserDestroyed;
                if (_browser.IsReady == true) {
                    InternalCreate();
                }
                else {
                    _browser.BrowserCreated += OnBrowserCreated;
                }
            });
        }

        /// <summary>
        /// False both before a browser is obtained and while the obtained browser is not yet ready.
        /// </summary>
        public bool IsReady { 
            get {
                return this._browser != null && _browser.IsReady;
            } 
        }
        /// <summary>
        /// The order is required: InitBrowser stores the wrapper in sapWebBrowserCtrl, and
        /// RegisterEventHandler returns without wiring anything while that field is null, so it
        /// must come after. Listeners are notified only when the control is fully usable.
        /// </summary>
        private void InternalCreate() {
			IWebBrowserCtrl browserCtrl = _browser.BrowserWrapper;
			InitControl(browserCtrl);
			InitBrowser(browserCtrl, false);
			RegisterEventHandler();
            if (SapBrowserReadyToUse != null) {
                SapBrowserReadyToUse(this, new EventArgs());
            }
        }

        /// <summary>
        /// BrowserCreated may be raised off the UI thread, so InternalCreate is posted to the UI
        /// thread rather than run inline.
        /// </summary>
        private void OnBrowserCreated(object sender, EventArgs e) {
            dramevel.nw.nwbc.uiutil.api.UI.Thread.BeginRun((state, args) =>
            {
                InternalCreate();
            });
        }
		/// <summary>
		/// Only removes the internal handlers; the control, the controller and the DomAccessor stay
		/// in place.
		/// </summary>
		private void ExitComponent()
		{
			UnregisterEventHandler();
		}
		/// <summary>
		/// Returns the underlying OCX object; requires a control to exist.
		/// </summary>
		public Object ActiveX
		{
			get
			{
				return sapWebBrowserCtrl.GetOcx();
			}
		}
		/// <summary>
		/// The setter silently ignores the value when there is no control or its WinForms control
		/// is already disposed; the getter has no such guard.
		/// </summary>
		public bool EnableElementEvents
		{
			get
			{
				return sapWebBrowserCtrl.EnableElementEvents;
			}
			set
			{
                if (this.sapWebBrowserCtrl != null && 
                    this.sapWebBrowserCtrl.Ctrl.IsDisposed == false)
                    this.sapWebBrowserCtrl.EnableElementEvents = value;
            }
		}
		/// <summary>
		/// Passes straight through to the control in both directions; requires a control to exist.
		/// </summary>
		public System.IServiceProvider ServiceProvider
		{
			get
			{
				return sapWebBrowserCtrl.ServiceProvider;
			}
			set
			{
				sapWebBrowserCtrl.ServiceProvider = value;
			}
		}
		/// <summary>
		/// Pass-through to the control. InitBrowser forces this to true for every new control, so
		/// callers who want script errors reported must set it afterwards.
		/// </summary>
		public bool IgnoreScriptErrors
		{
			get
			{
				return sapWebBrowserCtrl.IgnoreScriptErrors;
			}
			set
			{
				sapWebBrowserCtrl.IgnoreScriptErrors = value;
			}
		}

		/// <summary>
		/// The navigation state that the internal BeforeNavigate2, NavigateError, NavigateComplete2
		/// and DocumentComplete handlers update and that NavigateOrQueue and ExecScript consult.
		/// </summary>
		internal SAPWebBrowserState State { get { return _state; } }
		/// <summary>
		/// Pass-through to the control in both directions; requires a control to exist.
		/// </summary>
		public bool RegisterAsBrowser
		{
			get
			{
				return sapWebBrowserCtrl.RegisterAsBrowser;
			}
			set
			{
				sapWebBrowserCtrl.RegisterAsBrowser = value;
			}
		}

		/// <summary>
		/// Pass-through to the control's Application object; requires a control to exist.
		/// </summary>
		public Object Application 
		{ 
			get 
			{
				return sapWebBrowserCtrl.Application;
			} 
		}
		/// <summary>
		/// Returns null instead of throwing while no control exists.
		/// </summary>
		public string LocationURL
		{
			get
			{
                if (sapWebBrowserCtrl == null) {
                    return null;
                }
                return sapWebBrowserCtrl.LocationURL;
			}
		}
		/// <summary>
		/// Reports Complete when no control exists, so callers polling for completion see a
		/// finished state rather than an exception.
		/// </summary>
		public System.Windows.Forms.WebBrowserReadyState ReadyState
		{
			get
			{
                if (this.sapWebBrowserCtrl != null)
                {
                    return sapWebBrowserCtrl.ReadyState;
                } else {
                    return WebBrowserReadyState.Complete;
                }
			}
		}

		/// <summary>
		/// Only the first call does any work; later calls return at once because of the
		/// _alreadyDisposed flag.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
            if (this._alreadyDisposed)
            {
                return;
            }
            this._alreadyDisposed = true;
            // Must run while sapWebBrowserCtrl is still set, because UnregisterEventHandler
            // returns early on null and would leave the internal handlers attached.
            ExitComponent();
            if (_controller != null) {
                // Prevents a later pipe shutdown from rebuilding a browser into this disposed
                // control.
                _controller.PipeShutDown -= OnBrowserDestroyed;
            }
                if (sapWebBrowserCtrl != null && sapWebBrowserCtrl.Ctrl.IsDisposed == false) {
                    // CleanUp runs before the WinForms control is disposed; a failure while
                    // disposing is only logged, so the rest of the teardown still runs.
                    sapWebBrowserCtrl.CleanUp();
                    try { 
                        sapWebBrowserCtrl.Ctrl.Dispose();
                    } catch (Exception ex) {
                        Log.LogException(ex, "Failed to dispose sapWebBrowserCtrl.Ctrl");
                    }
                }
                sapWebBrowserCtrl = null;

                // Removes the hosted browser control from the child collection before the base
                // class disposes its children.
                this.Controls.Clear();
                if (this._domAccessor != null)
                    this._domAccessor.Dispose();
                this._domAccessor = null;

            base.Dispose(disposing);
            // Unregistration from the session manager happens last, after the base disposal, and
            // uses the Id assigned in the constructor.
            BrowserSessionManager.Instance.RemoveBrowserSession(this._id);
        }

		/// <summary>
		/// Active only when the TRACE_BROWSER_EVENTS option is on; it is called from
		/// RegisterEventHandler, so it runs once for each control that gets wired.
		/// </summary>
		private void HookEventsForTracing()
		{
			// enable browser element events, e.g. mouseup events on link-element (only enable, never disable as someone else is enabling it way before us and needs it, too)
			if (ConfigManager.Instance.ReadValue<bool>(ConfigEntry.TRACE_BROWSER_EVENTS) == true)
			{
				IWebBrowserCtrl browserCtrl = this.sapWebBrowserCtrl;
				browserCtrl.EnableElementEvents = true;
				TraceBrowserEvents.Install(browserCtrl);
			}
		}
		
		/// <summary>
		/// Uses the same option check as the hook method, so the option must not change between
		/// hook and unhook for the two calls to pair up; it turns element events off on the way
		/// out.
		/// </summary>
		private void UnHookEventsForTracing()
		{
			if (ConfigManager.Instance.ReadValue<bool>(ConfigEntry.TRACE_BROWSER_EVENTS) == true)
			{
				IWebBrowserCtrl browserCtrl = this.sapWebBrowserCtrl;
				browserCtrl.EnableElementEvents = false;
				TraceBrowserEvents.UnInstall(browserCtrl);
			}
		}

		/// <summary>
		/// Static, so it only touches the given control's layout: it docks the control to fill this
		/// SapBrowser with no margin and makes it the first tab stop.
		/// </summary>
		private static void InitControl(IWebBrowserCtrl axBrowser)
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SapBrowser));

            axBrowser.Ctrl.Dock = System.Windows.Forms.DockStyle.Fill;
            axBrowser.Ctrl.Enabled = true;
            axBrowser.Ctrl.Location = new System.Drawing.Point(0, 0);
            axBrowser.Ctrl.Margin = new System.Windows.Forms.Padding(0);
            axBrowser.Ctrl.TabIndex = 0;
		}

		/// <summary>
		/// Stores the wrapper first, because every later step and every caller of this class reads
		/// sapWebBrowserCtrl. InternalCreate passes false for performLayout, so ResumeLayout does
		/// not force an immediate layout pass.
		/// </summary>
		private void InitBrowser(IWebBrowserCtrl axBrowser, bool performLayout)
		{
			this.sapWebBrowserCtrl = axBrowser;
            Size size;
            if (sapWebBrowserCtrl != null) {
                size = sapWebBrowserCtrl.Ctrl.Size;
            }
            else {
                // Falls back to a 1 x 1 size when no control was given, so this SapBrowser is
                // never sized from a null control.
                size = new System.Drawing.Size(1, 1);
            }
			// Suspending layout batches the scaling, name and size changes into one layout update
			// when ResumeLayout runs.
			this.SuspendLayout();
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            if (sapWebBrowserCtrl != null) {
                // Script errors are suppressed on every new control; IgnoreScriptErrors can switch
                // this back afterwards.
                this.sapWebBrowserCtrl.IgnoreScriptErrors = true;
            }
            
			this.Name = "SapBrowser";
			this.Size = size;
			this.ResumeLayout(performLayout);
			// The DomAccessor is built on whatever wrapper was stored, so it is tied to this
			// specific control instance and is disposed in Dispose.
			this._domAccessor = new DomAccessor(sapWebBrowserCtrl);
		}

        /// <summary>
        /// Try to load and init NwbcContextMenuX.dll!
        /// </summary>
        private void TryLoadContextMenuX() {
            // Runs only when the FEATURE_CONTEXT_MENU_EXT_AVAILABLE option is on and looks for
            // NwbcContextMenuX.dll in the directory of the main assembly.
            using (new Footprint()) {
                if (ConfigManager.Instance.ReadValue<bool>(ConfigEntry.FEATURE_CONTEXT_MENU_EXT_AVAILABLE) == true) {
                    // where do we expect NwbcContextMenuX.dll -> NWBC exe dir
                    try {
                        string filePath = dramevel.nw.nwbc.util.SystemUtil.GetMainAssembly().Location;
                        string dirPath = System.IO.Path.GetDirectoryName(filePath);
                        string dllPath = System.IO.Path.Combine(dirPath, "NwbcContextMenuX.dll");
                        // The paths are computed before this check, but nothing is loaded when an
                        // attempt was already made on this instance.
                        if (_cmxAlreadyTried == true) {
                            return;
                        }
                        // The flag is set before loading, so an attempt that fails is not retried
                        // on this instance.
                        _cmxAlreadyTried = true;
                        // The assembly is loaded from the exact file path, and its static Create
                        // method is looked up by name on the CMXInit type.
                        System.Reflection.Assembly dllAssembly = System.Reflection.Assembly.LoadFile(dllPath);
                        Type cmxInitType = dllAssembly.GetType("dramevel.nw.nwbc.cmx.CMXInit");
                        // create instance - CTOR may do the work
                        System.Reflection.MethodInfo cmxInitMethod = cmxInitType.GetMethod("Create");
                        // Create receives this control, the current wrapper, which may still be
                        // null at constructor time, and the canvas container of the active
                        // CanvasWindow.
                        _cmxInitInstance = cmxInitMethod.Invoke(null, new object[] { this, this.WebBrowser, core.implementation.ui.windows.CanvasWindow.ActiveWindow.CanvasContainer });
                    }
                    catch (Exception ex) {
                        // Any failure, such as a missing file, a missing type or method, or an
                        // exception thrown inside Create, is only logged at debug level, and the
                        // browser keeps working without the extension.
                        Log.Debug("Failed to load and init NwbcContextMenuX.dll: " + ex.Message);
                    }
                }
            }
        }
		#endregion private methods

        /// <summary>
        /// Exposes the current wrapper to other code in this assembly; it is null until
        /// InternalCreate has run and again after Dispose.
        /// </summary>
        internal IWebBrowserCtrl WebBrowser {
            get { return sapWebBrowserCtrl; }
        }

		/// <summary>
		/// Converts the text size into an index for the zoom command sent through ExecWB, then
		/// marks the text size as applied.
		/// </summary>
		internal void SetTextSize(NwbcCanvasFontSize __currentCanvasTextSize)
		{
			Object Zero = 0;
			Object One = 1;
			Object Two = 2;
			Object Three = 3;
			Object Four = 4;

			Object zoomIndex = null;
			Object status = null;

			// Example: FONTSIZE_SMALL maps to 0, FONTSIZE_MEDIUM to 2 and FONTSIZE_LARGE to 3.
			switch (__currentCanvasTextSize)
			{
				case NwbcCanvasFontSize.FONTSIZE_SMALL:
					zoomIndex = Zero;
					break;
				case NwbcCanvasFontSize.FONTSIZE_MEDIUM_SMALL:
					zoomIndex = One;
					break;
				case NwbcCanvasFontSize.FONTSIZE_MEDIUM:
					zoomIndex = Two;
					break;
				case NwbcCanvasFontSize.FONTSIZE_LARGE:
					zoomIndex = Three;
					break;
				default:
					// Every other enum value, including any larger size, is clamped to index 3
					// rather than 4.
					zoomIndex = Three; //Haven't been Four => Much to big
					break;
			}

			try 
			{
                if (sapWebBrowserCtrl != null)
                {
                    // The command is sent without prompting the user; the indexes are passed as
                    // boxed objects because ExecWB takes its arguments by ref as object.
                    sapWebBrowserCtrl.ExecWB(dramevel.nw.nwbc.util.win32.Native.OLECMDID.OLECMDID_ZOOM,
                        dramevel.nw.nwbc.util.win32.Native.OLECMDEXECOPT.OLECMDEXECOPT_DONTPROMPTUSER,
                        ref zoomIndex, ref status);

                    // Set only when the control exists and ExecWB did not throw, so
                    // DocumentComplete keeps trying the default until one call succeeds.
                    _isTextSizeSetAtStartUp = true;
                }
            }
			catch(Exception exc) 
			{
                // A failing ExecWB is swallowed, so callers get no error and the text size simply
                // stays unchanged.
                dramevel.nw.nwbc.util.DebugUtil.IgnoreException(exc);
			}
		}

		/// <summary>
		/// Static: it changes the default for every instance and truncates the value, so 112.7
		/// becomes 112. It does not touch zoom already applied to live controls.
		/// </summary>
		internal static void DoSetZoom(double zoomValue)
		{
			_defaultZoomValue = (int)zoomValue;
		}

		/// <summary>
		/// Static: it changes the text size that DocumentComplete applies to controls that have not
		/// had a text size applied yet.
		/// </summary>
		internal static void DoSetTextSize(NwbcCanvasFontSize textSizeValue)
		{
			_textSizeValue = textSizeValue;
		}

		/// <summary>
		/// Forces creation of the native window for the current control; requires a control to
		/// exist.
		/// </summary>
		public void CreateActiveXControl()
		{
			sapWebBrowserCtrl.Ctrl.CreateControl();
		}


		/// <summary>
		/// Replaces the control while keeping subscribers and the window.external object. The old
		/// wrapper and the external object are saved first, because InitializeComponent can replace
		/// sapWebBrowserCtrl.
		/// </summary>
		private void RecreateActiveXControl()
		{
			using (new Footprint<Ambits.Browser>())
			{
				//Save the Actual Browser
				IWebBrowserCtrl oldCtrl = this.sapWebBrowserCtrl;
				// save winExt
				Object winExt = _currentExternalObj;
				
				// Internal handlers are removed from the old control before a new browser is
				// obtained.
				ExitComponent();
				// If the new browser is ready, InternalCreate runs synchronously and
				// sapWebBrowserCtrl already holds the new wrapper afterwards; otherwise the field
				// still holds the old one at this point.
				InitializeComponent(true);
				CreateActiveXControl();

				// reset SAPWebBrowserState
				_state.Reset();

				// ActiveX control recreated, notify primary interface
				if (OnUpdateEventSubscription != null)
				{
					// Each event region moves its forwarder from the old control to the current
					// one in its rewire method.
					OnUpdateEventSubscription(oldCtrl, this.sapWebBrowserCtrl);
				}
				// set winExt
				SetExternal(winExt);
			}
		}
		// handling of the queue-items prevents this member function with multiple class instances
		// support from being used with multiple threads
		private WebUtil.AsyncDelegate SetUrlLogoffResponseHandler(string url, bool shutdown)
		{
			// The response handler runs once per request; it reports completion, checks the
			// answer, releases the response and finally frees the navigation queue.
			WebUtil.AsyncDelegate asyncDelegate = delegate(WebUtil.ResponseData responseData)
			{		
				using (new Footprint())
				{
					try 
					{
                        // Parsing the URL can throw; that exception goes to the catch below, while
                        // the finally block still disposes the response and, on shutdown, closes
                        // the application.
                        Uri urlCaller = new Uri(url);

						// Pairs with the not-finished status raised in InternalSendLogoffUrl.
						if (OnStatusChanged != null)
						{
							OnStatusChanged("Finished with logoff URL", true);
						}
						
						string responseString = responseData.ContentString;

						// Only failed requests that carry a body are logged here; failures without
						// a body stay quiet in this handler.
						if (!responseData.IsSuccessful && responseString.IsSet())
						{
							//trace errors in root cause, i.e. calling asyncDoHttpRequest -> too generic -> do not trace here
							Log.Error("Error occured while finishing with logoff url: " + responseString);
						}
						else if ((LogInfrastructure.TraceLevel >= System.Diagnostics.TraceLevel.Info) &&
								 urlCaller.Query.IsSet() && responseString.IsSet() &&
								 urlCaller.Query.IndexOf("USR_LOGOFF", StringComparison.Ordinal) >= 0 &&
								 responseString.IndexOf("application has closed", StringComparison.Ordinal) < 0 && 
								 responseString.IndexOf("application was terminated") < 0 &&
								 responseString.IndexOf("bye, bye") < 0)
						{
                            // Reached only when the previous branch did not apply, tracing is at
                            // Info or above, the query contains USR_LOGOFF and the body contains
                            // none of the three closing phrases; the whole body is then logged as
                            // a warning.
                            Log.Warn("USR_LOGOFF response ", urlCaller, ":\r\n", responseString);
						}
					}
					catch (Exception e)
					{
						// The WebException may arrive directly or wrapped as the inner exception;
						// whichever is found is logged together with its body, otherwise the
						// original exception is logged.
						System.Net.WebException ex = e as System.Net.WebException ?? e.InnerException as System.Net.WebException;
						Log.LogException(ex ?? e, "SetUrlLogoffResponseHandler(" + url + ")");
						WebUtil.LogBodyOfWebException(ex);
					}
					finally
					{
						// The response is always disposed here, whether parsing and logging
						// succeeded or not.
						responseData.Dispose();
                        if (shutdown) {
                            // With shutdown set, the application is closed as soon as the logoff
                            // answer has been handled, even when the answer was an error.
                            App.ProcessLifecycle.CloseApp();
                        }
					}

					// A MinValue here means the five-second timeout in CheckWaitingForUserLogoff
					// already gave up on this request before its answer arrived.
					if (_lastLogoffReqTime == DateTime.MinValue)
					{
						Log.Error("Unexpected: _lastLogoffReqTime must NOT be MinValue", _lastLogoffReqTime);
					}
					// Clearing the timestamp is what unblocks the navigation queue.
					_lastLogoffReqTime = DateTime.MinValue;
					Log.Debug("SetUrlLogoffResponseHandler: _lastLogoffReqTime = ", _lastLogoffReqTime);

					// must not be called before this response really has been handled AND its _lastLogoffReqTime
					TryProcessNavigationQueue();
				}
				
				// The handler always returns null; its result carries no data.
				return null;
			};
			
			return asyncDelegate;
		}


		/// <summary>
		/// send logoff url parallel to current sap gui for web request via system-specific IC
		/// applied during terminate to ensure that server is notified about user log-off
		/// </summary>
		/// <param name="logoffUrl">URL to send async in browser</param>
		/// <param name="correspondingStartUrl">corresponding URL of start request</param>
		public void SendLogOffUrl(string logoffUrl, string correspondingStartUrl)
		{
			// Goes through the queue, so a logoff whose start URL is still waiting cancels both
			// requests instead of being sent.
			using (new Footprint<Ambits.Browser>())
			{
				NavigateOrQueueLogoffUrl(logoffUrl, correspondingStartUrl);
			}
		}

        /// <summary>
        /// Bypasses the queue and fires at once; with shutdown set, the application closes after
        /// the answer arrives.
        /// </summary>
        public void SendLogOffUrl(string logoffUrl, bool shutdown) {
            InternalSendLogoffUrl(logoffUrl, shutdown);
        }

		private void InternalSendLogoffUrl(string logoffUrl, bool shutdown)
		{
			// A null URL is ignored; an empty one is not filtered here and is fired.
			if (logoffUrl == null)
			{
				return;
			}

			using (new Footprint<Ambits.Browser>())
			{
				try
				{
					// we try to track the _state of the USR_LOGOFF call
					// unfortunately there are methods with side effects that are neither documented nor telling if they have side effects
					// as a result we have to fall back to a timer based approach
					if (_lastLogoffReqTime != DateTime.MinValue)
					{
						// An overlapping logoff is logged, and the new timestamp then overwrites
						// the older one, so only one logoff is tracked at a time.
						Log.Error("Unexpected: _lastLogoffReqTime should be MinValue but is = ", _lastLogoffReqTime);
					}
					// store the logoff _state of this request for later inspection
					_lastLogoffReqTime = DateTime.Now;
					Log.Debug("_lastLogoffReqTime = ", _lastLogoffReqTime);                    
					// The timestamps inside the URL are refreshed in place, so the response
					// handler and the log see the updated URL.
					URLTools.UpdateTimestamps(ref logoffUrl);

					// Pairs with the finished status raised by the response handler.
					if (OnStatusChanged != null) OnStatusChanged("Firing logoff URL", false);
					Log.Debug("Firing logoff URL: ", logoffUrl);

					// The handler captures the final URL and the shutdown flag for use when the
					// answer arrives.
					WebUtil.AsyncDelegate responseHandler = SetUrlLogoffResponseHandler(logoffUrl, shutdown);

                    // Uses the active connection, or the last used one if none is active; if
                    // neither exists, reading Runtime throws and the catch below clears the
                    // timestamp.
                    Connection connection = App.FederatedRuntime.ActiveConnection ?? App.FederatedRuntime.LastUsedConnection;
					// The request runs asynchronously; the handler built above is called when it
					// completes.
					WebUtil.AsyncDoHttpRequest(responseHandler, logoffUrl, connection.Runtime, null, false);
				} 
				catch(Exception exception) 
				{
					// user-voice (23 Nov 2013): error dialog is too invasive and is phasing out the UI while async call gets lost anyway
					// we had a repro and it was somehow related to failing tab-switching causing the WB to be destroyed while still processing this due to the system being slow...
					_lastLogoffReqTime = DateTime.MinValue;

					// The timestamp was cleared just before, so the queue does not wait five
					// seconds for a response that will never come; the error is only logged, with
					// no dialog shown.
					Log.LogException(exception, "Could not fire " + logoffUrl + " (" + exception.Message + ")");
				}
			}
		}

		/// <summary>
		/// Pass-through to the control; requires a control to exist.
		/// </summary>
		public void SetScrollbarStyle(string style)
		{
			this.sapWebBrowserCtrl.Scrollbars = style;
		}

		#region eventhandler interfaces

		/// <summary>
		/// Signature used when the control is swapped: each event region receives the old and the
		/// new wrapper.
		/// </summary>
		private delegate void OnUpdateEventSubscriptionHandler(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl);
		/// <summary>
		/// Raised only by RecreateActiveXControl. Every add accessor below subscribes its rewire
		/// method here, and every remove accessor unsubscribes it again.
		/// </summary>
		private event OnUpdateEventSubscriptionHandler OnUpdateEventSubscription;

		#region OnStatusChanged event
        /// <summary>
        /// The finished flag is false when a logoff URL is fired and true when its answer has been
        /// handled.
        /// </summary>
        public delegate void OnStatusChangedEventHandler(string msg, bool finished);

		internal event OnStatusChangedEventHandler OnStatusChanged;
		#endregion OnStatusChanged event

		#region OnDocumentKeyup event
		/// <summary>
		/// Rewire pattern shared by all event regions: it detaches the forwarder from the old
		/// control and attaches it to the new one as many times as the counter records, matching
		/// the number of add calls still in effect.
		/// </summary>
		private void OnDocumentKeyupEvent_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _OnDocumentKeyupEventSubscriptions; ++i)
			{
				oldCtrl.DocumentKeyUp -= sapWebBrowserCtrl_OnDocumentKeyup;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _OnDocumentKeyupEventSubscriptions; ++i)
			{
				newCtrl.DocumentKeyUp += sapWebBrowserCtrl_OnDocumentKeyup;
			}
		}
		/// <summary>
		/// Subscriber signature: the first argument is this SapBrowser, not the underlying control.
		/// </summary>
		public delegate void OnDocumentKeyupEventHandler(SapBrowser sender, MSHtmlEventArgs e);
		/// <summary>
		/// A RegisterCommand whose Register and Unregister overrides add and remove one handler on
		/// the OnDocumentKeyup event of the given SapBrowser.
		/// </summary>
		public class OnDocumentKeyupRegistrar : RegisterCommand<SapBrowser, OnDocumentKeyupEventHandler>
		{
			internal OnDocumentKeyupRegistrar(SapBrowser browser, OnDocumentKeyupEventHandler handler) : base(browser, handler) { }
			protected override void Register(SapBrowser eventSource, OnDocumentKeyupEventHandler eventHandler)
			{
				eventSource.OnDocumentKeyup += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, OnDocumentKeyupEventHandler eventHandler)
			{
				eventSource.OnDocumentKeyup -= eventHandler;
			}
		}
		/// <summary>
		/// Holds the real subscribers; the forwarder invokes it with this instance as sender.
		/// </summary>
		private event OnDocumentKeyupEventHandler _OnDocumentKeyupEvent;
		/// <summary>
		/// Static, so the count is shared by all SapBrowser instances rather than kept per control.
		/// </summary>
		private static int _OnDocumentKeyupEventSubscriptions = 0;
		
		/// <summary>
		/// Each add records the subscriber, attaches the forwarder to the current control and
		/// counts it; each remove undoes the same steps. Both accessors dereference
		/// sapWebBrowserCtrl, so subscribing before InternalCreate throws.
		/// </summary>
		internal event OnDocumentKeyupEventHandler OnDocumentKeyup
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += OnDocumentKeyupEvent_OnUpdateEventSubscription;

				// add subscription registration
				_OnDocumentKeyupEvent += value;
				// add eventhandler registration
				sapWebBrowserCtrl.DocumentKeyUp += sapWebBrowserCtrl_OnDocumentKeyup;

				// increment eventhandler subscription
				++_OnDocumentKeyupEventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= OnDocumentKeyupEvent_OnUpdateEventSubscription;

				// remove subscription registration
				_OnDocumentKeyupEvent -= value;
				// remove eventhandler registration
				sapWebBrowserCtrl.DocumentKeyUp -= sapWebBrowserCtrl_OnDocumentKeyup;

				// decrement eventhandler subscription
				--_OnDocumentKeyupEventSubscriptions;
			}
		}
		/// <summary>
		/// Replaces the control as sender with this SapBrowser and does nothing while there are no
		/// subscribers.
		/// </summary>
		private void sapWebBrowserCtrl_OnDocumentKeyup(Object sender, MSHtmlEventArgs e)
		{
			if (_OnDocumentKeyupEvent != null)
			{
				_OnDocumentKeyupEvent(this, e);
			}
		}
		#endregion OnDocumentKeyup event

		#region OnDocumentMouseup event
		/// <summary>
		/// Same rewire pattern as the key-up region, for the document mouse-up event.
		/// </summary>
		private void DocumentMouseupEvent_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _DocumentMouseupEventSubscriptions; ++i)
			{
				oldCtrl.DocumentMouseUp -= sapWebBrowserCtrl_OnDocumentMouseup;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _DocumentMouseupEventSubscriptions; ++i)
			{
				newCtrl.DocumentMouseUp += sapWebBrowserCtrl_OnDocumentMouseup;
			}
		}
		/// <summary>
		/// Subscriber signature for mouse-up; the sender is this SapBrowser.
		/// </summary>
		public delegate void OnDocumentMouseupEventHandler(SapBrowser sender, MSHtmlEventArgs e);
		public class OnDocumentMouseupRegistrar : RegisterCommand<SapBrowser, OnDocumentMouseupEventHandler>
		{
			internal OnDocumentMouseupRegistrar(SapBrowser browser, OnDocumentMouseupEventHandler handler) : base(browser, handler) { }
			protected override void Register(SapBrowser eventSource, OnDocumentMouseupEventHandler eventHandler)
			{
				eventSource.OnDocumentMouseup += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, OnDocumentMouseupEventHandler eventHandler)
			{
				eventSource.OnDocumentMouseup -= eventHandler;
			}
		}
		private event OnDocumentMouseupEventHandler _OnDocumentMouseupEvent;
		private static int _DocumentMouseupEventSubscriptions = 0;

		/// <summary>
		/// Same add and remove scheme as OnDocumentKeyup. HookEventsForTracing also enables element
		/// events for tracing, independently of these subscriptions.
		/// </summary>
		internal event OnDocumentMouseupEventHandler OnDocumentMouseup
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += DocumentMouseupEvent_OnUpdateEventSubscription;

				// add subscription registration
				_OnDocumentMouseupEvent += value;
				// add eventhandler registration
				sapWebBrowserCtrl.DocumentMouseUp += sapWebBrowserCtrl_OnDocumentMouseup;
				
				// increment eventhandler subscription
				++_DocumentMouseupEventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= DocumentMouseupEvent_OnUpdateEventSubscription;

				// remove subscription registration
				_OnDocumentMouseupEvent -= value;
				// remove eventhandler registration
				sapWebBrowserCtrl.DocumentMouseUp -= sapWebBrowserCtrl_OnDocumentMouseup;

				// decrement eventhandler subscription
				--_DocumentMouseupEventSubscriptions;
			}
		}
		/// <summary>
		/// Forwards a mouse-up from the control with this SapBrowser as sender.
		/// </summary>
		private void sapWebBrowserCtrl_OnDocumentMouseup(Object sender, MSHtmlEventArgs e)
		{
			if (_OnDocumentMouseupEvent != null)
			{
				_OnDocumentMouseupEvent(this, e);
			}
		}
		#endregion OnDocumentMouseup event

		#region OnDocumentClick event
		/// <summary>
		/// Same rewire pattern as above, for the document click event.
		/// </summary>
		private void OnDocumentClick_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _OnDocumentClickEventSubscriptions; ++i)
			{
				oldCtrl.DocumentClick -= sapWebBrowserCtrl_OnDocumentClick;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _OnDocumentClickEventSubscriptions; ++i)
			{
				newCtrl.DocumentClick += sapWebBrowserCtrl_OnDocumentClick;
			}
		}
		/// <summary>
		/// This handler returns bool. With several subscribers, a multicast call yields only the
		/// last handler's result.
		/// </summary>
		public delegate bool OnDocumentClickEventHandler(SapBrowser sender, MSHtmlEventArgs e);
		public class OnDocumentClickRegistrar : RegisterCommand<SapBrowser, OnDocumentClickEventHandler>
		{
			internal OnDocumentClickRegistrar(SapBrowser browser, OnDocumentClickEventHandler handler) : base(browser, handler) { }
			protected override void Register(SapBrowser eventSource, OnDocumentClickEventHandler eventHandler)
			{
				eventSource.OnDocumentClick += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, OnDocumentClickEventHandler eventHandler)
			{
				eventSource.OnDocumentClick -= eventHandler;
			}
		}
		private event OnDocumentClickEventHandler _OnDocumentClickEvent;
		private static int _OnDocumentClickEventSubscriptions = 0;
		
		/// <summary>
		/// Same scheme as OnDocumentKeyup; all three document-level events share the same
		/// forwarding design.
		/// </summary>
		internal event OnDocumentClickEventHandler OnDocumentClick
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += OnDocumentClick_OnUpdateEventSubscription;

                // add subscription registration
				_OnDocumentClickEvent += value;
				// add eventhandler registration
				sapWebBrowserCtrl.DocumentClick += sapWebBrowserCtrl_OnDocumentClick;

				// increment eventhandler subscription
				++_OnDocumentClickEventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= OnDocumentClick_OnUpdateEventSubscription;

                // remove subscription registration
				_OnDocumentClickEvent -= value;
				// remove eventhandler registration
				sapWebBrowserCtrl.DocumentClick -= sapWebBrowserCtrl_OnDocumentClick;
				// decrement eventhandler subscription
				--_OnDocumentClickEventSubscriptions;
			}
		}
		/// <summary>
		/// The bool returned by the subscribers is discarded here, so it has no effect on the
		/// control's handling of the click.
		/// </summary>
		private void sapWebBrowserCtrl_OnDocumentClick(Object sender, MSHtmlEventArgs e)
		{
			if (_OnDocumentClickEvent != null)
			{
				_OnDocumentClickEvent(this, e);
			}
		}
		#endregion OnDocumentClick event

		#region DownloadBegin event
		/// <summary>
		/// Same rewire pattern as above, for the download-begin event.
		/// </summary>
		private void DownloadBeginEvent_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _DownloadBeginEventSubscriptions; ++i)
			{
				oldCtrl.DownloadBegin -= sapWebBrowserCtrl_DownloadBegin;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _DownloadBeginEventSubscriptions; ++i)
			{
				newCtrl.DownloadBegin += sapWebBrowserCtrl_DownloadBegin;
			}
		}
		public delegate void DownloadBeginEventHandler(SapBrowser sender, EventArgs e);
		public class DownloadBeginRegistrar : RegisterCommand<SapBrowser, DownloadBeginEventHandler>
		{
			internal DownloadBeginRegistrar(SapBrowser browser, DownloadBeginEventHandler handler): base(browser, handler){}
			protected override void Register(SapBrowser eventSource, DownloadBeginEventHandler eventHandler)
			{
				eventSource.DownloadBegin += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, DownloadBeginEventHandler eventHandler)
			{
				eventSource.DownloadBegin -= eventHandler;
			}
		}
		private event DownloadBeginEventHandler _DownloadBeginEvent;
		private static int _DownloadBeginEventSubscriptions = 0;

		/// <summary>
		/// Same add and remove scheme as the events above.
		/// </summary>
		internal event DownloadBeginEventHandler DownloadBegin
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += DownloadBeginEvent_OnUpdateEventSubscription;

				// add subscription registration
				_DownloadBeginEvent += value;
				// add eventhandler registration
				sapWebBrowserCtrl.DownloadBegin += sapWebBrowserCtrl_DownloadBegin;

				// increment eventhandler subscription
				++_DownloadBeginEventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= DownloadBeginEvent_OnUpdateEventSubscription;

				// remove subscription registration
				_DownloadBeginEvent -= value;
				// remove eventhandler registration
				sapWebBrowserCtrl.DownloadBegin -= sapWebBrowserCtrl_DownloadBegin;

				// decrement eventhandler subscription
				--_DownloadBeginEventSubscriptions;
			}
		}
		/// <summary>
		/// Forwards the event arguments unchanged and replaces only the sender.
		/// </summary>
		private void sapWebBrowserCtrl_DownloadBegin(Object sender, EventArgs e)
		{
			if (_DownloadBeginEvent != null)
			{
				_DownloadBeginEvent(this, e);
			}
		}
		#endregion DownloadBegin event

		#region DownloadComplete event
		/// <summary>
		/// Same rewire pattern as above, for the download-complete event.
		/// </summary>
		private void DownloadCompleteEvent_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _DownloadCompleteEventSubscriptions; ++i)
			{
				oldCtrl.DownloadComplete -= sapWebBrowserCtrl_DownloadComplete;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _DownloadCompleteEventSubscriptions; ++i)
			{
				newCtrl.DownloadComplete += sapWebBrowserCtrl_DownloadComplete;
			}
		}
		public delegate void DownloadCompleteEventHandler(SapBrowser sender, EventArgs e);
		public class DownloadCompleteRegistrar : RegisterCommand<SapBrowser, DownloadCompleteEventHandler>
		{
			internal DownloadCompleteRegistrar(SapBrowser browser, DownloadCompleteEventHandler handler): base(browser, handler){}
			protected override void Register(SapBrowser eventSource, DownloadCompleteEventHandler eventHandler)
			{
				eventSource.DownloadComplete += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, DownloadCompleteEventHandler eventHandler)
			{
				eventSource.DownloadComplete -= eventHandler;
			}
		}
		private event DownloadCompleteEventHandler _DownloadCompleteEvent;
		private static int _DownloadCompleteEventSubscriptions = 0;

		/// <summary>
		/// Same add and remove scheme as the events above.
		/// </summary>
		internal event DownloadCompleteEventHandler DownloadComplete
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += DownloadCompleteEvent_OnUpdateEventSubscription;

				// add subscription registration
				_DownloadCompleteEvent += value;
				// add eventhandler registration
				sapWebBrowserCtrl.DownloadComplete += sapWebBrowserCtrl_DownloadComplete;

				// increment eventhandler subscription
				++_DownloadCompleteEventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= DownloadCompleteEvent_OnUpdateEventSubscription;

				// remove subscription registration
				_DownloadCompleteEvent -= value;
				// remove eventhandler registration
				sapWebBrowserCtrl.DownloadComplete -= sapWebBrowserCtrl_DownloadComplete;

				// decrement eventhandler subscription
				--_DownloadCompleteEventSubscriptions;
			}
		}
		/// <summary>
		/// Forwards the event arguments unchanged and replaces only the sender.
		/// </summary>
		private void sapWebBrowserCtrl_DownloadComplete(Object sender, EventArgs e)
		{
			if (_DownloadCompleteEvent != null)
			{
				_DownloadCompleteEvent(this, e);
			}
		}
		#endregion DownloadComplete event

		#region FileDownload event
		/// <summary>
		/// The control's event used here is FileDownloadEx, while the event exposed by SapBrowser
		/// is called FileDownload.
		/// </summary>
		private void FileDownloadEvent_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _FileDownloadEventSubscriptions; ++i)
			{
				oldCtrl.FileDownloadEx -= sapWebBrowserCtrl_FileDownload;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _FileDownloadEventSubscriptions; ++i)
			{
				newCtrl.FileDownloadEx += sapWebBrowserCtrl_FileDownload;
			}
		}
		public delegate void FileDownloadEventHandler(SapBrowser sender, fileDownloadEventArgs e);
		public class FileDownloadRegistrar : RegisterCommand<SapBrowser, FileDownloadEventHandler>
		{
			internal FileDownloadRegistrar(SapBrowser browser, FileDownloadEventHandler handler): base(browser, handler){}
			protected override void Register(SapBrowser eventSource, FileDownloadEventHandler eventHandler)
			{
				eventSource.FileDownload += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, FileDownloadEventHandler eventHandler)
			{
				eventSource.FileDownload -= eventHandler;
			}
		}
		private event FileDownloadEventHandler _FileDownloadEvent;
		private static int _FileDownloadEventSubscriptions = 0;

		/// <summary>
		/// Attaches the forwarder to FileDownloadEx on the control; otherwise the same scheme as
		/// the events above.
		/// </summary>
		internal event FileDownloadEventHandler FileDownload
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += FileDownloadEvent_OnUpdateEventSubscription;

				// add subscription registration
				_FileDownloadEvent += value;
				// add eventhandler registration
				sapWebBrowserCtrl.FileDownloadEx += sapWebBrowserCtrl_FileDownload;

				// increment eventhandler subscription
				++_FileDownloadEventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= FileDownloadEvent_OnUpdateEventSubscription;

				// remove subscription registration
				_FileDownloadEvent -= value;
				// remove eventhandler registration
				sapWebBrowserCtrl.FileDownloadEx -= sapWebBrowserCtrl_FileDownload;

				// decrement eventhandler subscription
				--_FileDownloadEventSubscriptions;
			}
		}
		/// <summary>
		/// The arguments object is passed on as is, so any change a subscriber makes to it is
		/// visible to the control's other handlers.
		/// </summary>
		private void sapWebBrowserCtrl_FileDownload(Object sender, fileDownloadEventArgs e)
		{
			if (_FileDownloadEvent != null)
			{
				_FileDownloadEvent(this, e);
			}
		}
		#endregion FileDownload event

		#region PrivacyImpactedStateChange event
		/// <summary>
		/// Same rewire pattern as above, for the privacy-impacted state change event.
		/// </summary>
		private void PrivacyImpactedStateChangeEvent_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _PrivacyImpactedStateChangeEventSubscriptions; ++i)
			{
				oldCtrl.PrivacyImpactedStateChange -= sapWebBrowserCtrl_PrivacyImpactedStateChange;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _PrivacyImpactedStateChangeEventSubscriptions; ++i)
			{
				newCtrl.PrivacyImpactedStateChange += sapWebBrowserCtrl_PrivacyImpactedStateChange;
			}
		}
		public delegate void PrivacyImpactedStateChangeEventHandler(SapBrowser sender, privacyImpactedStateChangeEventArgs e);
		public class PrivacyImpactedStateChangeRegistrar : RegisterCommand<SapBrowser, PrivacyImpactedStateChangeEventHandler>
		{
			internal PrivacyImpactedStateChangeRegistrar(SapBrowser browser, PrivacyImpactedStateChangeEventHandler handler): base(browser, handler){}
			protected override void Register(SapBrowser eventSource, PrivacyImpactedStateChangeEventHandler eventHandler)
			{
				eventSource.PrivacyImpactedStateChange += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, PrivacyImpactedStateChangeEventHandler eventHandler)
			{
				eventSource.PrivacyImpactedStateChange -= eventHandler;
			}
		}
		private event PrivacyImpactedStateChangeEventHandler _PrivacyImpactedStateChangeEvent;
		private static int _PrivacyImpactedStateChangeEventSubscriptions = 0;

		/// <summary>
		/// Same add and remove scheme as the events above.
		/// </summary>
		internal event PrivacyImpactedStateChangeEventHandler PrivacyImpactedStateChange
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += PrivacyImpactedStateChangeEvent_OnUpdateEventSubscription;

				// add subscription registration
				_PrivacyImpactedStateChangeEvent += value;
				// add eventhandler registration
				sapWebBrowserCtrl.PrivacyImpactedStateChange += sapWebBrowserCtrl_PrivacyImpactedStateChange;

				// increment eventhandler subscription
				++_PrivacyImpactedStateChangeEventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= PrivacyImpactedStateChangeEvent_OnUpdateEventSubscription;

				// remove subscription registration
				_PrivacyImpactedStateChangeEvent -= value;
				// remove eventhandler registration
				sapWebBrowserCtrl.PrivacyImpactedStateChange -= sapWebBrowserCtrl_PrivacyImpactedStateChange;

				// decrement eventhandler subscription
				--_PrivacyImpactedStateChangeEventSubscriptions;
			}
		}
		/// <summary>
		/// Forwards the event arguments unchanged with this SapBrowser as sender.
		/// </summary>
		private void sapWebBrowserCtrl_PrivacyImpactedStateChange(Object sender, privacyImpactedStateChangeEventArgs e)
		{
			if (_PrivacyImpactedStateChangeEvent != null)
			{
				_PrivacyImpactedStateChangeEvent(this, e);
			}
		}
		#endregion PrivacyImpactedStateChange event

		#region SetSecureLockIcon event
		/// <summary>
		/// Same rewire pattern as above, for the secure-lock-icon event.
		/// </summary>
		private void SetSecureLockIconEvent_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _SetSecureLockIconEventSubscriptions; ++i)
			{
				oldCtrl.SetSecureLockIcon -= sapWebBrowserCtrl_SetSecureLockIcon;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _SetSecureLockIconEventSubscriptions; ++i)
			{
				newCtrl.SetSecureLockIcon += sapWebBrowserCtrl_SetSecureLockIcon;
			}
		}
		public delegate void SetSecureLockIconEventHandler(SapBrowser sender, setSecureLockIconEventArgs e);
		/// <summary>
		/// Internal registrar, unlike the public ones above; the scheme is otherwise identical.
		/// </summary>
		internal class SetSecureLockIconRegistrar : RegisterCommand<SapBrowser, SetSecureLockIconEventHandler>
		{
			internal SetSecureLockIconRegistrar(SapBrowser browser, SetSecureLockIconEventHandler handler) : base(browser, handler) { }
			protected override void Register(SapBrowser eventSource, SetSecureLockIconEventHandler eventHandler)
			{
				eventSource.SetSecureLockIcon += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, SetSecureLockIconEventHandler eventHandler)
			{
				eventSource.SetSecureLockIcon -= eventHandler;
			}
		}
		private event SetSecureLockIconEventHandler _SetSecureLockIconEvent;
		private static int _SetSecureLockIconEventSubscriptions = 0;

		/// <summary>
		/// Same add and remove scheme as the events above.
		/// </summary>
		internal event SetSecureLockIconEventHandler SetSecureLockIcon
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += SetSecureLockIconEvent_OnUpdateEventSubscription;

				// add subscription registration
				_SetSecureLockIconEvent += value;
				// add eventhandler registration
				sapWebBrowserCtrl.SetSecureLockIcon += sapWebBrowserCtrl_SetSecureLockIcon;

				// increment eventhandler subscription
				++_SetSecureLockIconEventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= SetSecureLockIconEvent_OnUpdateEventSubscription;

				// remove subscription registration
				_SetSecureLockIconEvent -= value;
				// remove eventhandler registration
				sapWebBrowserCtrl.SetSecureLockIcon -= sapWebBrowserCtrl_SetSecureLockIcon;

				// decrement eventhandler subscription
				--_SetSecureLockIconEventSubscriptions;
			}
		}
		/// <summary>
		/// Forwards the event arguments unchanged with this SapBrowser as sender.
		/// </summary>
		private void sapWebBrowserCtrl_SetSecureLockIcon(object sender, setSecureLockIconEventArgs e)
		{
			if (_SetSecureLockIconEvent != null)
			{
				_SetSecureLockIconEvent(this, e);
			}
		}
		#endregion SetSecureLockIcon event

		#region NewWindow3 event
		/// <summary>
		/// Same rewire pattern as above, for the NewWindow3 event.
		/// </summary>
		private void NewWindow3Event_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _NewWindow3EventSubscriptions; ++i)
			{
				oldCtrl.NewWindow3 -= sapWebBrowserCtrl_NewWindow3;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _NewWindow3EventSubscriptions; ++i)
			{
				newCtrl.NewWindow3 += sapWebBrowserCtrl_NewWindow3;
			}
		}
		public delegate void NewWindow3EventHandler(SapBrowser sender, newWindow3EventArgs e);
		internal class NewWindow3Registrar : RegisterCommand<SapBrowser, NewWindow3EventHandler>
		{
			internal NewWindow3Registrar(SapBrowser browser, NewWindow3EventHandler handler) : base(browser, handler) { }
			protected override void Register(SapBrowser eventSource, NewWindow3EventHandler eventHandler)
			{
				eventSource.NewWindow3 += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, NewWindow3EventHandler eventHandler)
			{
				eventSource.NewWindow3 -= eventHandler;
			}
		}
		private event NewWindow3EventHandler _NewWindow3Event;
		private static int _NewWindow3EventSubscriptions = 0;

		/// <summary>
		/// Same add and remove scheme as the events above.
		/// </summary>
		internal event NewWindow3EventHandler NewWindow3
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += NewWindow3Event_OnUpdateEventSubscription;

				// add subscription registration
				_NewWindow3Event += value;
				// add eventhandler registration
				sapWebBrowserCtrl.NewWindow3 += sapWebBrowserCtrl_NewWindow3;

				// increment eventhandler subscription
				++_NewWindow3EventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= NewWindow3Event_OnUpdateEventSubscription;

				// remove subscription registration
				_NewWindow3Event -= value;
				// remove eventhandler registration
				sapWebBrowserCtrl.NewWindow3 -= sapWebBrowserCtrl_NewWindow3;

				// decrement eventhandler subscription
				--_NewWindow3EventSubscriptions;
			}
		}
		/// <summary>
		/// Subscribers receive the control's event arguments object itself, so any change they make
		/// to it is visible to the control.
		/// </summary>
		private void sapWebBrowserCtrl_NewWindow3(object sender, newWindow3EventArgs e)
		{
			if (_NewWindow3Event != null)
			{
				_NewWindow3Event(this, e);
			}
		}
		#endregion NewWindow3 event

		#region WindowClosing event
		/// <summary>
		/// Same rewire pattern as above, for the window-closing event.
		/// </summary>
		private void WindowClosingEvent_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _WindowClosingEventSubscriptions; ++i)
			{
				oldCtrl.WindowClosing -= sapWebBrowserCtrl_WindowClosing;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _WindowClosingEventSubscriptions; ++i)
			{
				newCtrl.WindowClosing += sapWebBrowserCtrl_WindowClosing;
			}
		}
		public delegate void WindowClosingEventHandler(SapBrowser sender, windowClosingEventArgs e);
		internal class WindowClosingRegistrar : RegisterCommand<SapBrowser, WindowClosingEventHandler>
		{
			internal WindowClosingRegistrar(SapBrowser browser, WindowClosingEventHandler handler) : base(browser, handler) { }
			protected override void Register(SapBrowser eventSource, WindowClosingEventHandler eventHandler)
			{
				eventSource.WindowClosing += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, WindowClosingEventHandler eventHandler)
			{
				eventSource.WindowClosing -= eventHandler;
			}
		}
		private event WindowClosingEventHandler _WindowClosingEvent;
		private static int _WindowClosingEventSubscriptions = 0;

		/// <summary>
		/// Same add and remove scheme as the events above; in remove, the forwarder is detached
		/// from the control before the subscriber is removed.
		/// </summary>
		internal event WindowClosingEventHandler WindowClosing
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += WindowClosingEvent_OnUpdateEventSubscription;

				// add subscription registration
				_WindowClosingEvent += value;
				// add eventhandler registration
				sapWebBrowserCtrl.WindowClosing += sapWebBrowserCtrl_WindowClosing;

				// increment eventhandler subscription
				++_WindowClosingEventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= WindowClosingEvent_OnUpdateEventSubscription;

				// remove eventhandler registration
				sapWebBrowserCtrl.WindowClosing -= sapWebBrowserCtrl_WindowClosing;
				// remove subscription registration
				_WindowClosingEvent -= value;

				// decrement eventhandler subscription
				--_WindowClosingEventSubscriptions;
			}
		}
		/// <summary>
		/// Forwards the event arguments unchanged with this SapBrowser as sender.
		/// </summary>
		private void sapWebBrowserCtrl_WindowClosing(object sender, windowClosingEventArgs e)
		{
			if (_WindowClosingEvent != null)
			{
				_WindowClosingEvent(this, e);
			}
		}
		#endregion WindowClosing event

		#region OnQuit event
		/// <summary>
		/// Same rewire pattern as above, for the quit event.
		/// </summary>
		private void OnQuitEvent_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _OnQuitEventSubscriptions; ++i)
			{
				oldCtrl.OnQuit -= sapWebBrowserCtrl_OnQuit;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _OnQuitEventSubscriptions; ++i)
			{
				newCtrl.OnQuit += sapWebBrowserCtrl_OnQuit;
			}
		}
		public delegate void OnQuitEventHandler(SapBrowser sender, EventArgs e);
		internal class OnQuitRegistrar : RegisterCommand<SapBrowser, OnQuitEventHandler>
		{
			internal OnQuitRegistrar(SapBrowser browser, OnQuitEventHandler handler) : base(browser, handler) { }
			protected override void Register(SapBrowser eventSource, OnQuitEventHandler eventHandler)
			{
				eventSource.OnQuit += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, OnQuitEventHandler eventHandler)
			{
				eventSource.OnQuit -= eventHandler;
			}
		}
		private event OnQuitEventHandler _OnQuitEvent;
		private static int _OnQuitEventSubscriptions = 0;

		/// <summary>
		/// Same add and remove scheme as the events above.
		/// </summary>
		internal event OnQuitEventHandler OnQuit
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += OnQuitEvent_OnUpdateEventSubscription;

				// add subscription registration
				_OnQuitEvent += value;
				// add eventhandler registration
				sapWebBrowserCtrl.OnQuit += sapWebBrowserCtrl_OnQuit;

				// increment eventhandler subscription
				++_OnQuitEventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= OnQuitEvent_OnUpdateEventSubscription;

				// remove subscription registration
				_OnQuitEvent -= value;
				// remove eventhandler registration
				sapWebBrowserCtrl.OnQuit -= sapWebBrowserCtrl_OnQuit;

				// decrement eventhandler subscription
				--_OnQuitEventSubscriptions;
			}
		}
		/// <summary>
		/// Forwards the event with this SapBrowser as sender.
		/// </summary>
		private void sapWebBrowserCtrl_OnQuit(object sender, EventArgs e)
		{
			if (_OnQuitEvent != null)
			{
				_OnQuitEvent(this, e);
			}
		}
		#endregion OnQuit event

		#region TitleChange event
		/// <summary>
		/// Same rewire pattern as above, for the title-change event.
		/// </summary>
		private void TitleChangeEvent_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _TitleChangeEventSubscriptions; ++i)
			{
				oldCtrl.TitleChange -= sapWebBrowserCtrl_TitleChange;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _TitleChangeEventSubscriptions; ++i)
			{
				newCtrl.TitleChange += sapWebBrowserCtrl_TitleChange;
			}
		}
		public delegate void TitleChangeEventHandler(SapBrowser sender, titleChangeEventArgs e);
		internal class TitleChangeRegistrar : RegisterCommand<SapBrowser, TitleChangeEventHandler>
		{
			internal TitleChangeRegistrar(SapBrowser browser, TitleChangeEventHandler handler) : base(browser, handler) { }
			protected override void Register(SapBrowser eventSource, TitleChangeEventHandler eventHandler)
			{
				eventSource.TitleChange += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, TitleChangeEventHandler eventHandler)
			{
				eventSource.TitleChange -= eventHandler;
			}
		}
		private event TitleChangeEventHandler _TitleChangeEvent;
		private static int _TitleChangeEventSubscriptions = 0;

		/// <summary>
		/// Same add and remove scheme as the events above.
		/// </summary>
		internal event TitleChangeEventHandler TitleChange
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += TitleChangeEvent_OnUpdateEventSubscription;

				// add subscription registration
				_TitleChangeEvent += value;
				// add eventhandler registration
				sapWebBrowserCtrl.TitleChange += sapWebBrowserCtrl_TitleChange;

				// increment eventhandler subscription
				++_TitleChangeEventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= TitleChangeEvent_OnUpdateEventSubscription;

				// remove subscription registration
				_TitleChangeEvent -= value;
				// remove eventhandler registration
				sapWebBrowserCtrl.TitleChange -= sapWebBrowserCtrl_TitleChange;

				// decrement eventhandler subscription
				--_TitleChangeEventSubscriptions;
			}
		}
		/// <summary>
		/// Forwards the event arguments unchanged with this SapBrowser as sender.
		/// </summary>
		private void sapWebBrowserCtrl_TitleChange(object sender, titleChangeEventArgs e)
		{
			if (_TitleChangeEvent != null)
			{
				_TitleChangeEvent(this, e);
			}
		}
		#endregion TitleChange event

		#region BeforeNavigate2 event
		/// <summary>
		/// Same rewire pattern as above, for BeforeNavigate2. RegisterEventHandler attaches its own
		/// internal state handler separately, and that handler is not moved here.
		/// </summary>
		private void BeforeNavigate2Event_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _BeforeNavigate2EventSubscriptions; ++i)
			{
				oldCtrl.BeforeNavigate2 -= sapWebBrowserCtrl_BeforeNavigate2;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _BeforeNavigate2EventSubscriptions; ++i)
			{
				newCtrl.BeforeNavigate2 += sapWebBrowserCtrl_BeforeNavigate2;
			}
		}
		public delegate void BeforeNavigate2EventHandler(SapBrowser sender, beforeNavigate2EventArgs e);
		/// <summary>
		/// Public registrar with a public constructor, so code outside this assembly can also
		/// create it.
		/// </summary>
		public class BeforeNavigate2Registrar : RegisterCommand<SapBrowser, BeforeNavigate2EventHandler>
		{
			public BeforeNavigate2Registrar(SapBrowser browser, BeforeNavigate2EventHandler handler) : base(browser, handler) { }
			protected override void Register(SapBrowser eventSource, BeforeNavigate2EventHandler eventHandler)
			{
				eventSource.BeforeNavigate2 += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, BeforeNavigate2EventHandler eventHandler)
			{
				eventSource.BeforeNavigate2 -= eventHandler;
			}
		}
		private event BeforeNavigate2EventHandler _BeforeNavigate2Event;
		private static int _BeforeNavigate2EventSubscriptions = 0;

		/// <summary>
		/// Same add and remove scheme as the events above; this is independent of
		/// Internal_sapWebBrowserCtrl_BeforeNavigate2, which always runs.
		/// </summary>
		internal event BeforeNavigate2EventHandler BeforeNavigate2
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += BeforeNavigate2Event_OnUpdateEventSubscription;

				// add subscription registration
				_BeforeNavigate2Event += value;
				// add eventhandler registration
				sapWebBrowserCtrl.BeforeNavigate2 += sapWebBrowserCtrl_BeforeNavigate2;

				// increment eventhandler subscription
				++_BeforeNavigate2EventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= BeforeNavigate2Event_OnUpdateEventSubscription;

				// remove subscription registration
				_BeforeNavigate2Event -= value;
				// remove eventhandler registration
				sapWebBrowserCtrl.BeforeNavigate2 -= sapWebBrowserCtrl_BeforeNavigate2;

				// decrement eventhandler subscription
				--_BeforeNavigate2EventSubscriptions;

			}
		}
		/// <summary>
		/// Wraps the subscriber calls in a footprint that records the target URL.
		/// </summary>
		private void sapWebBrowserCtrl_BeforeNavigate2(object sender, beforeNavigate2EventArgs e)
		{
			using (new Footprint<Ambits.Browser>(null, "URL=", e.Url))
			{
				if (_BeforeNavigate2Event != null)
				{
					_BeforeNavigate2Event(this, e);
				}
			}
		}
		#endregion BeforeNavigate2 event

		#region NavigateComplete2 event
		/// <summary>
		/// Same rewire pattern as above, for NavigateComplete2.
		/// </summary>
		private void NavigateComplete2Event_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _NavigateComplete2EventSubscriptions; ++i)
			{
				oldCtrl.NavigateComplete2 -= sapWebBrowserCtrl_NavigateComplete2;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _NavigateComplete2EventSubscriptions; ++i)
			{
				newCtrl.NavigateComplete2 += sapWebBrowserCtrl_NavigateComplete2;
			}
		}
		public delegate void NavigateComplete2EventHandler(SapBrowser sender, navigateComplete2EventArgs e);
		internal class NavigateComplete2Registrar : RegisterCommand<SapBrowser, NavigateComplete2EventHandler>
		{
			internal NavigateComplete2Registrar(SapBrowser browser, NavigateComplete2EventHandler handler) : base(browser, handler) { }
			protected override void Register(SapBrowser eventSource, NavigateComplete2EventHandler eventHandler)
			{
				eventSource.NavigateComplete2 += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, NavigateComplete2EventHandler eventHandler)
			{
				eventSource.NavigateComplete2 -= eventHandler;
			}
		}
		private event NavigateComplete2EventHandler _NavigateComplete2Event;
		private static int _NavigateComplete2EventSubscriptions = 0;

		/// <summary>
		/// Same add and remove scheme as the events above. NavigateOrQueue also attaches a separate
		/// one-shot handler to the same control event.
		/// </summary>
		internal event NavigateComplete2EventHandler NavigateComplete2
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += NavigateComplete2Event_OnUpdateEventSubscription;

				// add subscription registration
				_NavigateComplete2Event += value;
				// add eventhandler registration
				sapWebBrowserCtrl.NavigateComplete2 += sapWebBrowserCtrl_NavigateComplete2;

				// increment eventhandler subscription
				++_NavigateComplete2EventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= NavigateComplete2Event_OnUpdateEventSubscription;

				// remove subscription registration
				_NavigateComplete2Event -= value;
				// remove eventhandler registration
				sapWebBrowserCtrl.NavigateComplete2 -= sapWebBrowserCtrl_NavigateComplete2;

				// decrement eventhandler subscription
				--_NavigateComplete2EventSubscriptions;
			}
		}
		/// <summary>
		/// Subscriber calls are wrapped in a browser footprint.
		/// </summary>
		private void sapWebBrowserCtrl_NavigateComplete2(object sender, navigateComplete2EventArgs e)
		{
			using (new Footprint<Ambits.Browser>())
			{
				if (_NavigateComplete2Event != null)
				{
					_NavigateComplete2Event(this, e);
				}
			}
		}
		#endregion NavigateComplete2 event

		#region NavigateError event
		/// <summary>
		/// Same rewire pattern as above, for the navigation error event.
		/// </summary>
		private void NavigateErrorEvent_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _NavigateErrorEventSubscriptions; ++i)
			{
				oldCtrl.NavigateError -= sapWebBrowserCtrl_NavigateError;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _NavigateErrorEventSubscriptions; ++i)
			{
				newCtrl.NavigateError += sapWebBrowserCtrl_NavigateError;
			}
		}
		public delegate void NavigateErrorEventHandler(SapBrowser sender, navigateErrorEventArgs e);
		public class NavigateErrorRegistrar : RegisterCommand<SapBrowser, NavigateErrorEventHandler>
		{
			public NavigateErrorRegistrar(SapBrowser browser, NavigateErrorEventHandler handler) : base(browser, handler) { }
			protected override void Register(SapBrowser eventSource, NavigateErrorEventHandler eventHandler)
			{
				eventSource.NavigateError += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, NavigateErrorEventHandler eventHandler)
			{
				eventSource.NavigateError -= eventHandler;
			}
		}
		private event NavigateErrorEventHandler _NavigateErrorEvent;
		private static int _NavigateErrorEventSubscriptions = 0;

		/// <summary>
		/// Same add and remove scheme as the events above.
		/// </summary>
		internal event NavigateErrorEventHandler NavigateError
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += NavigateErrorEvent_OnUpdateEventSubscription;

				// add subscription registration
				_NavigateErrorEvent += value;
				// add eventhandler registration
				sapWebBrowserCtrl.NavigateError += sapWebBrowserCtrl_NavigateError;

				// increment eventhandler subscription
				++_NavigateErrorEventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= NavigateErrorEvent_OnUpdateEventSubscription;

				// remove subscription registration
				_NavigateErrorEvent -= value;
				// remove eventhandler registration
				sapWebBrowserCtrl.NavigateError -= sapWebBrowserCtrl_NavigateError;

				// decrement eventhandler subscription
				--_NavigateErrorEventSubscriptions;
			}
		}
		/// <summary>
		/// The footprint records the status code twice, as an HttpStatusCode name and as a number,
		/// together with the URL.
		/// </summary>
		private void sapWebBrowserCtrl_NavigateError(object sender, navigateErrorEventArgs e)
		{
			using (new Footprint<Ambits.Browser>(null, "StatusCode=", (System.Net.HttpStatusCode)(e != null ? (System.Net.HttpStatusCode)e.StatusCode : 0), "(", (int)e.StatusCode, "), URL=", e.Url)) 
			{
				if (_NavigateErrorEvent != null)
				{
					_NavigateErrorEvent(this, e);
				}
			}
		}
		#endregion NavigateError event

		#region DocumentComplete event
		/// <summary>
		/// Same rewire pattern as above, for DocumentComplete.
		/// </summary>
		private void DocumentCompleteEvent_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _DocumentCompleteEventSubscriptions; ++i)
			{
				oldCtrl.DocumentComplete -= sapWebBrowserCtrl_DocumentComplete;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _DocumentCompleteEventSubscriptions; ++i)
			{
				newCtrl.DocumentComplete += sapWebBrowserCtrl_DocumentComplete;
			}
		}

		public delegate void DocumentCompleteEventHandler(SapBrowser sender, documentCompleteEventArgs e);
		public class DocumentCompleteRegistrar : RegisterCommand<SapBrowser, DocumentCompleteEventHandler>
		{
			public DocumentCompleteRegistrar(SapBrowser browser, DocumentCompleteEventHandler handler) : base(browser, handler) { }
			protected override void Register(SapBrowser eventSource, DocumentCompleteEventHandler eventHandler)
			{
				eventSource.DocumentComplete += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, DocumentCompleteEventHandler eventHandler)
			{
				eventSource.DocumentComplete -= eventHandler;
			}
		}
		private event DocumentCompleteEventHandler _DocumentCompleteEvent;
		private static int _DocumentCompleteEventSubscriptions = 0;

		/// <summary>
		/// Same add and remove scheme as the events above; the internal handler that applies the
		/// default zoom and text size is attached separately.
		/// </summary>
		internal event DocumentCompleteEventHandler DocumentComplete
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += DocumentCompleteEvent_OnUpdateEventSubscription;

				// add subscription registration
				_DocumentCompleteEvent += value;
				// add eventhandler registration
				sapWebBrowserCtrl.DocumentComplete += sapWebBrowserCtrl_DocumentComplete;

				// increment eventhandler subscription
				++_DocumentCompleteEventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= DocumentCompleteEvent_OnUpdateEventSubscription;

				// remove subscription registration
				_DocumentCompleteEvent -= value;
				// remove eventhandler registration
				sapWebBrowserCtrl.DocumentComplete -= sapWebBrowserCtrl_DocumentComplete;

				// decrement eventhandler subscription
				--_DocumentCompleteEventSubscriptions;
			}
		}

		/// <summary>
		/// Subscriber calls are wrapped in a footprint that records the document URL.
		/// </summary>
		private void sapWebBrowserCtrl_DocumentComplete(object sender, documentCompleteEventArgs e)
		{
			using (new Footprint<Ambits.Browser>(null, "url=", e.Url))
			{
				if (_DocumentCompleteEvent != null)
				{
					_DocumentCompleteEvent(this, e);
				}
			}
		}
		#endregion DocumentComplete event

		#region OnScriptError event
		/// <summary>
		/// Same rewire pattern as above, for the script error event.
		/// </summary>
		private void OnScriptErrorEvent_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _OnScriptErrorEventSubscriptions; ++i)
			{
				oldCtrl.OnScriptError -= sapWebBrowserCtrl_OnScriptError;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _OnScriptErrorEventSubscriptions; ++i)
			{
				newCtrl.OnScriptError += sapWebBrowserCtrl_OnScriptError;
			}
		}
		public delegate void OnScriptErrorEventHandler(SapBrowser sender, onScriptErrorEventArgs e);
		internal class OnScriptErrorRegistrar : RegisterCommand<SapBrowser, OnScriptErrorEventHandler>
		{
			internal OnScriptErrorRegistrar(SapBrowser browser, OnScriptErrorEventHandler handler) : base(browser, handler) { }
			protected override void Register(SapBrowser eventSource, OnScriptErrorEventHandler eventHandler)
			{
				eventSource.OnScriptError += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, OnScriptErrorEventHandler eventHandler)
			{
				eventSource.OnScriptError -= eventHandler;
			}
		}
		private event OnScriptErrorEventHandler _OnScriptErrorEvent;
		private static int _OnScriptErrorEventSubscriptions = 0;

		/// <summary>
		/// Same add and remove scheme as the events above. The control suppresses script errors by
		/// default because of InitBrowser.
		/// </summary>
		internal event OnScriptErrorEventHandler OnScriptError
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += OnScriptErrorEvent_OnUpdateEventSubscription;

				// add subscription registration
				_OnScriptErrorEvent += value;
				// add eventhandler registration
				sapWebBrowserCtrl.OnScriptError += sapWebBrowserCtrl_OnScriptError;

				// increment eventhandler subscription
				++_OnScriptErrorEventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= OnScriptErrorEvent_OnUpdateEventSubscription;

				// remove subscription registration
				_OnScriptErrorEvent -= value;
				// remove eventhandler registration
				sapWebBrowserCtrl.OnScriptError -= sapWebBrowserCtrl_OnScriptError;

				// decrement eventhandler subscription
				--_OnScriptErrorEventSubscriptions;
			}
		}
		/// <summary>
		/// Forwards the event arguments unchanged with this SapBrowser as sender.
		/// </summary>
		private void sapWebBrowserCtrl_OnScriptError(object sender, onScriptErrorEventArgs e)
		{
			if (_OnScriptErrorEvent != null)
			{
				_OnScriptErrorEvent(this, e);
			}
		}
		#endregion OnScriptError event

		#region OnUserRefresh event
		/// <summary>
		/// Same rewire pattern as above, for the user-refresh event.
		/// </summary>
		private void OnUserRefreshEvent_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _OnUserRefreshEventSubscriptions; ++i)
			{
				oldCtrl.OnUserRefresh -= sapWebBrowserCtrl_OnUserRefresh;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _OnUserRefreshEventSubscriptions; ++i)
			{
				newCtrl.OnUserRefresh += sapWebBrowserCtrl_OnUserRefresh;
			}
		}
		public delegate void OnUserRefreshEventHandler(SapBrowser sender, EventArgs e);
		internal class OnUserRefreshRegistrar : RegisterCommand<SapBrowser, OnUserRefreshEventHandler>
		{
			internal OnUserRefreshRegistrar(SapBrowser browser, OnUserRefreshEventHandler handler) : base(browser, handler) { }
			protected override void Register(SapBrowser eventSource, OnUserRefreshEventHandler eventHandler)
			{
				eventSource.OnUserRefresh += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, OnUserRefreshEventHandler eventHandler)
			{
				eventSource.OnUserRefresh -= eventHandler;
			}
		}
		private event OnUserRefreshEventHandler _OnUserRefreshEvent;
		private static int _OnUserRefreshEventSubscriptions = 0;

		/// <summary>
		/// Same add and remove scheme as the events above.
		/// </summary>
		internal event OnUserRefreshEventHandler OnUserRefresh
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += OnUserRefreshEvent_OnUpdateEventSubscription;

				// add subscription registration
				_OnUserRefreshEvent += value;
				// add eventhandler registration
				sapWebBrowserCtrl.OnUserRefresh += sapWebBrowserCtrl_OnUserRefresh;

				// increment eventhandler subscription
				++_OnUserRefreshEventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= OnUserRefreshEvent_OnUpdateEventSubscription;

				// remove subscription registration
				_OnUserRefreshEvent -= value;
				// remove eventhandler registration
				sapWebBrowserCtrl.OnUserRefresh -= sapWebBrowserCtrl_OnUserRefresh;

				// decrement eventhandler subscription
				--_OnUserRefreshEventSubscriptions;
			}
		}
		/// <summary>
		/// Forwards the event with this SapBrowser as sender.
		/// </summary>
		private void sapWebBrowserCtrl_OnUserRefresh(object sender, EventArgs e)
		{
			if (_OnUserRefreshEvent != null)
			{
				_OnUserRefreshEvent(this, e);
			}
		}
		#endregion OnUserRefresh event

		#region OnUserNewWindow event
		/// <summary>
		/// Same rewire pattern as above, for the user-new-window event.
		/// </summary>
		private void OnUserNewWindowEvent_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _OnUserNewWindowEventSubscriptions; ++i)
			{
				oldCtrl.OnUserNewWindow -= sapWebBrowserCtrl_OnUserNewWindow;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _OnUserNewWindowEventSubscriptions; ++i)
			{
				newCtrl.OnUserNewWindow += sapWebBrowserCtrl_OnUserNewWindow;
			}
		}
		public delegate void OnUserNewWindowEventHandler(SapBrowser sender, EventArgs e);
		internal class OnUserNewWindowRegistrar : RegisterCommand<SapBrowser, OnUserNewWindowEventHandler>
		{
			internal OnUserNewWindowRegistrar(SapBrowser browser, OnUserNewWindowEventHandler handler) : base(browser, handler) { }
			protected override void Register(SapBrowser eventSource, OnUserNewWindowEventHandler eventHandler)
			{
				eventSource.OnUserNewWindow += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, OnUserNewWindowEventHandler eventHandler)
			{
				eventSource.OnUserNewWindow -= eventHandler;
			}
		}
		private event OnUserNewWindowEventHandler _OnUserNewWindowEvent;
		private static int _OnUserNewWindowEventSubscriptions = 0;

		/// <summary>
		/// Same add and remove scheme as the events above.
		/// </summary>
		internal event OnUserNewWindowEventHandler OnUserNewWindow
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += OnUserNewWindowEvent_OnUpdateEventSubscription;

				// add subscription registration
				_OnUserNewWindowEvent += value;
				// add eventhandler registration
				sapWebBrowserCtrl.OnUserNewWindow += sapWebBrowserCtrl_OnUserNewWindow;

				// increment eventhandler subscription
				++_OnUserNewWindowEventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= OnUserNewWindowEvent_OnUpdateEventSubscription;

				// remove subscription registration
				_OnUserNewWindowEvent -= value;
				// remove eventhandler registration
				sapWebBrowserCtrl.OnUserNewWindow -= sapWebBrowserCtrl_OnUserNewWindow;

				// decrement eventhandler subscription
				--_OnUserNewWindowEventSubscriptions;
			}
		}
		/// <summary>
		/// Forwards the event with this SapBrowser as sender.
		/// </summary>
		private void sapWebBrowserCtrl_OnUserNewWindow(object sender, EventArgs e)
		{
			if (_OnUserNewWindowEvent != null)
			{
				_OnUserNewWindowEvent(this, e);
			}
		}
		#endregion OnUserNewWindow event

		#region OnUserZoomChanged event
		/// <summary>
		/// Same rewire pattern as above, for the user zoom change event.
		/// </summary>
		private void OnUserZoomChangedEvent_OnUpdateEventSubscription(IWebBrowserCtrl oldCtrl, IWebBrowserCtrl newCtrl)
		{
			// remove eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the OLD control
			for (int i = 0; i < _OnUserZoomChangedEventSubscriptions; ++i)
			{
				oldCtrl.OnUserZoomChanged -= sapWebBrowserCtrl_OnUserZoomChanged;
			}
			// add eventhandler registration AS LONG AS AT LEAST ONE SUBSCRIPTION EXISTS on the NEW control
			for (int i = 0; i < _OnUserZoomChangedEventSubscriptions; ++i)
			{
				newCtrl.OnUserZoomChanged += sapWebBrowserCtrl_OnUserZoomChanged;
			}
		}
		public delegate void OnUserZoomChangedEventHandler(SapBrowser sender, EventArgs e);
		internal class OnUserZoomChangedRegistrar : RegisterCommand<SapBrowser, OnUserZoomChangedEventHandler>
		{
			internal OnUserZoomChangedRegistrar(SapBrowser browser, OnUserZoomChangedEventHandler handler) : base(browser, handler) { }
			protected override void Register(SapBrowser eventSource, OnUserZoomChangedEventHandler eventHandler)
			{
				eventSource.OnUserZoomChanged += eventHandler;
			}
			protected override void Unregister(SapBrowser eventSource, OnUserZoomChangedEventHandler eventHandler)
			{
				eventSource.OnUserZoomChanged -= eventHandler;
			}
		}
		private event OnUserZoomChangedEventHandler _OnUserZoomChangedEvent;
		private static int _OnUserZoomChangedEventSubscriptions = 0;

		/// <summary>
		/// Same add and remove scheme as the events above.
		/// </summary>
		internal event OnUserZoomChangedEventHandler OnUserZoomChanged
		{
			add
			{
				// add invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription += OnUserZoomChangedEvent_OnUpdateEventSubscription;

				// add subscription registration
				_OnUserZoomChangedEvent += value;
				// add eventhandler registration
				sapWebBrowserCtrl.OnUserZoomChanged += sapWebBrowserCtrl_OnUserZoomChanged;

				// increment eventhandler subscription
				++_OnUserZoomChangedEventSubscriptions;
			}
			remove
			{
				// remove invariance of eventhandler registration per subscriber
				OnUpdateEventSubscription -= OnUserZoomChangedEvent_OnUpdateEventSubscription;

				// remove subscription registration
				_OnUserZoomChangedEvent -= value;
				// remove eventhandler registration
				sapWebBrowserCtrl.OnUserZoomChanged -= sapWebBrowserCtrl_OnUserZoomChanged;

				// decrement eventhandler subscription
				--_OnUserZoomChangedEventSubscriptions;
			}
		}
		/// <summary>
		/// Forwards the event with this SapBrowser as sender; the internal zoom handler is attached
		/// separately in RegisterEventHandler.
		/// </summary>
		private void sapWebBrowserCtrl_OnUserZoomChanged(object sender, EventArgs e)
		{
			if (_OnUserZoomChangedEvent != null)
			{
				_OnUserZoomChangedEvent(this, e);
			}
		}
		#endregion OnUserZoomChanged event
		#endregion eventhandler interfaces


		#region internal eventhandler

		internal delegate string GetCookiesForUrlHandler(string url);

		internal event GetCookiesForUrlHandler GetCookiesForUrlEvent;

		/// <summary>
		/// Keeps _state in step with navigations started inside the browser, including ones this
		/// class did not start.
		/// </summary>
		private void Internal_sapWebBrowserCtrl_BeforeNavigate2(object sender, beforeNavigate2EventArgs e)
		{
			_state.OnBeforeNavigate2();
		}

		/// <summary>
		/// Records a failed navigation in _state.
		/// </summary>
		private void Internal_sapWebBrowserCtrl_NavigateError(object sender, navigateErrorEventArgs e)
		{
			_state.OnNavigateError();
		}

		/// <summary>
		/// Records a completed navigation in _state, which can end a pending first request.
		/// </summary>
		private void Internal_sapWebBrowserCtrl_NavigateComplete2(object sender, navigateComplete2EventArgs e)
		{
			_state.OnNavigateComplete2();
		}
        /// <summary>
        /// One-shot handler: it detaches itself first, so each attachment made by NavigateOrQueue
        /// drains the queue only once. If several were attached, each later NavigateComplete2
        /// removes one of them.
        /// </summary>
        private void sapWebBrowserCtrl_NavigateComplete2_ProcessQueue(object sender, navigateComplete2EventArgs e) {
            this.sapWebBrowserCtrl.NavigateComplete2 -= sapWebBrowserCtrl_NavigateComplete2_ProcessQueue;
            using (new Footprint()) {
                TryProcessNavigationQueue();
            }
        }

		/// <summary>
		/// The state is updated first; then the static default zoom and text size are applied while
		/// the startup flags show that nothing has been applied yet.
		/// </summary>
		private void Internal_sapWebBrowserCtrl_DocumentComplete(object sender, documentCompleteEventArgs e)
		{
			_state.OnDocumentComplete();
			if (!_isZoomSetAtStartUp)
				BrowserZoom = _defaultZoomValue;
			if (!_isTextSizeSetAtStartUp)
				SetTextSize(_textSizeValue);
		}

        private void Internal_sapWebBrowserCtrl_ZoomChanged(object sender, onUserZoomChangedEventArgs e) {
            double preConfigCanvasZoomStep = (double)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.UI_BROWSERZOOM_PRE);
            int newZoom = sapWebBrowserCtrl.OpticalZoom;
        }

        /// <summary>
        /// Returns without wiring anything while there is no control; it attaches the state
        /// handlers, the zoom and key handlers, and the optional tracing.
        /// </summary>
        private void RegisterEventHandler() {
            if (this.sapWebBrowserCtrl == null) {
                return;
            }

			{
                this.sapWebBrowserCtrl.BeforeNavigate2 += Internal_sapWebBrowserCtrl_BeforeNavigate2;
                this.sapWebBrowserCtrl.NavigateError += Internal_sapWebBrowserCtrl_NavigateError;
                this.sapWebBrowserCtrl.NavigateComplete2 += Internal_sapWebBrowserCtrl_NavigateComplete2;
                this.sapWebBrowserCtrl.DocumentComplete += Internal_sapWebBrowserCtrl_DocumentComplete;
                this.sapWebBrowserCtrl.OnUserZoomChanged += Internal_sapWebBrowserCtrl_ZoomChanged;
                this.sapWebBrowserCtrl.Ctrl.PreviewKeyDown += sapWebBrowserCtrl_PreviewKeyDown;
                HookEventsForTracing();
            }
        }

        /// <summary>
        /// Mirror of RegisterEventHandler; it has to see the same control instance to detach what
        /// was attached.
        /// </summary>
        private void UnregisterEventHandler() {
            if (this.sapWebBrowserCtrl == null) {
                return;
            }

			{
                this.sapWebBrowserCtrl.BeforeNavigate2 -= Internal_sapWebBrowserCtrl_BeforeNavigate2;
                this.sapWebBrowserCtrl.NavigateError -= Internal_sapWebBrowserCtrl_NavigateError;
                this.sapWebBrowserCtrl.NavigateComplete2 -= Internal_sapWebBrowserCtrl_NavigateComplete2;
                this.sapWebBrowserCtrl.DocumentComplete -= Internal_sapWebBrowserCtrl_DocumentComplete;
                this.sapWebBrowserCtrl.OnUserZoomChanged -= Internal_sapWebBrowserCtrl_ZoomChanged;
                this.sapWebBrowserCtrl.Ctrl.PreviewKeyDown -= sapWebBrowserCtrl_PreviewKeyDown;
                UnHookEventsForTracing();
            }
        }

		private static void sapWebBrowserCtrl_PreviewKeyDown(object sender, PreviewKeyDownEventArgs e)
		{
			
		}

		#endregion internal eventhandler

		#region navigation

		/// <summary>
		/// An empty logoff URL is ignored. The queue is searched from the newest item backwards for
		/// the start URL.
		/// </summary>
		private void NavigateOrQueueLogoffUrl(string logoffUrl, string correspondingStartUrl)
		{
			if (!logoffUrl.IsSet())
			{
				return;
			}
			// if the corresponding start URL is still queued, neither the start nor the logoff URL is needed
			for (int i = _navQueue.Count - 1; i >= 0; --i)
			{
				NavItem queuedItem = _navQueue[i];
				// Matching is by exact string equality with the item's Url, so a start URL that
				// was changed before it was queued will not match.
				if (queuedItem._Data.Url == correspondingStartUrl)
				{
					Log.Warn("Ignore logoff URL and skipping start URL from navQueue[", i, "]: ", correspondingStartUrl);
					// The start URL was never loaded, so no session exists to log off from: the
					// start item is dropped and the logoff is not sent.
					_navQueue.Remove(queuedItem);
					return;
				}
			}
			// Otherwise the logoff goes through the same queue rules as any navigation, as a
			// LogoffUrlData item.
			NavigateOrQueue(new LogoffUrlData(logoffUrl));
		}

		/// <summary>
		/// A null request is ignored. Requests either run immediately or join the queue behind
		/// earlier items, so their order is kept.
		/// </summary>
		private void NavigateOrQueue(NavigateDataBase data)
		{
			if (data == null)
			{
				return;
			}
			using (new Footprint())
			{
				// This check also clears a logoff timestamp that is older than five seconds.
				bool mustQueue = CheckWaitingForUserLogoff();
				// While the first request is pending, the new request is always queued, and a
				// one-shot NavigateComplete2 handler will drain the queue later.
				if (_state.FirstRequestPending)
				{
					Log.Debug("NavigateOrQueue: previous navigation has pending 1st request: ", _state);
					mustQueue = true;
					this.sapWebBrowserCtrl.NavigateComplete2 += sapWebBrowserCtrl_NavigateComplete2_ProcessQueue;
				}
				else if (_state.NavigationStartedBeforeRequest)
				{
					// A navigation that has started but not yet sent its request is stopped so
					// that the new one replaces it.
					Stop();
					Log.Debug("NavigateOrQueue: stopped previous request");
				}

				// A non-empty queue forces queuing even when nothing blocks, so a new request
				// never overtakes older ones.
				if (mustQueue || _navQueue.Count > 0)
				{
					_navQueue.Add(new NavItem(data, NavItem.Category.Optional));
					Log.Debug("NavigateOrQueue: added to queue: navQueue[" + (_navQueue.Count - 1) + "]= ", data);
					// Called right away, unless a first request is pending, in case nothing blocks
					// any more. CheckWaitingForUserLogoff may have just cleared an expired logoff.
					if (!_state.FirstRequestPending)
					{
						TryProcessNavigationQueue();
					}
				}
				else
				{
					// The fast path runs only with an empty queue and no pending logoff or first
					// request.
					DoExecuteNavigation(data);
				}
			}
		}

		/// <summary>
		/// Validates and normalises the URL, moves an overlong query into a POST body, then
		/// dispatches on the request type; the four request classes are siblings, so the order of
		/// the type checks does not matter.
		/// </summary>
		private void DoExecuteNavigation(NavigateDataBase data)
		{
			using (new Footprint("Executing ", data))
			{
				if (data == null)
				{
					Log.Error("Unexpected parameter data==null");
					return;
				}
				if (this.sapWebBrowserCtrl == null)
				{
					Log.Error("Unexpected sapWebBrowserCtrl==null");
					return;
				}

				string url = data.Url;
				try
				{
					// Only checks that the URL parses. A null URL also throws here and so takes
					// the invalid-URL path.
					new Uri(url, UriKind.RelativeOrAbsolute);
				}
				catch
				{
					string okText = Translation.Get(NwbcTextID.SH_OK_BUTTON);
					string title = Translation.Get(NwbcTextID.SH_INVALID_URL_TITLE);
					string message = Translation.Get(NwbcTextID.SH_INVALID_URL_MSG, url);
					MessageDialog.Show(new MessageDialog.Form(title, message, MessageDialogCanvas.Icon.Information, okText, new string[] { okText }));
					// After the dialog, navigation continues to about:blank instead of the invalid
					// URL.
					url = "about:blank";
				}

				// File URLs are unescaped by BrowserHelper, and sap-nwbc URLs are passed as they
				// are; every other URL is re-encoded, and the encoded form is used only if it
				// differs.
				if (!BrowserHelper.UnescapeFileUrl(ref url) && !url.StartsWith("sap-nwbc://"))
				{
					string encodedUrl = url;
					BrowserHelper.EncodeAbsoluteUrl(ref encodedUrl);
					if (encodedUrl != url)
					{
						Log.Debug("URL seems not correct encoded: old= ", url, ", new= ", encodedUrl);
						url = encodedUrl;
					}
				}

				// May replace both data and url when the URL has 2048 characters or more.
				data = FixMaxUrlLength(data, ref url);

				if (data is Navigate0Data)
				{
					_state.OnNavigationStarted(url);
					// Simple navigation uses the processed url string.
					this.sapWebBrowserCtrl.Navigate(url);
				}
				else if (data is NavigateData)
				{
					NavigateData navData = data as NavigateData;
					_state.OnNavigationStarted(url);
					Object headers = navData._Headers;
					Object postData = navData.PostData;
					Object targetFrame = navData._TargetFrame;
					// The flags are passed by ref straight from the data object, so any change the
					// control makes to them stays on navData.
					this.sapWebBrowserCtrl.Navigate(url, ref navData._Flags, ref targetFrame, ref postData, ref headers);
				}
				else if (data is Navigate2Data)
				{
					Navigate2Data nav2Data = data as Navigate2Data;
					_state.OnNavigationStarted(url);
					Object headers = nav2Data._Headers;
					Object postData = nav2Data.PostData;
					// Navigate2 receives the _URL object from the data object, not the local url
					// string.
					this.sapWebBrowserCtrl.Navigate2(ref nav2Data._URL, ref nav2Data._Flags, ref nav2Data._TargetFrame, ref postData, ref headers);
				}
				else if (data is LogoffUrlData)
				{
					// Logoff URLs are sent as a separate HTTP request, not loaded in the browser,
					// and they do not update _state.
					InternalSendLogoffUrl(url, false);
				}
				else
				{
					Log.Error("Unexpected NavigateDataBase type");
				}
			}
		}

		/// <summary>
		/// converts a GET request whose URL exceeds 2k into a POST request carrying the query as form data
		/// </summary>
		private static NavigateDataBase FixMaxUrlLength(NavigateDataBase data, ref string url)
		{
			if (url.Length < 2048)
			{
				return data;
			}
			Log.Debug("Convert GET with url > 2k to POST request");

			if (data is Navigate0Data)
			{
				Uri uri = new Uri(url);
				string baseUrl = uri.AbsoluteUri;
				// Everything from the first '?' of the absolute URI onwards is cut off to form the
				// base URL.
				int queryStart = baseUrl.IndexOf('?');
				if (queryStart >= 0)
				{
					baseUrl = baseUrl.Substring(0, queryStart);
				}
				UrlQueryString query = new UrlQueryString(uri.Query);
				Postbody postbody = new Postbody(query);
				string headers = "Content-Type: application/x-www-form-urlencoded" + Environment.NewLine;
				url = baseUrl;
				data = new NavigateData(baseUrl, null, null, postbody, headers);
			}
			else if (data is NavigateData)
			{
				NavigateData navData = data as NavigateData;
				Uri uri = new Uri(url);
				string baseUrl = uri.AbsoluteUri;
				int queryStart = baseUrl.IndexOf('?');
				if (queryStart >= 0)
				{
					baseUrl = baseUrl.Substring(0, queryStart);
				}
				Postbody postbody = navData._Postdata;
				UrlQueryString query = new UrlQueryString(uri.Query);
				// An existing body is kept, and the query is appended to it instead of replacing
				// it.
				if (!postbody.IsSet())
				{
					postbody = new Postbody(query);
				}
				else
				{
					postbody.Append(query);
				}
				string headers = navData._Headers;
				// The Content-Type line is added only when the headers do not already mention
				// form-urlencoded.
				if (headers == null || !headers.Contains("application/x-www-form-urlencoded"))
				{
					headers = (headers ?? "") + "Content-Type: application/x-www-form-urlencoded" + Environment.NewLine;
				}
				url = baseUrl;
				data = new NavigateData(baseUrl, navData._Flags, navData._TargetFrame, postbody, headers);
			}
			else if (data is Navigate2Data)
			{
				Navigate2Data nav2Data = data as Navigate2Data;
				Uri uri = new Uri(url);
				string baseUrl = uri.AbsoluteUri;
				int queryStart = baseUrl.IndexOf('?');
				if (queryStart >= 0)
				{
					baseUrl = baseUrl.Substring(0, queryStart);
				}
				byte[] postBytes = nav2Data.PostData;
				Postbody postbody = null;
				// A raw byte body is decoded as UTF-8 so that the query can be appended to it as
				// form data.
				if (postBytes != null && postBytes.Length > 0)
				{
					postbody = new Postbody(System.Text.Encoding.UTF8.GetString(postBytes));
				}
				UrlQueryString query = new UrlQueryString(uri.Query);
				if (!postbody.IsSet())
				{
					postbody = new Postbody(query);
				}
				else
				{
					postbody.Append(query);
				}
				string headers = nav2Data._Headers;
				if (headers == null || !headers.Contains("application/x-www-form-urlencoded"))
				{
					headers = (headers ?? "") + "Content-Type: application/x-www-form-urlencoded" + Environment.NewLine;
				}
				url = baseUrl;
				// The (object) cast selects the constructor that keeps the Postbody as it is, so
				// PostData later converts it back into bytes.
				data = new Navigate2Data(baseUrl, nav2Data._Flags, nav2Data._TargetFrame, (object)postbody, headers);
			}
			else
			{
				// Any other type, such as a LogoffUrlData with a long URL, is only logged and
				// returned unchanged.
				Log.Error("Unexpected type of nav data with overlong URL: ", data);
			}
			return data;
		}

		/// <summary>
		/// Runs at most one item per call and does nothing while a logoff response is awaited;
		/// later items run on later calls, for example from the logoff response handler.
		/// </summary>
		private void TryProcessNavigationQueue()
		{
			if (_navQueue.Count == 0)
			{
				return;
			}
			using (new Footprint())
			{
				if (CheckWaitingForUserLogoff())
				{
					Log.Debug("USR_LOGOFF is pending => do not execute navQueue items");
					return;
				}

				// only the last queued navigation is executed, logoff URLs are never skipped
				NavItem item;
				// Example: queue [N1, N2, L, N3]. N1 is followed by N2, so N1 is skipped; N2 is
				// followed by the logoff L, so N2 runs and [L, N3] remain. Logoff items never get
				// skipped.
				while (true)
				{
					item = _navQueue[0];
					_navQueue.RemoveAt(0);
					if (item._Data is LogoffUrlData)
					{
						Log.Debug("Execute USR_LOGOFF navQueue[0]: ", item._Data.Url);
						break;
					}
					if (_navQueue.Count <= 0)
					{
						Log.Debug("Execute navQueue[0]: ", item._Data.Url);
						break;
					}
					if (_navQueue[0]._Data is LogoffUrlData)
					{
						Log.Debug("Execute navQueue[0]: ", item._Data.Url);
						break;
					}
					Log.Debug("Skipping navQueue[0]: ", item._Data.Url);
				}
				// Running a logoff item sets the logoff timestamp again, so the remaining items
				// wait for its response.
				DoExecuteNavigation(item._Data);
			}
		}

		/// <summary>
		/// Has a side effect: once five seconds have passed it gives up waiting and clears the
		/// timestamp. Example: a logoff fired 3 s ago returns true; one fired 6 s ago is logged,
		/// cleared, and returns false.
		/// </summary>
		private bool CheckWaitingForUserLogoff()
		{
			if (_lastLogoffReqTime == DateTime.MinValue)
			{
				return false;
			}
			TimeSpan elapsed = DateTime.Now - _lastLogoffReqTime;
			if (elapsed.TotalSeconds < 5)
			{
				Log.Debug("still waiting for USR_LOGOFF (", (int)elapsed.TotalSeconds, "s)");
				return true;
			}
			Log.Error("Stopped waiting for USR_LOGOFF after 5s");
			_lastLogoffReqTime = DateTime.MinValue;
			return false;
		}

		/// <summary>
		/// All public navigation overloads only wrap their arguments and go through
		/// NavigateOrQueue.
		/// </summary>
		public void Navigate(string url, object flags, string targetFrame, Postbody postdata, string headers)
		{
			NavigateData navData = new NavigateData(url, flags, targetFrame, postdata, headers);
			NavigateOrQueue(navData);
		}

		/// <summary>
		/// The plain URL form becomes a Navigate0Data and is converted to a POST if the URL is 2048
		/// characters or longer.
		/// </summary>
		internal void Navigate(string url)
		{
			Navigate0Data navData = new Navigate0Data(url);
			NavigateOrQueue(navData);
		}

		/// <summary>
		/// The (object) cast selects the Navigate2Data constructor that keeps the Postbody instead
		/// of the one that encodes a string.
		/// </summary>
		public void Navigate2(object url, object flags, object targetFrame, Postbody postdata, string headers)
		{
			Navigate2Data navData = new Navigate2Data(url, flags, targetFrame, (object)postdata, headers);
			NavigateOrQueue(navData);
		}

		/// <summary>
		/// Stops the control and tells _state so that the next request is not treated as
		/// overlapping.
		/// </summary>
		private void Stop()
		{
			this.sapWebBrowserCtrl.Stop();
			_state.OnNavigationStopped();
		}

		#endregion navigation

		#region scripting and document

		/// <summary>
		/// Requires a control. The console of a WindowExternalAbstract is handed to the control as
		/// well, and the object is remembered for RecreateActiveXControl.
		/// </summary>
		public void SetExternal(object winExt)
		{
			using (new Footprint<Ambits.Browser>(null, "value=", winExt))
			{
				WindowExternalAbstract windowExternal = winExt as WindowExternalAbstract;
				if (windowExternal != null)
				{
					this.sapWebBrowserCtrl.Console = windowExternal.console;
				}
				_currentExternalObj = winExt;
				this.sapWebBrowserCtrl.SetExternal(winExt);
			}
		}

		internal void ExecScript(string script)
		{
			using (new Footprint(null, "script=\r\n", script))
			{
				// Scripts are dropped, with a warning, while the session's first request is
				// pending; a script that throws is only logged.
				if (_state.FirstRequestPending)
				{
					Log.Warn("skipped JS as current sessions 1st request is pending: ", _state);
					return;
				}
				try
				{
					this.sapWebBrowserCtrl.ExecScript(script);
				}
				catch (Exception ex)
				{
					Log.LogException(ex, "Failed to execute script");
				}
			}
		}

		/// <summary>
		/// Picks one of three paths: reflection on callbackObj, InvokeScript in the page when only
		/// a method name is given, or running args[0] as script when there is neither object nor
		/// method and exactly one argument. Every exception is logged, and null is returned.
		/// </summary>
		public object ExecScript(object callbackObj, string callbackMethod, object[] args)
		{
			using (new Footprint<Ambits.Browser>("ExecScript", "callbackObj=", callbackObj, " callbackMethod=", callbackMethod))
			{
				object result = null;
				try
				{
					if (callbackObj != null)
					{
						Log.Debug("ExecScript: InvokeMember with callbackObj and callbackMethod");
						Type callbackType = callbackObj.GetType();
						// Invokes the named method through reflection; a missing method throws and
						// ends in the outer catch.
						result = callbackType.InvokeMember(callbackMethod, System.Reflection.BindingFlags.InvokeMethod, null, callbackObj, args);
					}
					if (callbackObj == null && !string.IsNullOrEmpty(callbackMethod))
					{
						Log.Debug("ExecScript: InvokeScript with callbackMethod to DOM in native browser");
						result = this.sapWebBrowserCtrl.InvokeScript(callbackMethod, args);
					}
					// This path returns null even when the script runs; a null args array throws
					// here and is caught by the outer handler.
					if (callbackObj == null && string.IsNullOrEmpty(callbackMethod) && args.Length == 1)
					{
						Log.Debug("ExecScript: Try to execute script given in args[] = ", args[0]);
						try
						{
							object scriptArg = args[0];
							if (scriptArg is string)
							{
								string script = scriptArg as string;
								if (!string.IsNullOrEmpty(script))
								{
									this.sapWebBrowserCtrl.ExecScript(script);
								}
							}
						}
						catch (Exception ex)
						{
							Log.Warn("SapBrowser: ExecScript throws exception in injected script. Cannot handled by NWBC.", ex.Message);
						}
					}
				}
				catch (Exception ex)
				{
					Log.Error("ExecScript exception in SapBrowser: ", ex.Message);
				}
				return result;
			}
		}

		/// <summary>
		/// Pass-through methods; each requires a control to exist.
		/// </summary>
		public void Refresh2()
		{
			this.sapWebBrowserCtrl.Refresh();
		}

		public string GetDocumentText()
		{
			return this.sapWebBrowserCtrl.GetDocumentText();
		}

		public void GetScrollSize(out int scrollWidth, out int scrollHeight)
		{
			this.sapWebBrowserCtrl.GetScrollSize(out scrollWidth, out scrollHeight);
		}

		/// <summary>
		/// Null-safe in both directions: it returns null and ignores writes while no control
		/// exists.
		/// </summary>
		public System.Array ExtraHeaders
		{
			get
			{
				if (this.sapWebBrowserCtrl != null)
				{
					return this.sapWebBrowserCtrl.ExtraHeaders;
				}
				return null;
			}
			set
			{
				if (this.sapWebBrowserCtrl != null)
				{
					this.sapWebBrowserCtrl.ExtraHeaders = value;
				}
			}
		}

		/// <summary>
		/// Only the setter is overridden; it also colours the hosted control and requires one to
		/// exist.
		/// </summary>
		public override Color BackColor
		{
			set
			{
				base.BackColor = value;
				this.sapWebBrowserCtrl.Ctrl.BackColor = value;
			}
		}

		#endregion scripting and document

		#region private members

		/// <summary>
		/// Created with the instance and never replaced; RecreateActiveXControl only resets it.
		/// </summary>
		private readonly SAPWebBrowserState _state = new SAPWebBrowserState();
		/// <summary>
		/// Used as a FIFO: items are appended with Add and taken with RemoveAt(0).
		/// </summary>
		private readonly NavItemFifoQueue _navQueue = new NavItemFifoQueue();

		/// <summary>
		/// Pairs a request with a category; NavigateOrQueue always stores Optional.
		/// </summary>
		private struct NavItem
		{
			internal readonly NavigateDataBase _Data;
            private Category _category;
			internal enum Category { Must, Optional }

			internal NavItem(NavigateDataBase data, Category category)
			{
				_Data = data;
				_category = category;
			}
		}
		/// <summary>
		/// A plain List; the FIFO order comes only from how NavigateOrQueue and
		/// TryProcessNavigationQueue use it.
		/// </summary>
		private class NavItemFifoQueue : List<NavItem>
		{
			public NavItemFifoQueue() { }
		}

		/// <summary>
		/// Common base of the four request kinds; Url is used to match start URLs, for logging and
		/// for validation.
		/// </summary>
		private abstract class NavigateDataBase
		{
            protected NavigateDataBase() { }
            public abstract string Url { get; }
        }
        /// <summary>
        /// Marks a logoff request, which DoExecuteNavigation sends over HTTP instead of loading in
        /// the browser.
        /// </summary>
        private class LogoffUrlData : NavigateDataBase {
            private readonly string _url;
            internal LogoffUrlData(string url) {
                _url = url;
            }
            public override string ToString() {
                return "logoff URL: " + _url;
            }
            public override string Url {
                get {
                    return _url;
                }
            }
        }
        /// <summary>
        /// The simplest request, holding only a URL; it is converted into a NavigateData when the
        /// URL is too long.
        /// </summary>
        private class Navigate0Data : NavigateDataBase
        {
            private readonly string _url;

            internal Navigate0Data(string url)
            {
                _url = url;
            }
            public override string ToString()
            {
                return "nav URL: " + _url;
            }

            public override string Url
            {
                get { return _url; }
            }
        }
       
		/// <summary>
		/// A Navigate call with flags, target frame, form body and headers.
		/// </summary>
		private class NavigateData : NavigateDataBase
		{
            private readonly string _url;
			/// <summary>
			/// Not readonly, because it is passed by ref to the control's Navigate.
			/// </summary>
			internal Object _Flags;
			internal readonly string _TargetFrame;
			internal readonly Postbody _Postdata;
			internal readonly string _Headers;

			internal NavigateData(string url, object flags, string targetFrame, Postbody postdata, string headers)
			{
				_url = url;
				_Headers = headers;
				_Postdata = postdata;
				_TargetFrame = targetFrame;
				_Flags = flags;
			}

			public override string ToString()
			{
				return "nav URL: " + _url;
			}

			/// <summary>
			/// Null when there is no body or its query string is empty; otherwise the query string
			/// as UTF-8 bytes.
			/// </summary>
			public byte[] PostData { get {
				 if (!_Postdata.IsSet() || !_Postdata.AsStringQuery.IsSet()) {
				     return null;
				 }
				return System.Text.Encoding.UTF8.GetBytes(_Postdata.AsStringQuery);
			}}
            public override string Url {
                get { return _url; }
            }
        }
		/// <summary>
		/// A Navigate2 call; its URL, flags and target frame are kept as objects and passed by ref
		/// to the control.
		/// </summary>
		private class Navigate2Data : NavigateDataBase
		{
			internal Object _URL;
			internal Object _Flags;
			internal Object _TargetFrame;
			
			private readonly Object _postdataObj;
			internal readonly string _Headers;

            internal Navigate2Data(object url, object flags, object targetFrame, object postdata, string headers)
            {
				_URL =  url;
				_Headers = headers;
				_postdataObj = postdata;
				_TargetFrame = targetFrame;
				_Flags = flags;
			}
            /// <summary>
            /// Encodes a string body as UTF-8 bytes and chains to the object constructor.
            /// </summary>
            internal Navigate2Data(object url, object flags, object targetFrame, string postdata, string headers)
                : this(url, flags, targetFrame, System.Text.Encoding.UTF8.GetBytes(postdata), headers)
            {}
			
			public override string ToString(){return "nav URL: " + _URL;}
			/// <summary>
			/// A Postbody is converted to UTF-8 bytes, or to null when empty; any other stored
			/// object is cast to byte[], where null stays null and any other type throws.
			/// </summary>
			public byte[] PostData { get {
				Postbody postbody = _postdataObj as Postbody;
				if (postbody != null) {
					if (!postbody.IsSet() || !postbody.AsStringQuery.IsSet()) {
						return null;
					}
					return System.Text.Encoding.UTF8.GetBytes(postbody.AsStringQuery);
				}
				return (byte[])_postdataObj;
			}}
            /// <summary>
            /// Null when the stored URL object is not a string, which then sends
            /// DoExecuteNavigation down its invalid-URL path.
            /// </summary>
            public override string Url {
                get { return _URL as string; }
            }
        }
        #endregion private members

        /// <summary>
        /// Returns the control's script object, or null while no control exists.
        /// </summary>
        public object GetScriptObject() {
            if (sapWebBrowserCtrl != null) {
                return sapWebBrowserCtrl.GetScript();
            }
            return null;
        }
    }
}
