/*
 * Base WPF window for the shell's canvas windows. It keeps a static map of open windows keyed by
 * native handle, tracks the active and last used window, and shuts the application down about 500
 * ms after the map becomes empty and stays empty. Status start and finish notifications arrive
 * through UiStatusHandler, are routed by window id into a per-window stack, and drive a waiting
 * cursor, a version label and an idle event. A Win32 message hook handles focus loss, mouse
 * activation, the modal size/move loop and jump-list commands, and several overrides raise
 * RefreshShadow. Closing asks to confirm dirty canvas containers across every window being closed,
 * empties them and persists the bounds that RestoreWindowState later reapplies.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Effects;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.core.implementation.ui.controls;
using dramevel.nw.nwbc.core.implementation.ui.windows.CustomChrome;
using dramevel.nw.nwbc.logic.api;
using Forms = System.Windows.Forms;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.config;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.settings;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util.win32;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.core.implementation.FocusHandling;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.ScreenManager;
using dramevel.nw.nwbc.core.implementation.Sidepanel;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.runtime.implementation;
using System.Windows.Controls.Primitives;
using Native = dramevel.nw.nwbc.util.win32.Native;
using TaskBar = dramevel.nw.nwbc.util.win32.TaskBar;
using Canvas = dramevel.nw.nwbc.core.implementation.canvas.Canvas;
using dramevel.nw.nwbc.translation.api;
using System.Linq;

namespace dramevel.nw.nwbc.core.implementation.ui.windows
{
    public abstract class CanvasWindow : CustomChromeWindow, IScreenshotWindow
    {
        private static CanvasWindow __activeWindow = null;   // tracks active canvas window
        /// <summary>
        /// Set to true in OnActivated on the first activation of any canvas window in the process
        /// (guarded by the static isInitialSet), and read in OnContentRendered to close the splash
        /// screen.
        /// </summary>
        internal bool _isInitialCanvasWindow = false;        // how was the call for updating the canvas type info?
        private static CanvasWindow __lastUsedCanvasWindow = null;  // tracks canvas window that was last used (which might no longer be active at a certain point, e.g. when using an OS test window)
        private WaitingCursor _waitingCursor = null;         // waiting cursor of this window
        private WindowState? _pendingWindowState = null;

        internal HwndSource _hwndSource = null;              // the HwndSource of this window
        private NativeWindow _window = null;                 // the HWND of this window

        public static readonly DependencyProperty ContentLoadingFinishedProperty =
            DependencyProperty.RegisterAttached("ContentLoadingFinished", typeof(bool), typeof(CanvasWindow));

        private static readonly Dictionary<IntPtr, CanvasWindow> HWND_TO_AllOpenCanvasWindows = new Dictionary<IntPtr, CanvasWindow>();  // Mapping of all open CanvasWindows to their HWND's
        internal String _titleCopy;                          // preliminarily stored title (usually before window was created)
        /// <summary>
        /// Title lock: once a title has been applied with explicitly == true, later calls that pass
        /// explicitly == false are ignored until a call with null clears it or
        /// ResetExplicitlySetTitleLock is called.
        /// </summary>
        private Boolean _explicitlySetTitle = false;
        /// <summary>
        /// Placeholder title; applying it never changes the explicit-title lock either way.
        /// </summary>
        private const String UNTITLED = "Untitled";
        private IntPtr _HWND;                                // handle of this window

        private const int HWND_BOTTOM = 1;
        private const int HWND_TOPMOST = -1;
        private const int HWND_NOTOPMOST = -2;
        private const int HWND_TOP = 0;
        static int CS_DROPSHADOW = 0x00020000;
        static int GCL_STYLE = -26;
        /// <summary>
        /// Static, so the splash screen is closed at most once per process, whichever canvas window
        /// renders first with _isInitialCanvasWindow set.
        /// </summary>
        protected static bool _splashClosed = false;

        private const char SRC_LSHAPE = 'L';
        private const char SRC_WINFORMSHOST = 'w';
        private const char SRC_MESSAGEFILTER = 'M';
        private const char SRC_CBTHOOK = 'c';

        protected FrameworkElement lt;
        private Native.RECT _oldRect;
        private bool _inStateChange;
        /// <summary>
        /// Set by JustClose(true) so the next Closing pass skips the dirty confirmation;
        /// CanvasWindow_Closing resets it to false after each pass.
        /// </summary>
        internal bool _dirtyAlreadyConfirmed;

        protected CanvasWindow()
        {
            // Marks the constructing thread as the UI thread in the trace output; canvas windows
            // must be created on the dispatcher thread that later runs the UI.Thread callbacks.
            SystemUtil.MarkThread("UI");
            UpdateRtl();
            // The subscription to the application-wide RtlChanged event is removed again in
            // CanvasWindow_Closed through UnregisterEventHandler.
            App.Current.RtlChanged += OnUpdateRtl;
            this.Initialized += (a, b) => { Log.Verbose("====> CanvasWindow.Initialized: " + this.Title); };
            this.SourceInitialized += (a, b) => { Log.Verbose("====> CanvasWindow.SourceInitialized: " + this.Title); };
            this.Loaded += (a, b) => { Log.Verbose("====> CanvasWindow.Loaded: " + this.Title); };
            this.ContentRendered += (a, b) => { Log.Verbose("====> CanvasWindow.ContentRendered: " + this.Title); };
            this.Unloaded += (a, b) => { Log.Verbose("====> CanvasWindow.Unloaded: " + this.Title); };

            // Registration in the open-window map happens here because OnSourceInitialized sets
            // _hwndSource before calling base, and base raises this event, so
            // AddAsOpenCanvasWindow sees a non-null source.
            this.SourceInitialized += (a, b) =>
            {
                this.AddAsOpenCanvasWindow();
            };

            this.Closed += CanvasWindow_Closed;
            this.Closing += CanvasWindow_Closing;

            // Every activation updates LastUsedCanvasWindow, which keeps its value after
            // deactivation, unlike ActiveWindow.
            this.Activated += (a, b) =>
            {
                LastUsedCanvasWindow = this;
            };

        }

        /// <summary>
        /// A LinkedList of currently pending UiStatus handling requests
        /// </summary>
        internal readonly LinkedList<UiStatus> _pendingStatuses = new LinkedList<UiStatus>();

        /// <summary>
        /// The currently active canvas window (null if none is active)
        /// </summary>
        internal static CanvasWindow ActiveWindow
        {
            // Only set in OnActivated and cleared in OnDeactivated when this window is the one
            // deactivating, so it is null while another application has the focus.
            get { return __activeWindow; }
        }

        /// <summary>
        /// Snapshot of all currently open canvas windows
        /// </summary>
        internal static IEnumerable<CanvasWindow> OPEN_CanvasWindows
        {
            // Returns a copy, so callers can loop over it while windows are added to or removed
            // from the underlying map (for example when a close triggers
            // RemoveAsOpenCanvasWindow).
            get
            {
                List<CanvasWindow> windows = new List<CanvasWindow>();
                windows.AddRange(HWND_TO_AllOpenCanvasWindows.Values);
                return windows;
            }
        }

        /// <summary>
        /// Reference to the last used window (might no longer be active at certain time if an OS modal window is displayed)
        /// </summary>
        public static CanvasWindow LastUsedCanvasWindow
        {
            // Falls back to the application's main window when the remembered window is null or
            // closed; the result is null if that main window is not a CanvasWindow.
            get
            {
                CanvasWindow window = __lastUsedCanvasWindow;
                if (window == null || window.IsClosed)
                {
                    Log.Verbose("===> LastUsedCanvasWindow already closed. Using: ", App.Current.MainWindow);
                    return App.Current.MainWindow as CanvasWindow;
                }
                return window;
            }
            // Null is rejected so the getter's fallback is only reached through a closed window,
            // never through an explicit reset.
            internal set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("value", "LastUsedCanvasWindow cannot be reset!");
                }
                Log.Verbose("===> LastUsedCanvasWindow=", value);
                __lastUsedCanvasWindow = value;
            }
        }

        /// <summary>
        /// Searches for a CanvasWindow with the given id
        /// </summary>
        internal static CanvasWindow Find(CanvasWindowId sessionId)
        {
            // Linear search over the snapshot; the first window whose id equals sessionId wins,
            // and null means no open window has that id.
            foreach (CanvasWindow window in OPEN_CanvasWindows)
            {
                if (window.CanvasWindowId == sessionId)
                {
                    return window;
                }
            }
            return null;
        }

        /// <summary>
        /// Matches on the HWND property, so a window whose source has not been initialized (HWND
        /// still zero) is only found for IntPtr.Zero.
        /// </summary>
        internal static CanvasWindow Find(IntPtr hWnd)
        {
            foreach (CanvasWindow window in OPEN_CanvasWindows)
            {
                if (window.HWND == hWnd)
                {
                    return window;
                }
            }
            return null;
        }

        /// <summary>
        /// Entry point for status changes from any thread: off the UI thread the update is queued
        /// asynchronously, so callers must not expect the cursor or label to have changed when this
        /// returns.
        /// </summary>
        private void SetStatus(UiStatus status, bool finished)
        {
            if (!UI.Thread.IsSameThread())
            {
                UI.Thread.BeginRun(
                    delegate(TaskState state, object[] args)
                {
                    SetStatus_U(status, finished);
                });
            }
            else
            {
                SetStatus_U(status, finished);
            }
        }

        /// <summary>
        /// Raised from SetStatus_U whenever the pending-status list is empty after an update, that
        /// is, when the last running status has finished; handler exceptions are logged and
        /// swallowed.
        /// </summary>
        internal event EventHandler OnIdle;

        /// <summary>
        /// Keeps a stack of running statuses; a finish only counts as finished when nothing else is
        /// pending. Example: Started(A) gives [A] and shows the cursor; Started(B) gives [A,B];
        /// Finished(B) removes B, finds A last, so finished becomes false and A's message is shown;
        /// Finished(A) empties the list, disposes the cursor and fires OnIdle.
        /// </summary>
        private void SetStatus_U(UiStatus status, bool finished)
        {
            using (Footprint<Ambits.Shell> footprint = new Footprint<Ambits.Shell>(null, "finished=", finished, " status=", status))
            {
                try
                {
                    if (finished)
                    {
                        // FindLast removes the most recent matching entry, so if the same status
                        // was started twice only one occurrence is dropped per finish.
                        LinkedListNode<UiStatus> sentinel = _pendingStatuses.FindLast(status);
                        if (sentinel != null)
                        {
                            _pendingStatuses.Remove(sentinel);
                        }
                        // Any remaining entry overrides the finish: the window keeps showing busy
                        // state and the newest still-pending status becomes the one displayed.
                        LinkedListNode<UiStatus> last = _pendingStatuses.Last;
                        if (last != null)
                        {
                            finished = false;
                            status = last.Value;
                        }
                    }
                    else
                    {
                        _pendingStatuses.AddLast(status);
                    }

                    if (!finished)
                    {
                        // Only one waiting cursor exists per window; nested starts reuse it and
                        // only the final finish disposes it.
                        if (_waitingCursor == null)
                        {
                            // No cursor is created during drag and drop; in that case a later
                            // finish simply finds _waitingCursor null and does nothing.
                            if (!App.CurrentApp.IsInDragDropState)
                            {
                                _waitingCursor = new WaitingCursor(UiUtil.VisualAncestor<CanvasWindow>(this) ?? CoreUiUtil.GetParentWindow(this), "status");
                            }
                        }
                    }
                    else
                    {
                        if (_waitingCursor != null)
                        {
                            _waitingCursor.Dispose();
                            _waitingCursor = null;
                        }
                    }
                    CanvasWindow toplevelWindow = this;
                    // The attached ContentLoadingFinished flag is always set on this window
                    // itself, before the label lookup may switch to the owner.
                    SetContentLoadingFinished(toplevelWindow, finished);
                    // A window without its own version label borrows the label of its owner, one
                    // level up only; if neither has one, the label updates below are skipped.
                    if (toplevelWindow.VersionTag == null && toplevelWindow.Owner is CanvasWindow)
                    {
                        toplevelWindow = (CanvasWindow)toplevelWindow.Owner;
                    }
                    Label versionLabel = toplevelWindow.VersionTag;
                    string message = status.TranslatedMessage;
                    if (_pendingStatuses.Count == 0)
                    {
                        try
                        {
                            if (OnIdle != null)
                            {
                                OnIdle(null, null);
                            }
                        }
                        catch (Exception ex)
                        {
                            Log.LogException(ex, "Failed to propagate OnIdle event");
                        }
                    }
                    // In test mode the label is always visible and shows the status message while
                    // busy and the application version when idle; otherwise it is visible only
                    // while busy and its content is left untouched.
                    bool isTestMode = ConfigManager.Instance.ReadValue<bool>(CoreConfig.UI_VERSION_TESTMODE_ENABLED);
                    if (isTestMode)
                    {
                        if (versionLabel != null)
                        {
                            versionLabel.Visibility = Visibility.Visible;
                            versionLabel.Content = finished ? App.Version : message;
                        }
                    }
                    else if (versionLabel != null)
                    {
                        versionLabel.Visibility = finished ? Visibility.Hidden : Visibility.Visible;
                    }
                }
                catch (Exception ex)
                {
                    // Any failure in cursor or label handling is logged and swallowed so a status
                    // update never throws back to the UI thread queue.
                    Log<Ambits.Canvas>.LogException(ex, "Animation failed");
                }
                finally
                {
                    footprint.SetResult(status);
                }
            }
        }

        /// <summary>
        /// Key for persisted window bounds; set by RestoreWindowState and, when non-null, used by
        /// OnClosing to store and persist the current settings.
        /// </summary>
        internal String PersistenceIdentifier { get; set;}

        public override String ToString()
        {
            // Produces text like "[ShellWindow<id>: <title>]" using the title copy, which is
            // available even before the native window exists.
            return "[" + this.GetType().Name + this.CanvasWindowId + ": " + _titleCopy + "]";
        }

        /// <summary>
        /// Bridges status notifications to windows by CanvasWindowId; a status whose window is no
        /// longer open is silently ignored.
        /// </summary>
        internal class UiStatusHandler : IUiStatusHandler
        {
            public void Started(UiStatus status)
            {
                CanvasWindow window = CanvasWindow.Find(status.CanvasWindowId);
                if (window != null)
                {
                    window.SetStatus(status, false);
                }
            }
            public void Finished(UiStatus status)
            {
                CanvasWindow window = CanvasWindow.Find(status.CanvasWindowId);
                if (window != null)
                {
                    window.SetStatus(status, true);
                }
            }
        }

        /// <summary>
        /// Each window gets a fresh id at construction; statuses carry this id so UiStatusHandler
        /// can route them with Find.
        /// </summary>
        internal readonly CanvasWindowId CanvasWindowId = new CanvasWindowId();   // Id used to find associated canvases

        public abstract ICanvasContainer CanvasContainer
        {
            get;
        }

        internal int ActualPixelWidth { get; private set; }
        internal int ActualPixelHeight { get; private set; }

        public virtual ShellMenu TopMenu
        {
            get { return null; }
        }

        internal virtual System.Windows.Controls.Label VersionTag
        {
            get { return null; }
        }
        
        private float DesktopDpiX = 96.0f;
        private float DesktopDpiY = 96.0f;

        internal abstract Grid _documentRoot
        {
            get;
        }

        /// <summary>
        /// Attached-property accessors; the property is registered without metadata, so an element
        /// that was never set reads false.
        /// </summary>
        public static void SetContentLoadingFinished(DependencyObject d, bool isSet)
        {
            d.SetValue(ContentLoadingFinishedProperty, isSet);
        }

        public static bool GetContentLoadingFinished(DependencyObject d)
        {
           return (bool)d.GetValue(ContentLoadingFinishedProperty);
        }

        /// <summary>
        /// Direct dictionary lookup by native handle; returns null when the handle is not a
        /// registered open canvas window.
        /// </summary>
        public static CanvasWindow TryGetOpenCanvasWindow(IntPtr hWnd)
        {
            CanvasWindow cw;
            HWND_TO_AllOpenCanvasWindows.TryGetValue(hWnd, out cw);
            return cw;
        }

        /// <summary>
        /// Removes this window from the open-window map; when that leaves the map empty, a shutdown
        /// is scheduled after 500 ms and performed only if still no canvas window has registered by
        /// then.
        /// </summary>
        public void RemoveAsOpenCanvasWindow()
        {
            using (new Footprint<Ambits.Shell>(null, _titleCopy))
            {
                // A window whose source was never initialized has a zero handle and was never
                // added, so there is nothing to remove.
                if (_HWND != IntPtr.Zero)
                {
                    if (HWND_TO_AllOpenCanvasWindows.Remove(_HWND))
                    {
                        // This heuristics works in the case that the Workcenter window is the last window
                        if (HWND_TO_AllOpenCanvasWindows.Count == 0)
                        {
                            Log.Debug("\n============================================= " +
                                "No more open canvas windows (incl. Workcenter) --> shutting down current NWBC process");

                            // The delay gives a window that is being opened as a replacement time
                            // to reach SourceInitialized and register before the process exits.
                            UI.Thread.BeginRun(
                                delegate(TaskState state, object[] args)
                                {
                                    // it might've happened that another window was created during this window's removal process
                                    // => repeat check for create another dispatcher delegate
                                    if (HWND_TO_AllOpenCanvasWindows.Count == 0)
                                    {
                                        App.Current.Shutdown();
                                    }
                                }, 500,
                                    "Wait some time and if still no other canvas window shows up then shutdown");
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Uses the source handle as key, so registering the same window twice just overwrites its
        /// entry.
        /// </summary>
        public void AddAsOpenCanvasWindow()
        {
            using (new Footprint<Ambits.Shell>(null, _titleCopy))
            {
                if (_hwndSource != null)
                {
                    HWND_TO_AllOpenCanvasWindows[_hwndSource.Handle] = this;
                }
            }
        }

        /// <summary>
        /// Copies the application's flow direction; a forced measure, arrange and layout pass runs
        /// only when switching to right-to-left. Exceptions are logged rather than thrown because
        /// this also runs from the RtlChanged event.
        /// </summary>
        internal void UpdateRtl()
        {
            try
            {
                if (this.FlowDirection != App.FlowDirection)
                {
                    this.FlowDirection = App.FlowDirection;
                    if (this.FlowDirection == FlowDirection.RightToLeft)
                    {
                        this.InvalidateMeasure();
                        this.InvalidateArrange();
                        this.UpdateLayout();
                    }
                }
            }
            catch (Exception ex)
            {
                Log.LogException(ex, "Failed to update RTL state");
            }
        }

        private void UnregisterEventHandler()
        {
            App.Current.RtlChanged -= this.OnUpdateRtl;
        }


        protected void OnUpdateRtl(object sender, System.EventArgs e)
        {
            UpdateRtl();
        }

        /// <summary>
        /// Runs after the window has closed: detaches from RtlChanged, drops the source
        /// (IsSourceInitialized becomes false), disposes the canvas container, releases the
        /// animation lock taken in CanvasWindow_Closing and unregisters the window.
        /// </summary>
        private void CanvasWindow_Closed(object sender, EventArgs e)
        {
            using (new Footprint<Ambits.Shell>(null, this))
            {
                UnregisterEventHandler();
                // Only _hwndSource is cleared; _HWND keeps its value so RemoveAsOpenCanvasWindow
                // below can still find the map entry by handle.
                _hwndSource = null;

                if (CanvasContainer != null)
                {
                    CanvasContainer.DisposeCore();
                }
                App.Current.ResetAnimationLock();
                RemoveAsOpenCanvasWindow();
            }
        }

        /// <summary>
        /// Tri-state explicitly: true applies the title and sets the lock, false is ignored while
        /// the lock is set, null applies and clears it. Example: ("A", true) locks; ("B", false) is
        /// dropped; ("C", null) shows C and unlocks. Canvas type info is refreshed on every call,
        /// even an ignored one.
        /// </summary>
        public virtual void SetWindowTitle(String title, Boolean? explicitly)
        {
            if (this.CanvasContainer != null)
            {
                ((CanvasContainerBase)CanvasContainer).UpdateCanvasTypeInfo();
            }

            if (_explicitlySetTitle)
            {
                if (explicitly.HasValue && !explicitly.Value)
                {
                    return;
                }
            }

            // A null title never locks: the canonicalized default that replaces it is applied as
            // if explicitly were null, which also releases an existing lock.
            if (title == null)
            {
                if (explicitly.HasValue && explicitly.Value)
                {
                    explicitly = null;
                }
            }

            // The title is canonicalized against the container's node id before the thread switch,
            // so the UI thread receives the final text.
            title = CanvasContainerBase.CanonicalizeTabTitle(title, CanvasContainer == null ? null : CanvasContainer.NodeId);

            using (new Footprint<Ambits.Shell>("SetWindowTitle ('" + title + "')"))
            {
                // Runs immediately on the UI thread or is queued from other threads, which is why
                // Ui_SetWindowTitle checks the lock a second time.
                UI.Thread.RunOrBeginRun(delegate (TaskState state, object[] args)
                {
                        Ui_SetWindowTitle(title, explicitly);
                });
            }
        }

        /// <summary>
        /// Repeats the lock test because another explicit title may have been applied between the
        /// caller's check and this queued call. Both the visible title and _titleCopy are updated
        /// together.
        /// </summary>
        private void Ui_SetWindowTitle(String title, Boolean? explicitly)
        {
                if (_explicitlySetTitle)
                {
                    if (explicitly.HasValue && !explicitly.Value)
                    {
                        return;
                    }
                }
                _titleCopy = title;
                this.Title = title;
                // Setting the placeholder leaves the lock as it was, so a temporary "Untitled"
                // cannot unlock or lock the title.
                if (title != UNTITLED)
                {
                    _explicitlySetTitle = (explicitly.HasValue && explicitly.Value) ? true : false;
                }
        }

        /// <summary>
        /// Lets a caller force the next non-explicit title through, for example when the window's
        /// content is replaced.
        /// </summary>
        internal void ResetExplicitlySetTitleLock()
        {
            _explicitlySetTitle = false;
        }

        internal bool IsSourceInitialized
        {
            get { return _hwndSource != null; }
        }

        internal IntPtr HWND
        {
            get { return _HWND;}
        }

        #region Drop Shadow Support

        /// <summary>
        /// IntPtr.Size above 4 means a 64-bit process, which needs the pointer-sized class-long
        /// call; in a 32-bit process the value is narrowed to 32 bits unchecked.
        /// </summary>
        public static IntPtr SetClassLong(HandleRef hWnd, int nIndex, IntPtr dwNewLong)
        {
            if (IntPtr.Size > 4)
                return Native.SetClassLongPtr64(hWnd, nIndex, dwNewLong);
            else
                return new IntPtr(Native.SetClassLongPtr32(hWnd, nIndex, unchecked((uint) dwNewLong.ToInt32())));
        }


        public static IntPtr GetClassLongPtr(HandleRef hWnd, int nIndex)
        {
            if (IntPtr.Size > 4)
                return Native.GetClassLongPtr64(hWnd, nIndex);
            else
                return new IntPtr(Native.GetClassLongPtr32(hWnd, nIndex));
        }

        /// <summary>
        /// Toggles the CS_DROPSHADOW bit in the window class style (GCL_STYLE), leaving all other
        /// bits as read. Example: style 0x00000008 with enable gives 0x00020008; disabling clears
        /// only bit 0x00020000. Since this is a class style, it applies to every window of that
        /// class.
        /// </summary>
        public static void DropShadow(Window w, bool enable)
        {
            WindowInteropHelper wndHelper = new WindowInteropHelper(w);
            HwndSource hsource = HwndSource.FromHwnd(wndHelper.Handle);
            IntPtr classLong = GetClassLongPtr(new HandleRef(hsource, hsource.Handle), GCL_STYLE);
            IntPtr dropShadowFlag;
            if (IntPtr.Size > 4)
            {
                Int64 styleMask = enable == true ? classLong.ToInt64() | CS_DROPSHADOW : classLong.ToInt64() & ~CS_DROPSHADOW;
                dropShadowFlag = new IntPtr(styleMask);
            }
            else
            {
                int styleMask = enable == true ? classLong.ToInt32() | CS_DROPSHADOW : classLong.ToInt32() & ~CS_DROPSHADOW;
                dropShadowFlag = new IntPtr(styleMask);
            }
            if (hsource != null) SetClassLong(new HandleRef(hsource, hsource.Handle), GCL_STYLE, dropShadowFlag);
        }

        #endregion Drop Shadow Support

        /// <summary>
        /// Reacts to a few messages for focus tracking, size/move state and the taskbar jump list's
        /// commands, then always passes the message on to the base hook.
        /// </summary>
        protected override IntPtr HwndSourceHook(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            // The 'L' source tag marks messages traced from this hook.
            Native.TraceMessage('L', hwnd, msg, wParam, lParam);
            switch ((Native.WM)msg)
            {
                // For WM_KILLFOCUS, wParam is the window that receives the focus, or zero when
                // none in this thread does; the zero case is skipped.
                case Native.WM.KILLFOCUS: {
// The wParam contains the window that receives the focus. If it is the hosted canvas window (or one of its children) then
// we notify about the focus within the hosted window, otherwise about the focus having left it.
                    IntPtr hwndD_frompWParam = wParam;
                    NwbcDebug.LogWindowLifecycle(NwbcDebug.WinLifecycle.Focus, Native.DescribeWindow(wParam));
                    if (hwndD_frompWParam != IntPtr.Zero)
                    {
                        if (this.CanvasContainer != null && this.CanvasContainer.Canvas != null)
                        {
                            WindowsFormsHostExtended wfhe = this.CanvasContainer.WinHost as WindowsFormsHostExtended;
                            if (wfhe != null)
                            {
                                IntPtr hwndWFH_CanvasWindow = this.CanvasContainer.Canvas.GetCanvasHandle();
                                // The canvas's own window and any of its descendants count as
                                // inside the host.
                                bool isCurrentWFHCOrAChild = hwndWFH_CanvasWindow.Equals(hwndD_frompWParam) || Native.IsChild(hwndWFH_CanvasWindow, hwndD_frompWParam);
                                if (isCurrentWFHCOrAChild)
                                {
                                    wfhe.NotifyFocusWithinHost();
                                }
                                else
                                {
                                    wfhe.NotifyFocusLeftHost();
                                }
                            }
                        }
                    }
                    break;
                }
                // Remembered only until the next OnActivated or OnDeactivated, which use it to
                // tell mouse activation from keyboard or programmatic activation.
                case Native.WM.MOUSEACTIVATE:
                    _mouseActivate = true;
                    break;
                case Native.WM.ENTERSIZEMOVE:
                    using(new Footprint<Ambits.Shell>("WM_ENTERSIZEMOVE"))
                    {
                        // The flag is set before the canvases are notified, and while it is set
                        // OnLocationChanged and On_SizeChanged skip their own shadow refreshes.
                        _isInSizeMoveMode = true;
                        OnRefreshShadow("WM_ENTERSIZEMOVE");
                        // refreshing the canvasses needs to be done after setting "IsInSizeMoveMode"
                        if(this.CanvasContainer != null)
                        {
                            this.CanvasContainer.Canvas.OnEnterSizeMove();
                        }
                        // A side panel's canvas is notified only while the panel is open; a closed
                        // panel or one without a canvas container is skipped.
                        if (this is IContainSidePanel)
                        {
                            var container = (this as IContainSidePanel);
                            if (container.SidePanelState == SidePanelVisualState.Open)
                            {
                               SidepanelContainer spc = container.GetSidePanelContainer();
                               PanelCanvasContainer cc = spc.GetCanvasContainer();
                               if(cc != null)
                               {
                                   cc.Canvas.OnEnterSizeMove();
                               }
                            }
                        }

                        if (CanvasWindowEnterSizeMove != null)
                        {
                            CanvasWindowEnterSizeMove(this, null);
                        }

                    }
                    break;
                case Native.WM.EXITSIZEMOVE:
                    using(new Footprint<Ambits.Shell>("WM_EXITSIZEMOVE"))
                    {
                        _isInSizeMoveMode = false;
                        OnRefreshShadow("WM_EXITSIZEMOVE");
                        // refreshing the canvasses needs to be done after setting "IsInSizeMoveMode"
                        if(this.CanvasContainer != null)
                        {
                            this.CanvasContainer.Canvas.OnExitSizeMove();
                        }
                        if (this is IContainSidePanel)
                        {
                              var container = (this as IContainSidePanel);
                            if (container.SidePanelState == SidePanelVisualState.Open)
                            {
                                SidepanelContainer spc = container.GetSidePanelContainer();
                                PanelCanvasContainer cc = spc.GetCanvasContainer();
                                if(cc != null)
                                {
                                    cc.Canvas.OnExitSizeMove();
                                }
                            }
                        }

                        // Before Vista the window region is rebuilt at the final native size once
                        // the user finishes sizing or moving.
                        if (!UiUtil.IsOSVistaOrNewer)
                        {
                            Native.RECT rect = Native.GetWindowRect(hwnd);
                            SetWindowRegions(rect.Width, rect.Height, this.WindowState == WindowState.Maximized);
                        }
                    }
                    break;
                case (Native.WM)Native.WM_COPYDATA:
                {
                    // A jump list link run by NwbcTaskbarHandler: wParam is the command (50100 or 50101),
                    // the data its argument (a recent's node id, "newwindow" or "newtab").
                    var data = (Native.COPYDATASTRUCT)Marshal.PtrToStructure(lParam, typeof(Native.COPYDATASTRUCT));
                    Taskbar.NwbcJumplist.ExecuteJumpListCommand((Taskbar.NwbcJumplist.JumplistCommand)wParam.ToInt32(), data.lpData);
                    handled = true;
                    break;
                }
            }
            // Every message, including WM_COPYDATA after it is marked handled, still goes to the
            // base hook, which receives the handled flag by reference.
            return base.HwndSourceHook(hwnd, msg, wParam, lParam, ref handled);
        }

        /// <summary>
        /// Captures the native handle once the window has one; _HWND and _window stay unset if no
        /// HwndSource exists for it.
        /// </summary>
        protected override void OnSourceInitialized(System.EventArgs e)
        {
            using(new Footprint<Ambits.Shell>())
            {
                // Initialize hwndSource for this CanvasWindow
                CanvasWindow window = this;
                WindowInteropHelper helper = new WindowInteropHelper(window);
                _hwndSource = HwndSource.FromHwnd(helper.Handle);
                if(_hwndSource != null)
                {
                    // Initialize HWND for this CanvasWindow
                    _HWND = _hwndSource.Handle;
                    _window = new NativeWindow(_hwndSource.Handle);
                }
                // get device independent dpi values
                System.Drawing.Graphics g = System.Drawing.Graphics.FromHwnd(_HWND);
                // The DPI values are read from a GDI Graphics on this window's handle and kept in
                // DesktopDpiX/DesktopDpiY.
                DesktopDpiX = g.DpiX;
                DesktopDpiY = g.DpiY;

                if (!UiUtil.IsOSVistaOrNewer)
                {
                    // to avoid "flickering" set the window region to zero since the content is bigger than the canvas
                    // will be resized later when the canvas has its initial (desired) size
                    SetWindowRegions_toHideWindow();
                }
            }
            base.OnSourceInitialized(e);
        }

        protected override void OnContentRendered(System.EventArgs e)
        {
            using(new Footprint<Ambits.Shell>())
            {
                // Only the first canvas window activated in the process closes the splash, and
                // only on its first render because of the static flag.
                if (this._isInitialCanvasWindow && !CanvasWindow._splashClosed)
                {
                    App.CloseSplash();
                    _splashClosed = true;
                }
                base.OnContentRendered(e);
                // Moves the window back onto a visible screen area after its first render, when
                // its real size is known.
                UiUtil.EnsureCompletelyVisible(this);
                // SizeChanged is hooked only after the first render, so size changes made during
                // creation are not logged and do not refresh the shadow.
                this.SizeChanged += On_SizeChanged;
            }
        }

        /// <summary>
        /// to avoid "flickering" set the window region to zero
        /// will be resized later when the canvas has its initial (desired) size
        /// </summary>
        protected void SetWindowRegions_toHideWindow()
        {
            // A 0x0 region makes the whole window invisible while it stays open; this is used
            // before first layout on older systems and while closing.
            if (_hwndSource != null)
            {
                Native.SetWindowRegion(_hwndSource.Handle, Native.CreateRectangleRegion(0, 0, 0, 0), 1);
            }
        }

        private int _withinSetRegions = 0;
        private void SetWindowRegions(int width, int height, bool maximized)
        {
            try
            {
                _withinSetRegions++;
                if (_hwndSource != null)
                {
                    SetWindowRegions(_hwndSource, width, height, maximized);
                    Log.Debug("SetWindowRegions : width=" + width + " height=" + height + " maximized=" + maximized);
                }
            }
            finally
            {
                _withinSetRegions--;
            }
        }

        /// <summary>
        /// Clips the window to a rectangle from (0,0) to (width,height) in window coordinates;
        /// subclasses can override to supply another shape.
        /// </summary>
        internal virtual void SetWindowRegions(HwndSource hwndSource, int width, int height, bool maximized)
        {
            using (Footprint<Ambits.Shell> footprint = new Footprint<Ambits.Shell>())
            {
                Native.SIZE newSize = new Native.SIZE(width, height);
                Native.RECT rectOldRect = new Native.RECT(0, 0, newSize);

                // create, store and apply regions
                IntPtr rectRgn = Native.CreateRectangleRegion(rectOldRect.Left, rectOldRect.Top, rectOldRect.Width, rectOldRect.Height);
                Native.SetWindowRegion(hwndSource.Handle, rectRgn, 1);
                footprint.SetResult(rectOldRect);
            }
        }

        /// <summary>
        /// Builds a geometry from the current native window rectangle in screen device pixels; it
        /// needs an initialized source.
        /// </summary>
        internal virtual Geometry GetWindowRegionsGeometry()
        {
            var rect1 = Native.GetWindowRect(_hwndSource.Handle);
            var rectangleGeometry = new RectangleGeometry();
            rectangleGeometry.Rect = new System.Windows.Rect(rect1.Left, rect1.Top, rect1.Width, rect1.Height);
            return rectangleGeometry;
        }

        protected override void OnRender(DrawingContext drawingContext)
        {
            using(new Footprint<Ambits.Shell>())
            {
                base.OnRender(drawingContext);
            }
        }

        protected override void OnContextMenuClosing(ContextMenuEventArgs e)
        {
            base.OnContextMenuClosing(e);
        }

        protected override void OnGotMouseCapture(MouseEventArgs e)
        {
            base.OnGotMouseCapture(e);
        }

        protected override void OnGotKeyboardFocus(KeyboardFocusChangedEventArgs e)
        {
            base.OnGotKeyboardFocus(e);
        }

        /// <summary>
        /// Compares the native position, converted from device pixels, with WPF's Left and Top and
        /// only logs any mismatch; the shadow is refreshed except inside a size/move loop, where
        /// the ENTER/EXIT messages refresh it instead.
        /// </summary>
        protected override void OnLocationChanged(EventArgs e)
        {
            using(new Footprint<Ambits.Shell>())
            {
                base.OnLocationChanged(e);
                if (this.IsLoaded && this.IsSourceInitialized)
                {
                    Native.RECT rect = Native.GetWindowRect(_hwndSource.Handle);
                    double win32Left = UiUtil.FromDevicePixels(rect.Left);
                    double win32Top = UiUtil.FromDevicePixels(rect.Top);
                    double wpfLeft = this.Left;
                    double wpfTop = this.Top;
                    if (win32Left != wpfLeft || win32Top != wpfTop)
                    {
                        Log.Verbose("---INCONSISTENT--- Location Changed: WPF(" + wpfLeft + " / " + wpfTop + ") Win32(" + win32Left + " / " + win32Top + ")");
                    }
                    else
                    {
                        Log.Verbose("Location Changed: (" + wpfLeft + " / " + wpfTop + ")");
                    }
                }
                if (!_isInSizeMoveMode)
                {
                    OnRefreshShadow("OnLocationChanged");
                }
            }
        }

        private void On_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            using(new Footprint<Ambits.Shell>())
            {
                if (this.IsLoaded)
                {

                    // Compares the native size in device pixels with WPF's actual size converted
                    // to device pixels; a difference is logged as inconsistent, nothing is
                    // corrected.
                    Native.RECT rect = Native.GetWindowRect(_hwndSource.Handle);

                    // size changed after creation of the canvas window is finished
                    int wpfWidth = UiUtil.ToDevicePixels(this.ActualWidth);
                    int wpfHeight = UiUtil.ToDevicePixels(this.ActualHeight);
                    if (rect.Width != wpfWidth || rect.Height != wpfHeight)
                    {
                        Log.Debug("---INCONSISTENT--- Size Changed: WPF(" + wpfWidth + "x" + wpfHeight + ") Win32(" + rect.Width + "x" + rect.Height + ")");
                    }
                    else
                    {
                        Log.Debug("Size Changed: " + wpfWidth + "x" + wpfHeight);
                    }
                }
                if (!_isInSizeMoveMode)
                {
                    OnRefreshShadow("On_SizeChanged");
                }
            }
        }

        /// <summary>
        /// Is set true between ENTERSIZEMOVE and EXITSIZEMOVE
        /// </summary>
        internal bool _isInSizeMoveMode = false;
        TaskBar.TaskBarEdge GetTaskBarEdge()
        {
            TaskBar.TaskBarEdge edge = TaskBar.TaskBarEdge.Unknown;
            try
            {
                edge = TaskBar.GetTaskBarEdge();
                Log.Debug("GetTaskbarEdge in Try Block:" + edge);
            }
            catch (Exception)
            {
                Forms.Screen myScreen = GetCurrentScreen();
                if (myScreen.Primary)
                {
                    if (myScreen.WorkingArea.Left > 0)
                        edge = TaskBar.TaskBarEdge.Left;
                }
                else
                {
                    if (myScreen.WorkingArea.Left > Forms.Screen.PrimaryScreen.Bounds.Width)
                        edge = TaskBar.TaskBarEdge.Left;
                }
                if (myScreen.WorkingArea.Top > 0)
                    edge = TaskBar.TaskBarEdge.Top;
                else if (myScreen.WorkingArea.Top == 0 && myScreen.Bounds.Height == myScreen.WorkingArea.Height
                    && edge != TaskBar.TaskBarEdge.Left)
                    edge = TaskBar.TaskBarEdge.Right;
                Log.Debug("GetTaskbarEdge in Catch Block:" + edge);
            }
            return edge;
        }
        
        private int GetWindowZOrder(IntPtr hWnd)
        {
            int z = 0;
            for (IntPtr h = hWnd; h != IntPtr.Zero; h = Native.GetWindow(h, Native.GetWindowCmd.GW_HWNDPREV))
                z++;
            return z;
        }

        /// <summary>
        /// Raised from the hook on WM_ENTERSIZEMOVE after the canvases have been told the loop
        /// started; the event args are null.
        /// </summary>
        public event EventHandler CanvasWindowEnterSizeMove;

        /// <summary>
        /// Handler for the window "Minimize" event
        /// triggered by Minimize button
        /// triggered by Minimize context menu item
        /// triggered by Minimize shortcut
        /// </summary>
        internal void OnMinimizeClicked(object sender, RoutedEventArgs e)
        {
            // Minimizing is left to the WPF state machine; OnStateChanged then refreshes the
            // shadow.
            this.WindowState = WindowState.Minimized;
        }

        /// <summary>
        /// Handler for the window "Maximize" event
        /// triggered by Maximize button
        /// triggered by Maximize context menu item
        /// triggered by Maximize shortcut
        /// triggered by DoubleClick on window's menu bar
        /// triggered by DoubleClick on window's caption bar
        /// </summary>
        internal void OnMaximizeClicked(object sender, RoutedEventArgs e)
        {
            // Toggles between Maximized and Normal; a minimized window goes to Maximized.
            this.WindowState = (this.WindowState != WindowState.Maximized) ? WindowState.Maximized : WindowState.Normal;
        }

        /// <summary>
        /// Returns the resource with that key from this window's own resource dictionary only, or
        /// null if absent; a resource of another type throws on the cast.
        /// </summary>
        protected FrameworkElement GetShadowContent(string resourceKey)
        {
            if (this.Resources.Contains(resourceKey) == true)
                return (FrameworkElement)this.Resources[resourceKey];
            else
                return null;
        }

        private Native.RECT _GetAdjustedWindowRect(Native.RECT rcWindow, IntPtr hwnd)
        {
            Native.WS style = (Native.WS)(int)Native.GetWindowLongPtr(hwnd, Native.GWL.STYLE);
            Native.WS_EX exstyle = (Native.WS_EX)(int)Native.GetWindowLongPtr(hwnd, Native.GWL.EXSTYLE);
            return Native.AdjustWindowRectEx(rcWindow, style, false, exstyle);
        }

        /// <summary>
        /// Returns true when window has been docked to the taskpbar by user
        /// </summary>
        bool _IsWindowDocked
        {
            get
            {
                if (this.WindowState != WindowState.Normal)
                    return false;

                Native.RECT rect = _GetAdjustedWindowRect(new Native.RECT() { Bottom = 100, Right = 100 }, _HWND);
                Point adjPointInLogical = new Point(this.Left, this.Top);
                adjPointInLogical -= (Vector)(DpiHelper.DevicePixelsToLogical(new Point(rect.Left, rect.Top)));

                return adjPointInLogical != this.RestoreBounds.Location;
            }
        }

        /// <summary>
        /// Each state change refreshes the shadow and records the new state in _previousState.
        /// </summary>
        protected override void OnStateChanged(EventArgs e)
        {
            base.OnStateChanged(e);
            OnRefreshShadow("StateChanged to " + this.WindowState);
            _previousState = this.WindowState;
        }

        /// <summary>
        /// Queues the close on the UI thread instead of closing inline; passing true marks the
        /// dirty check as already done so Closing does not ask again. Close exceptions are only
        /// logged as warnings.
        /// </summary>
        internal virtual void JustClose(bool dirtyAlreadyConfirmed = false)
        {
            using(new Footprint<Ambits.Shell>(null, "[", this.GetType().Name, ": ", _titleCopy, "]"))
            {
                _dirtyAlreadyConfirmed = dirtyAlreadyConfirmed;
                CanvasWindow window = this;
                // delay the close of shell windows to prevent flickering of the background (OS desktop) window "through": 
                int delay = (this is ShellWindow) ? 500 : 0;
                // A ShellWindow is closed 500 ms later, other windows as soon as the queue runs.
                UI.Thread.BeginRun(delegate(TaskState state, object[] args)
                    {   
                           try
                           {
                               window.Close();
                           }
                           catch (Exception e)
                           {
                                Log.Warn(e.Message);
                           }
                    }, delay, "Delay window close");
            }
        }

        /// <summary>
        /// Runs after OnClosing has set _isClosed. It confirms dirty content for every window this
        /// close covers, cancels or cascades the close, then empties containers and hides the
        /// window.
        /// </summary>
        private void CanvasWindow_Closing(object sender, CancelEventArgs e)
        {
            using(new Footprint<Ambits.Shell>(null, "[", this.GetType().Name, ": ", _titleCopy, "]"))
            {
                // By default just this window; subclasses can return more, and those are checked
                // for dirty content together in one dialog.
                CanvasWindow[] windowsToClose = WindowsToClose();                                        
                Log.Verbose("== WindowsToClose: " + windowsToClose.Length);
                foreach(CanvasWindow window in windowsToClose)
                {
                        Log.Verbose("WindowToClose: ", window);
                }
                    
                if(!_dirtyAlreadyConfirmed)
                {
                    // The animation lock taken here is released in CanvasWindow_Closed; a
                    // cancelled close does not release it here.
                    App.Current.SetAnimationLock();
                    // ConfirmDirtyWindows returns true when closing may proceed, so a false result
                    // cancels the close.
                    bool cancelClose = !ConfirmDirtyWindows(windowsToClose, this);
                    if(cancelClose)
                    {
                        e.Cancel = true;
                        // OnClosing already set _isClosed to true before this handler ran, so a
                        // cancelled close has to reset it.
                        _isClosed = false;
                    }
                    else
                    {
                        foreach (CanvasWindow window in windowsToClose)
                        {
                            if (window != this)
                            {
                                // The other windows are closed with the dirty check marked done,
                                // so each of them skips the dialog just answered.
                                window.JustClose(true);
                            }
                        }
                    }
                }
                // Cleared on every pass, so only the single close following JustClose(true) skips
                // confirmation.
                _dirtyAlreadyConfirmed = false;

                if(!e.Cancel)
                {
                    // Containers already destroyed are skipped; the others are emptied
                    // asynchronously.
                    foreach(MainCanvasContainer cc in GetAllMainCanvasContainers())
                    {
                        if(cc.Canvas.DisposeState != Canvas.DisposeStateType.Destroyed)
                            cc.AsyncEmpty();
                    }
                }

                if(!e.Cancel)
                {
                    // The window is hidden with an empty region unless its canvas is in the middle
                    // of asynchronous disposal or its destruction was cancelled; a window without
                    // a container is always hidden.
                    if(this.CanvasContainer == null 
                        || (this.CanvasContainer.Canvas.DisposeState != Canvas.DisposeStateType.AsynchronouslyDisposeCalled 
                            && this.CanvasContainer.Canvas.DisposeState != Canvas.DisposeStateType.DestructionCancelled))
                    SetWindowRegions_toHideWindow();
                }
            }
        }

        /// <summary>
        /// A ShellWindow yields one container per tab, logging tabs without one; any other window
        /// yields its single container, which must be a MainCanvasContainer because of the explicit
        /// cast.
        /// </summary>
        internal List<MainCanvasContainer> GetAllMainCanvasContainers()
        {
            List<MainCanvasContainer> result = new List<MainCanvasContainer>();
            ShellWindow shellWindow = this as ShellWindow;
            if (shellWindow != null)
            {
                if(shellWindow._tabbedContainer != null)
                {
                    foreach (var tabModel in shellWindow._tabbedContainer.ViewModel.Tabs)
                    {
                            MainCanvasContainer cc = tabModel.FetchCanvasContainer();
                            if(cc != null)
                                result.Add(cc);
                            else
                            Log.Error("No CanvasContainer for tab: " + tabModel.Title + " in window: " + shellWindow);
                    }
                }
            }
            else
            {
                MainCanvasContainer cc = (MainCanvasContainer)this.CanvasContainer;
                if(cc != null)
                    result.Add(cc);
                else
                    Log.Warn("No CanvasContainer for window: " + this);
            }
            return result;
        }
        
        /// <summary>
        /// Builds the close confirmation for a set of windows: returns true when closing may go on,
        /// either because no dialog is needed or because the user chose to discard.
        /// </summary>
        internal static bool ConfirmDirtyWindows(CanvasWindow[] windowsToClose, CanvasWindow optionalOwner)
        {
            List<MainCanvasContainer> dirtyMainContainersToConfirm = new List<MainCanvasContainer>();
            // The configuration value falls back to false when the property is not set.
            bool isAdminFlagSetToForcePopUp = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.CHECK_DIRTY_WHEN_LAST_WINDOW_CLOSES, false);
            // True only when exactly one shell window is open and it is among the windows being
            // closed.
            bool meantToCloseLastWcWindow = ShellWindow.__openShellWindows.Count == 1 && windowsToClose.Contains(ShellWindow.__openShellWindows.First());
            List<IScreenshotWindow> sapGuiNativeWindowsThatMightQuit = new List<IScreenshotWindow>();
            // When the last shell window closes, standalone screen-manager windows that are not
            // dead and not in this close set are listed, since they are named in the dialog text.
            if (meantToCloseLastWcWindow)
            {
                foreach(ScreenManager.ScreenManagerData.Screen screen in ScreenManager.ScreenManager.AllScreens)
                {
                    if(screen.State != ScreenManager.ScreenManagerData.Screen.ScreenState.Dead 
                        && screen.CorrespondingWindow.IsStandaloneWindow
                        && !windowsToClose.Contains(screen.CorrespondingWindow))
                    {
                        sapGuiNativeWindowsThatMightQuit.Add(screen.CorrespondingWindow);
                    }
                }
            }   
            foreach (CanvasWindow window in windowsToClose)
            {
                foreach(MainCanvasContainer cc in window.GetAllMainCanvasContainers())
                {
                    if(cc.IsDirty())
                        dirtyMainContainersToConfirm.Add(cc);
                }
            }
            // The owner may be null; the dialog then has no owner window.
            return ShowCloseConfirmationDialog_U(optionalOwner, isAdminFlagSetToForcePopUp, meantToCloseLastWcWindow, 
                sapGuiNativeWindowsThatMightQuit, dirtyMainContainersToConfirm.ToArray());
        }

        /// <summary>
        /// inspired by ConfirmDirtyWindows but doesn't show a dialog and doesn't consider the AdmParams setting
        /// </summary>
        internal static bool HasAnyDirtyWindows()
        {
            // Uses the same container rules as ConfirmDirtyWindows across every open window and
            // stops at the first dirty container.
            IEnumerable<CanvasWindow> windows = OPEN_CanvasWindows;
            return windows.SelectMany(window => window.GetAllMainCanvasContainers())
                .Any(canvasContainer => canvasContainer.IsDirty());
        }

        /// <summary>
        /// Can be overwritten e.g. by shell window to close more than itself
        /// </summary>
        protected virtual CanvasWindow[] WindowsToClose()
        {
            return new CanvasWindow[]{this};
        }

        /// <summary>
        /// shall be true for ShellWindows because of rendering problems with Minimize/Restore animation
        /// </summary>
        protected virtual bool DeferredRecycle()
        {
            // Base windows return false; subclasses decide otherwise.
            return false;
        }

        /// <summary>
        /// Raised at the start of OnCloseClicked, before any restart, tab dialog or close decision.
        /// </summary>
        internal event EventHandler WinCloseClicked;
        private void FireWinCloseClicked()
        {
            using(new Footprint<Ambits.Shell>())
            {
                if (WinCloseClicked != null)
                {
                    WinCloseClicked(this, new EventArgs());
                }
            }
        }

        /// <summary>
        /// Ctrl+close on a ShellWindow restarts the application instead of closing; a ShellWindow
        /// otherwise goes through the tab dialog, and any other window closes with the dirty check.
        /// </summary>
        internal virtual void OnCloseClicked(object sender, RoutedEventArgs e)
        {
            using(new Footprint<Ambits.Shell>())
            {
                FireWinCloseClicked();

                // a restart is asked for
                bool isDown = Native.IsKeyPressed(Native.VK.LCONTROL);
                // Only the left Control key is tested, so right Ctrl with close does not restart.
                bool isShell = this is ShellWindow;
                if (isShell && isDown)
                {
                    App.Current.Restart(null);
                    return;
                }
                if (this is ShellWindow)
                {
                    ShellWindowCloseClicked();
                    return;
                }
                this.JustClose(false);
            }
        }

        /// <summary>
        /// With no tab container or a single tab the window just closes; with several tabs the user
        /// chooses between closing the current tab, all tabs, or cancelling.
        /// </summary>
        private void ShellWindowCloseClicked()
        {
            ShellWindow wcWindow = (ShellWindow)this;
            bool multipleTabsExist = false;
            TabbedViewModel tabs = null;
            if (wcWindow._tabbedContainer != null)
            {
                tabs = wcWindow._tabbedContainer.ViewModel;
                multipleTabsExist = tabs.Tabs.Count > 1;
            }
            if (multipleTabsExist == false)
            {
                JustClose(false);
                return;
            }

            // A pinned current tab cannot be closed alone, so its dialog offers only close-all and
            // cancel with a different question text.
            var tabModel = tabs.Tabs.CurrentTab;
            bool isPinned = tabModel.IsPinned;
            string nwbcTitle = Translation.Get(NwbcTextID.SH_NWBC);
            string question = isPinned ?
                Translation.Get(NwbcTextID.SH_CLOSE_TAB_QUESTION_EXIT):
                Translation.Get(NwbcTextID.SH_CLOSE_TAB_QUESTION);
            string buttonCloseCurrentTab = Translation.Get(NwbcTextID.SH_CLOSE_CURRENT_TAB_BUTTON);
            string buttonCloseAllTabs = Translation.Get(NwbcTextID.SH_CLOSE_ALL_TABS_BUTTON);
            string buttonCancel = Translation.Get(NwbcTextID.SH_CANCEL_BUTTON);
            
            MessageDialog.Form msgForm = isPinned ?
                new MessageDialog.Form(nwbcTitle, question, MessageDialogCanvas.Icon.Information,
                    optionalDefaultButton: buttonCloseAllTabs,
                    buttons: new string[]{buttonCloseAllTabs, buttonCancel}) :
                new MessageDialog.Form(nwbcTitle, question, MessageDialogCanvas.Icon.Information,
                    optionalDefaultButton: buttonCloseAllTabs,
                    buttons: new string[]{buttonCloseAllTabs, buttonCloseCurrentTab, buttonCancel});
            // Different choice ids keep the persisted answer for the pinned and unpinned dialogs
            // separate, since PermanentlyPersistChoice is set.
            msgForm.ChoiceId = isPinned ? "CloseTabWindowCurrentPinned" : "CloseTabWindow";
            msgForm.PermanentlyPersistChoice = true;
            msgForm.Owner = wcWindow;
            string pressedButton = MessageDialog.Show(msgForm);
            
            // Any button other than the two close buttons, including cancel, leaves the window and
            // tabs unchanged.
            if (pressedButton == buttonCloseCurrentTab)
            { 
                tabModel.FetchCanvasContainer().CloseTab();
                return;
            }
            if (pressedButton == buttonCloseAllTabs)
            {
                JustClose(false);
                return;
            }
        }

        private delegate string TitleOfCanvasContainer(MainCanvasContainer cc);

        /// <summary>
        /// ShowCloseConfirmationDialog is invoked mutiple times - e.g. two CanvasWindows are closed (twice) "at a time" (race condition?)
        /// </summary>
        /// <param name="optionalOwner"></param>
        /// <param name="isAdminFlagSetToForcePopUp"></param>
        /// <param name="sapGuiNativeWindows"></param>
        /// <param name="dirtyMainContainersToConfirm"></param>
        /// <returns></returns>
        static private bool ShowCloseConfirmationDialog_U(CanvasWindow optionalOwner,
            bool isAdminFlagSetToForcePopUp, bool isLastWcWindow,
            List<IScreenshotWindow> sapGuiNativeWindows, params MainCanvasContainer[] dirtyMainContainersToConfirm)
        {
            using(new Footprint<Ambits.Shell>())
            {
                // No dialog and a true result when there is nothing dirty, unless the admin flag
                // is set and the last shell window is closing.
                if(dirtyMainContainersToConfirm == null || 
                    (dirtyMainContainersToConfirm.Length == 0 && !(isLastWcWindow && isAdminFlagSetToForcePopUp)))
                {
                    return true;
                }
                // The dialog must be shown on the UI thread; this checks that before any text is
                // built.
                CoreUiUtil.AssureUiThread();
                // - If an application was open in the window when it is closed, a system message appears.
                // - If more than one application was open, a single system message appears for the first one, then separate messages appear 
                //   for each additional application.
                // - If NO application is open, a message appears only if configured to do so (using AdmParams) AND the last window is closed.

                string nwbcTitle = Translation.Get(NwbcTextID.SH_CONFIRM_WINDOW_CLOSE_TITLE);
                string buttonClose = Translation.Get(NwbcTextID.SH_CONFIRM_DISCARD_BUTTON);
                string buttonCancel = Translation.Get(NwbcTextID.SH_CANCEL_BUTTON);

                // A container in a tab is named by its tab's title, otherwise by its parent
                // window's title.
                TitleOfCanvasContainer titleOf = (cc) =>
                {
                    TabModel tabModel = cc.FetchTab();
                    if (tabModel == null) { return cc.ParentWindow.Title; }
                    return tabModel.Title;
                };

                string nwbcContent;
                // Log-off wording for the last shell window with at most one dirty container and
                // no standalone windows. Example: admin flag on, last window, nothing dirty: the
                // owner's title fills the message; without an owner it returns true without
                // asking.
                if(isAdminFlagSetToForcePopUp && isLastWcWindow && dirtyMainContainersToConfirm.Length <= 1 && sapGuiNativeWindows.Count == 0)
                {
                    if (dirtyMainContainersToConfirm.Length == 1)
                    {
                        nwbcContent = Translation.Get(NwbcTextID.SH_SINGLE_WINDOW_DIRTY_LOGOFF,
                            titleOf(dirtyMainContainersToConfirm[0]));
                    }
                    else if (optionalOwner != null)
                    {
                        nwbcContent = Translation.Get(NwbcTextID.SH_SINGLE_WINDOW_DIRTY_LOGOFF,
                            optionalOwner.Title);
                    }
                    else
                    {
                        // This case should never happen
                        return true;
                    }
                    buttonClose = Translation.Get(NwbcTextID.SH_WINDOW_LOGOFF_EXIT_NWBC);
                }
                else
                {
                    // Last shell window with several dirty containers or open standalone windows:
                    // the exit message lists each dirty title then each standalone title, one per
                    // line.
                    if(isAdminFlagSetToForcePopUp && isLastWcWindow &&
                        (dirtyMainContainersToConfirm.Length > 1 || sapGuiNativeWindows.Count > 0))
                    {
                        nwbcContent = Translation.Get(NwbcTextID.SH_MULTIPLE_WINDOWS_DIRTY_LOGOFF);
                        foreach (MainCanvasContainer cc in dirtyMainContainersToConfirm)
                        {
                            nwbcContent += titleOf(cc) + "\n";
                        }
                        nwbcContent = System.Linq.Enumerable.Aggregate(sapGuiNativeWindows, nwbcContent,
                            (string current, IScreenshotWindow sapGuiNativeWindow) =>
                                current + sapGuiNativeWindow.GetTitle() + "\n");
                        buttonClose = Translation.Get(NwbcTextID.SH_WINDOW_MENU_EXIT_NWBC);
                    }
                    else if(dirtyMainContainersToConfirm.Length == 1 && sapGuiNativeWindows != null && sapGuiNativeWindows.Count == 0)
                    {
                        // Exactly one dirty container and no standalone windows outside the
                        // last-window case: the message names that container.
                        nwbcContent = Translation.Get(NwbcTextID.SH_SINGLE_WINDOW_DIRTY,
                            titleOf(dirtyMainContainersToConfirm[0]));
                    }
                    else 
                    {
                        // Every remaining case lists all dirty container titles followed by any
                        // standalone window titles, each on its own line.
                        nwbcContent = Translation.Get(NwbcTextID.SH_MULTIPLE_WINDOWS_DIRTY);
                        foreach(MainCanvasContainer cc in dirtyMainContainersToConfirm)
                        {
                            nwbcContent += titleOf(cc) + "\n";
                        }
                        foreach(IScreenshotWindow window in sapGuiNativeWindows)
                        {
                            nwbcContent += window.GetTitle() + "\n";
                        }
                    }
                }

            // Cancel is the default button, so pressing Enter does not discard data.
            MessageDialog.Form msgForm = 
                new MessageDialog.Form(nwbcTitle, nwbcContent, MessageDialogCanvas.Icon.Warning,
                    optionalDefaultButton: buttonCancel,
                    buttons: new string[]{buttonClose, buttonCancel});
                msgForm.Owner = optionalOwner;
                string pressedButton = MessageDialog.Show(msgForm);
                // The result is true when the discard or exit button was pressed, which callers
                // treat as permission to close.
                bool cancelClose = pressedButton == buttonClose; 
                if (cancelClose)
                {
                    // Confirmed containers are marked as checked so a later dirty test does not
                    // prompt for them again.
                    foreach (MainCanvasContainer cc in dirtyMainContainersToConfirm)
                    {
                        cc.SetCheckedDirty();
                    }
                }
                return cancelClose;
            }
        }

        public bool IsClosed
        {
            get { return  _isClosed;}
        }

        /// <summary>
        /// Marks the window closed before the Closing handlers run, so a cancelling handler has to
        /// reset _isClosed; stored bounds are written even when the close is later cancelled.
        /// </summary>
        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            _isClosed = true;
            if (PersistenceIdentifier != null)
            {
                App.SETTINGS.StoreWindowSettings(this, PersistenceIdentifier);
                App.SETTINGS.Persist(WriteEvent.SaveAll);
            }
            base.OnClosing(e);
        }

        /// <summary>
        /// Sets the flag again after a completed close, covering closes whose Closing pass reset
        /// it.
        /// </summary>
        protected override void OnClosed(System.EventArgs e)
        {
            _isClosed = true;
            base.OnClosed(e);
        }

        internal void HideWindow()
        {
            this.Visibility = Visibility.Hidden;
        }
        internal void UnhideWindow()
        {
            this.Visibility = Visibility.Visible;
        }

        #region MainCanvasDrag and Size
        /// <summary>
        /// Values match the Win32 sizing edge codes that are added to SC_SIZE (0xF000).
        /// </summary>
        private enum SizingAction : uint
        {
            West = 1,
            East = 2,
            North = 3,
            NorthWest = 4,
            NorthEast = 5,
            South = 6,
            SouthWest = 7,
            SouthEast = 8
        }

        /// <summary>
        /// Starts the native sizing loop while the left button is down. Example: North is 3, so
        /// WM_SYSCOMMAND gets 0xF003. SendMessage blocks until the loop ends; the following
        /// button-up goes to the window after sizing is over.
        /// </summary>
        private void DragSize(SizingAction sizingAction)
        {
            if (Mouse.LeftButton == MouseButtonState.Pressed)
            {
                Native.SendMessage(new HandleRef(_hwndSource, _hwndSource.Handle),
                    (int)Native.WM.SYSCOMMAND, new IntPtr(0xF000 + (int)sizingAction), IntPtr.Zero);
                Native.SendMessage(new HandleRef(_hwndSource, _hwndSource.Handle),
                     (int)Native.WM.LBUTTONUP, IntPtr.Zero, IntPtr.Zero);
            }
        }
        #endregion MainCanvasDrag and Size

        #region MainCanvasWindowDragging
        protected void OnSizeNorth(object sender, MouseButtonEventArgs e)
        {
            DragSize(SizingAction.North);
        }
        protected void OnSizeSouth(object sender, MouseButtonEventArgs e)
        {
            DragSize(SizingAction.South);
        }
        /// <summary>
        /// In right-to-left layout the element on the west side appears mirrored to the east on
        /// screen, so the native sizing edge is swapped; the diagonal handlers below swap the same
        /// way.
        /// </summary>
        protected void OnSizeWest(object sender, MouseButtonEventArgs e)
        {
            DragSize(this.FlowDirection == FlowDirection.RightToLeft ? SizingAction.East : SizingAction.West);  
        }
        protected void OnSizeEast(object sender, MouseButtonEventArgs e)
        {
            DragSize(this.FlowDirection == FlowDirection.RightToLeft ? SizingAction.West : SizingAction.East);
        }
        protected void OnSizeNorthWest(object sender, MouseButtonEventArgs e)
        {
            DragSize(this.FlowDirection == FlowDirection.RightToLeft ? SizingAction.NorthEast : SizingAction.NorthWest);  
        }
        protected void OnSizeNorthEast(object sender, MouseButtonEventArgs e)
        {
            DragSize(this.FlowDirection == FlowDirection.RightToLeft ? SizingAction.NorthWest : SizingAction.NorthEast);
        }
        protected void OnSizeSouthWest(object sender, MouseButtonEventArgs e)
        {
            DragSize(this.FlowDirection == FlowDirection.RightToLeft ? SizingAction.SouthEast : SizingAction.SouthWest);  
        }
        protected void OnSizeSouthEast(object sender, MouseButtonEventArgs e)
        {
            DragSize(this.FlowDirection == FlowDirection.RightToLeft ? SizingAction.SouthWest : SizingAction.SouthEast);  
        }

        /// <summary>
        /// Shell windows on Vista or newer return at once; otherwise a left double-click toggles
        /// maximize when _allowsDoubleClickMaximize is set, and any other press starts a window
        /// drag.
        /// </summary>
        internal void OnDragMove(object sender, MouseButtonEventArgs e)
        {
            if((this is ShellWindow) && UiUtil.IsOSVistaOrNewer)
            {
                //no DragMove used on Vista
                return;
            }

            Native.RECT rect;
            Native.GetWindowRect(HWND, out rect);

            if (e.ChangedButton == MouseButton.Left && e.ClickCount == 2 && _allowsDoubleClickMaximize)
            {
                OnMaximizeClicked(sender, e);
            }
            else
            {
                this.DragMove();
            }
        }
        #endregion MainCanvasWindowDragging

        #region IScreenshotWindow Members

        /// <summary>
        /// A minimized window is restored to Normal instead of being activated; any other state
        /// just activates.
        /// </summary>
        public void ActivateWindow() 
        {
            if (this.WindowState != WindowState.Minimized)
            { 
                this.Activate();
            }
            else
            { 
                this.WindowState = WindowState.Normal;
            }
        }

        /// <summary>
        /// Queues JustClose on the UI thread, so it can be called from any thread and returns
        /// before the window closes.
        /// </summary>
        public void CloseWindow()
        {
            UI.Thread.BeginRun(
                delegate(TaskState state, object[] args)
                {
                    JustClose(false);
                });
        }
        public string GetTitle()
        {
            return this.Title;
        }

        /// <summary>
        /// Always the empty string for canvas windows.
        /// </summary>
        public string GetSortCriterium()
        {
            return "";
        }

        public IntPtr GetHWND()
        {
            return this.HWND;
        }

        /// <summary>
        /// Canvas windows never count as standalone, so ConfirmDirtyWindows never lists them as
        /// standalone windows.
        /// </summary>
        public bool IsStandaloneWindow
        {
            get 
            {
                return false;
            }
        }

        bool _mouseCaptured = false;
        bool _isDefering;
        const int MONITOR_DEFAULTTONEAREST = 2;
        const int MONITORINFOF_PRIMARY = 1;
        WindowState _previousState;

        #endregion

        internal bool IsMouseActivated
        {
            get { return _isMouseActivated; }
        }

        /// <summary>
        /// Consumes the mouse-activation flag set by WM_MOUSEACTIVATE to set IsMouseActivated, then
        /// records this as the active window and refreshes the shadow.
        /// </summary>
        protected override void OnActivated(EventArgs e)
        {
            using (new Footprint<Ambits.Shell>(null, "[", this.GetType().Name, ": ", _titleCopy, "]"))
            {
                // Tells the focus manager a window was newly activated, on every activation.
                NWBCFocusManager.NewWindowActivated = true;

                if (!isInitialSet)
                {
                    _isInitialCanvasWindow = true;
                    isInitialSet = true;
                }
                if (_mouseActivate)
                {
                    _mouseActivate = false;
                    Log.Debug("Window " + this.Title + " activated by mouse; Animationstyle");
                    _isMouseActivated = true;
                }
                else
                {
                    WindowsFormsHostExtended wfhe = (CanvasContainer != null) ? CanvasContainer.WinHost as WindowsFormsHostExtended : null;
                    _isMouseActivated = false;
                    if (wfhe != null)
                    {
                        Log.Debug("Window " + this.Title + " activated; WinHostFocusState : " + wfhe._currentFocusState + "Animationstyle");
                    }
                }
                // The active window is recorded before base.OnActivated, so handlers of the
                // Activated event (including LastUsedCanvasWindow's) already see it.
                __activeWindow = this;
                base.OnActivated(e);
                OnRefreshShadow("Activated");
            }
        }

        /// <summary>
        /// Clears both mouse flags and the active window only if this window is still the recorded
        /// one, so a later activation of another window is not undone.
        /// </summary>
        protected override void OnDeactivated(EventArgs e)
        {
            using(new Footprint<Ambits.Shell>(null, "[", this.GetType().Name, ": ", _titleCopy, "]"))
            {
                _isMouseActivated = false;
                _mouseActivate = false;
                if (__activeWindow == this)
                {
                    __activeWindow = null;
                }

                base.OnDeactivated(e);
                // The shadow is refreshed only when some foreground window exists; with none, even
                // after the retry, the refresh is skipped.
                if(!NoActiveWindowExists_GuessTaskbarButtonWasClicked())
                {
                    OnRefreshShadow("Deactivated");
                }
            }
        }

        /// <summary>
        /// Reads the foreground window and, if none, blocks the calling thread 100 ms and reads
        /// once more. Returns true only when both reads found no foreground window.
        /// </summary>
        internal static bool NoActiveWindowExists_GuessTaskbarButtonWasClicked()
        {
            int fgWindow = Native.GetForegroundWindow();
            if(fgWindow == 0)
            {
                using(new Footprint<Ambits.Shell>("No active window detected, retrying after a short delay"))
                {
                    // delay and check again
                    System.Threading.Thread.Sleep(100);
                    fgWindow = Native.GetForegroundWindow();
                }
            }
            Log.Verbose(string.Format("ActiveWindow: {0:x4} {1} - {2}", fgWindow, Native.GetWindowClassName((IntPtr)fgWindow), Native.GetWindowTitle((IntPtr)fgWindow)));

            return fgWindow == 0;
        }

        /// <summary>The screen that holds the (larger part of the) window.</summary>
        internal Forms.Screen GetCurrentScreen()
        {
            // Delegates to the GetScreen extension for this window.
            return this.GetScreen();
        }

        /// <summary>Lets a running screen reader read the text out (a live region change of the window).</summary>
        internal void AnnounceTextToScreenReader(string text)
        {
            // Assertive live setting plus a name change and a LiveRegionChanged event make a
            // screen reader speak the text; the window's automation name stays set to that text
            // afterwards.
            System.Windows.Automation.AutomationProperties.SetLiveSetting(this, System.Windows.Automation.AutomationLiveSetting.Assertive);
            System.Windows.Automation.AutomationProperties.SetName(this, text);
            var peer = System.Windows.Automation.Peers.UIElementAutomationPeer.CreatePeerForElement(this);
            peer?.RaiseAutomationEvent(System.Windows.Automation.Peers.AutomationEvents.LiveRegionChanged);
        }

        protected override void OnGotFocus(RoutedEventArgs e)
        {
            using(new Footprint<Ambits.Shell>(null, "[", this.GetType().Name, ": ", _titleCopy, "]"))
            {    
                base.OnGotFocus(e);
            }
        }

        protected override void OnInitialized(EventArgs e)
        {
            using(new Footprint<Ambits.Shell>())
            {
                base.OnInitialized(e);
            }
        }


        /// <summary>
        /// Static, so only the first activated canvas window in the process gets
        /// _isInitialCanvasWindow.
        /// </summary>
        private static bool isInitialSet;

        /// <summary>
        /// Loads window's position, size and window state, assigns them and returns corresponding window state.
        /// </summary>
        internal WindowState RestoreWindowState(String persistenceIdentifier)
        {
            using (Footprint<Ambits.Shell> footprint = new Footprint<Ambits.Shell>(null, "persistenceIdentifier=", persistenceIdentifier))
            {
                // Stored before loading so OnClosing persists under the same key even if restoring
                // fails.
                PersistenceIdentifier = persistenceIdentifier;
                try
                {
                    WindowRestoreState windowRestoreState = App.SETTINGS.GetRestoreState(persistenceIdentifier);
                    if (windowRestoreState == null)
                    {
                        Log.Verbose("No window restore state persisted.");
                        // Subclasses can supply defaults; if there are none, nothing about the
                        // window is changed and Normal is returned.
                        windowRestoreState = DefaultWindowRestoreState();
                        if (windowRestoreState == null)
                        {
                            footprint.SetResult("Neither persisted nor default window restore state available.");
                            return WindowState.Normal;
                        }
                    }
                    Rect windowRect = windowRestoreState.Rect;
                    // Bounds are fitted to the owner's screen, or without an owner to the screen
                    // holding the saved rectangle.
                    System.Windows.Forms.Screen screen = this.Owner != null ? this.Owner.GetScreen() : windowRect.GetScreen();
                    // An ownerless window that is centered on screen uses the screen under the
                    // mouse cursor, found with a 5x5 rectangle at the cursor.
                    if (this.WindowStartupLocation == WindowStartupLocation.CenterScreen && this.Owner == null)
                    {
                        Native.POINT ptMouseCursor = new Native.POINT();
                        Native.GetCursorPos(ref ptMouseCursor);
                        Rect rectMouseCursorDimension = new Rect(new Point(ptMouseCursor.x, ptMouseCursor.y), new Size(5, 5));
                        screen = rectMouseCursorDimension.GetScreen();
                    }
                    Rect adaptedRect = windowRect.EnsureCompletelyVisible(screen);
                    windowRestoreState.Rect = adaptedRect;
                    footprint.SetResult(windowRestoreState);

                    CanvasWindow window = this;
                    double left = adaptedRect.Left;
                    double top = adaptedRect.Top;
                    // Cascades by 30 units while another canvas window sits at that point.
                    // Example: saved (100,100) with windows at (100,100) and (130,130) ends at
                    // (160,160).
                    while (CoreUiUtil.FindCanvasWindowAt(left, top) != null)
                    {
                        left += 30;
                        top += 30;
                    }
                    Log.Verbose("Setting Top=" + adaptedRect.Top);
                    window.Top = top;
                    Log.Verbose("Setting Left=" + adaptedRect.Left);
                    window.Left = left;
                    WindowState windowState = windowRestoreState.windowState;
                    // Before the window is loaded the state is applied when the source is
                    // initialized.
                    if (window.IsLoaded)
                    {
                        Log.Verbose("Setting WindowState=" + windowState);
                        window.WindowState = windowState;
                    }
                    else
                    {
                        Log.Verbose("Delay until loaded: Setting WindowState=" + windowState);
                        window.SourceInitialized += (object sender, EventArgs evArgs) =>
                            {
                                window.WindowState = windowState;
                            };
                    }
                    Log.Verbose("Setting Width=" + adaptedRect.Width);
                    window.Width = adaptedRect.Width;
                    Log.Verbose("Setting Height=" + adaptedRect.Height);
                    window.Height = adaptedRect.Height;
                    return windowState;
                }
                catch (Exception ex)
                {
                    Log.LogException(ex, "Failed to restore window settings");
                    footprint.SetResult(ex.Message);
                    return WindowState.Normal;
                }
            }
        }

        internal virtual WindowRestoreState DefaultWindowRestoreState()
        {
            return null;
        }

        /// <summary>
        /// Raised by OnRefreshShadow on activation, deactivation, state, location and size changes;
        /// listeners redraw the window's shadow.
        /// </summary>
        internal event EventHandler RefreshShadow;

        private void OnRefreshShadow(string reason)
        {
            using (new Footprint<Ambits.Shell>("OnRefreshShadow: " + reason))
            {
                if (RefreshShadow != null)
                {
                    RefreshShadow(this, new EventArgs());
                }
            }
        }

        /// <summary>
        /// Explicit interface events forward to the window's own Closing and SizeChanged events, so
        /// subscribers are attached to the WPF window.
        /// </summary>
        event CancelEventHandler IScreenshotWindow.Closing
        {
            add
            {
                Closing += value;
            }
            remove
            {
                Closing -= value;
            }
        }

        event SizeChangedEventHandler IScreenshotWindow.SizeChanged
        {
            add
            {
                SizeChanged += value;
            }
            remove
            {
                SizeChanged -= value;
            }
        }

        /// <summary>
        /// Closes the window if not yet closed, then disposes the canvas container whether or not
        /// it was closed here.
        /// </summary>
        internal void PhysicallyCloseWindow()
        {
            using(new Footprint<Ambits.Shell>())
            {
                CanvasWindow window = this;
                if(!window.IsClosed)
                {
                    window.Close();
                }
                if(window.CanvasContainer != null)
                {
                    window.CanvasContainer.DisposeCore();
                }
            }
        }

        WindowState IScreenshotWindow.WindowState
        {
            get
            {
                return this.WindowState;
            }
            set
            {
                this.WindowState = value;
            }
        }

        private static void SystemParameters_StaticPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            EnsureStandardPopupAlignment();
        }

        /// <summary>
        /// When the system menu drop alignment is set, menus and popups open toward the other side;
        /// writing false to the private SystemParameters field restores standard alignment. If the
        /// field does not exist, nothing changes.
        /// </summary>
        private static void EnsureStandardPopupAlignment()
        {
            if (SystemParameters.MenuDropAlignment && _menuDropAlignmentField != null)
            { 
                _menuDropAlignmentField.SetValue(null, false);  
            }
        }

        /// <summary>
        /// Static field initializers run before the static constructor body, so this lookup is
        /// ready when the static constructor calls EnsureStandardPopupAlignment.
        /// </summary>
        private static readonly FieldInfo _menuDropAlignmentField = typeof(SystemParameters).GetField("_menuDropAlignment", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static);

        /// <summary>
        /// Applies the alignment once when the type is first used and again after every system
        /// parameter change, since such a change can bring the setting back.
        /// </summary>
        static CanvasWindow()
        {
            EnsureStandardPopupAlignment();
            SystemParameters.StaticPropertyChanged += new PropertyChangedEventHandler(SystemParameters_StaticPropertyChanged);
        }

        #region pending statuses
  
        /// <summary>
        /// Finishes every pending status; the loop runs over a copy so it is unaffected if
        /// Finished() changes _pendingStatuses, and the list is cleared at the end.
        /// </summary>
        internal void ClearPendingStatuses()
        {
            List<UiStatus> list = new List<UiStatus>(_pendingStatuses);
            foreach (UiStatus status in list)
            {
                status.Finished();
            }
            _pendingStatuses.Clear();
        }

        #endregion pending statuses

        /// <summary>
        /// True from OnClosing on; reset to false only when CanvasWindow_Closing cancels the close.
        /// </summary>
        internal Boolean _isClosed = false;

        /// <summary>
        /// Subclasses enable this to let a left double-click in OnDragMove toggle maximize.
        /// </summary>
        protected Boolean _allowsDoubleClickMaximize = false;

        /// <summary>
        /// Raw flag set by WM_MOUSEACTIVATE and consumed on the next activation or deactivation.
        /// </summary>
        private Boolean _mouseActivate = false;
        private Boolean _isMouseActivated = false;

        #region HasDropshadow
        /// <summary>
        /// Is window drop shadow or not.
        /// </summary>
        [Category("Appearance")]
        [Description("Indicates has window drop shadow or not.")]
        public bool HasDropShadow
        {
            get { return (bool)GetValue(HasDropShadowProperty); }
            set { SetValue(HasDropShadowProperty, value); }
        }

        // Using a DependencyProperty as the backing store for HasDropShadow
        public static readonly DependencyProperty HasDropShadowProperty =
            DependencyProperty.Register("HasDropShadow",
            typeof(bool), typeof(Window),
            new FrameworkPropertyMetadata(true, FrameworkPropertyMetadataOptions.None, OnHasDropShadowChanged));
        
        /// <summary>
        /// Forwards the static change callback to the instance overridable; it assumes the object
        /// is a CanvasWindow.
        /// </summary>
        private static void OnHasDropShadowChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            CanvasWindow window = (CanvasWindow) obj;
            window.OnHasDropShadowChanged((bool)e.OldValue, (bool)e.NewValue);
        }

        protected virtual void OnHasDropShadowChanged(bool oldHasDropShadow, bool newHasDropShadow)
        {
            if (newHasDropShadow && this.IsSourceInitialized)
            {
                _ = UiUtil.IsRunningInRemoteAppMode;
            }
        }
        #endregion HasDropshadow
    }
}
