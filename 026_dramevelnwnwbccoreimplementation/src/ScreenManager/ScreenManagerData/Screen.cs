/*
 * Tracks one application window as a screen: it mirrors the window's title and size, keeps its
 * handle, and captures bitmap screenshots of it on demand. Assigning CorrespondingWindow hooks up
 * bindings and size events. A size or side-panel change marks the screen dirty and restarts a
 * dispatcher timer, and when the countdown runs out UpdateExistent takes or refreshes the
 * screenshot. EnsureCompletelyVisible and PutToPreviousPosition work as a pair: the first makes a
 * minimized or off-screen window capturable and records what it changed, and the second restores
 * it. Parent and child links live in Relationships, and Dispose detaches the window and releases
 * the screenshots.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Windows;
using System.Windows.Interop;
using dramevel.nw.nwbc.uiutil.api;
using System.Windows.Threading;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.util.info;
using dramevel.nw.nwbc.util.win32;
using System.Windows.Data;
using dramevel.nw.nwbc.uiutil.implementation;
using System.Collections.ObjectModel;
using System.Xml.Linq;

namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerData
{
    /// <summary>
    /// Represents a Screen.
    /// </summary>
    public class Screen : DependencyObject, INotifyPropertyChanged, IEquatable<Screen>, IDisposable
    {   
        /// <summary>
        /// Upper bound on stored history screenshots; when the history already holds this many, the
        /// oldest entry is removed before a new one is added.
        /// </summary>
        private const int MAXCOUNT = 1;
        /// <summary>
        /// Win32 paint message, sent after a minimized window is restored so that it redraws before
        /// capture.
        /// </summary>
        private const int WM_PAINT = 0x000F;
        // Variables that encapsulate the values

        // Private members
        private ScreenState _state = ScreenState.Dead;
        /// <summary>
        /// Debounce timer for screenshot capture; it is created in the constructor and started only
        /// by MakeScreenShot.
        /// </summary>
        private DispatcherTimer _timer = null;
        private IntPtr _handle = IntPtr.Zero;
        /// <summary>
        /// Passed as the saveHistory flag on the next capture in UpdateExistent, then reset to
        /// false.
        /// </summary>
        private bool _isNew = true;
        private FlashbackScreenCollection _flashbackScreenshots = new FlashbackScreenCollection();
        private RelationshipCollection _relationships = new RelationshipCollection();
        /// <summary>
        /// Starts true, so the first UpdateExistent after a handle is known takes a screenshot.
        /// </summary>
        private bool _isDirty = true;
        
        /// <summary>
        /// Remaining delay before the pending capture; MakeScreenShot sets it to 1000 ms and each
        /// timer tick subtracts the 50 ms interval.
        /// </summary>
        private static TimeSpan __countdown = TimeSpan.FromMilliseconds(100);

        /// <summary>
        /// Evaluated once per type; when it is true, EnsureCompletelyVisible skips the visibility
        /// check and the move.
        /// </summary>
        private static readonly bool __isRunningOnXp = WindowsVersion.INSTANCE.OsArchitecture == OsArchitecture.XP;

        public Screen()
        {
            // Each construction gets a fresh GUID, so two distinct Screen objects never compare
            // equal through IEquatable<Screen>.
            _guid = Guid.NewGuid();

            // Send is the highest dispatcher priority, so ticks run ahead of other queued
            // dispatcher work.
            _timer = new DispatcherTimer(DispatcherPriority.Send);
            _timer.Tick += OnTimerTick;
            // With a 1000 ms countdown and this 50 ms interval, a capture fires after about 20
            // ticks if MakeScreenShot is not called again.
            _timer.Interval = TimeSpan.FromMilliseconds(50);
        }

        /// <summary>
        /// Registered as a dependency property so it can be bound one-way to the window's
        /// ActualWidth in RegisterListener; it stays 0 until a window is attached.
        /// </summary>
        public static readonly DependencyProperty WidthProperty =
            DependencyProperty.Register("Width", typeof(double), typeof(Screen), new FrameworkPropertyMetadata((double)0, FrameworkPropertyMetadataOptions.None));

        public static readonly DependencyProperty HeightProperty =
            DependencyProperty.Register("Height", typeof(double), typeof(Screen), new FrameworkPropertyMetadata((double)0, FrameworkPropertyMetadataOptions.None));

        #region "General Properties"
        /// <summary>
        /// Gets the state of the screen.
        /// </summary>
        public ScreenState State
        {
            get
            {
                return _state;
            }
            private set
            {
                // PropertyChanged is raised only when the value really changes.
                if (value != _state)
                {
                    _state = value;
                    OnPropertyChanged("State");
                }
            }
        }

        /// <summary>
        /// Gets the horizontal size of the screen.
        /// </summary>
        public double Width
        {
            get { return (double)GetValue(WidthProperty); }
            set { SetValue(WidthProperty, value); }
        }

        /// <summary>
        /// Gets the vertical size of the screen.
        /// </summary>
        public double Height
        {
            get { return (double)GetValue(HeightProperty); }
            set { SetValue(HeightProperty, value); }
        }

        /// <summary>
        /// Gets the corresponding <see cref="IScreenshotWindow"/> object.
        /// </summary>
        private IScreenshotWindow _correspondingWindow = null;
        public IScreenshotWindow CorrespondingWindow
        {
            get { return _correspondingWindow; }
            // Only two transitions change the stored window: null to a window, and a window to
            // null. Assigning a second non-null window while one is set leaves the field and its
            // listeners as they were, and only State is recomputed.
            set
            {
                if (value == null && _correspondingWindow != null)
                {
                    // Listeners are removed while the field still points at the old window,
                    // because UnregisterListener reads it to unhook the events.
                    UnregisterListener();
                    _correspondingWindow = value;
                }
                else if (value != null && _correspondingWindow == null)
                {
                    _correspondingWindow = value;
                    // Bindings and events are attached before the handle is read, so Title, Width
                    // and Height follow the window from the start.
                    RegisterListener();
                    IntPtr hwnd = _correspondingWindow.GetHWND();
                    // A zero HWND means the native window does not exist yet, and the handle is
                    // then fetched later by one of the two branches below.
                    if (hwnd != IntPtr.Zero)
                    {
                        Handle = hwnd;
                    }
                    else if (_correspondingWindow is Window)
                    {
                        (_correspondingWindow as Window).SourceInitialized += OnScreenSourceInitialized;
                    }
                    else
                    {
                        // For a window that is not a WPF Window, a one-off task on the UI thread
                        // retries GetHWND. If the HWND is still zero at that point, Handle stays
                        // zero and UpdateExistent never creates a screenshot.
                        UI.Thread.BeginRun(new Task((TaskState state, object[] args) =>
                        {
                            // The window may have been cleared between scheduling and running, so
                            // in that case the task exits without touching it.
                            if (_correspondingWindow == null)
                            {
                                return;
                            }
                            hwnd = _correspondingWindow.GetHWND();
                            if (hwnd != IntPtr.Zero)
                            {
                                Handle = hwnd;
                            }
                        }), 1000, "Delay Get HWND from IScreenShotWindow");
                    }
                }

                // Active is never set here: a null value gives Dead and any window gives Alive.
                State = (value == null) ? ScreenState.Dead : ScreenState.Alive;
            }
        }

        /// <summary>
        /// Runs only once: the handler removes itself, then copies the newly created HWND into
        /// Handle.
        /// </summary>
        private void OnScreenSourceInitialized(object sender, EventArgs e)
        {
            (_correspondingWindow as Window).SourceInitialized -= OnScreenSourceInitialized;
            Handle = _correspondingWindow.GetHWND();
        }

        /// <summary>
        /// Set when EnsureCompletelyVisible puts a minimized window into iconic capturing;
        /// PutToPreviousPosition or ExitIconicCapturing undo that and clear the flag.
        /// </summary>
        private bool _isModifiedState = false;
         /// <summary>
        /// Gets whether the screen is being captured and its state has been modified.
        /// </summary>
        public bool IsStateChanged
        {
            get { return _isModifiedState; }
        }

        /// <summary>
        /// Stops capturing and exits iconic capturing mode.
        /// </summary>
        public void ExitIconicCapturing()
        {
            // Reads the window's current HWND, so CorrespondingWindow must be set when this is
            // called.
            ExitIconicCapturing(_correspondingWindow.GetHWND());
            _isModifiedState = false;
        }
       
        /// <summary>
        /// Starts capturing and change window state.
        /// </summary>
        /// <param name="hWnd">the HWND of the window to be covered.</param>
        private static void EnterIconicCapturing(IntPtr hWnd)
        {
            // Min/max animation is turned off and a thread-static flag records it, so
            // ExitIconicCapturing turns it back on only when this method turned it off.
            if (Native.MinMaxAnimation)
            {
                Native.MinMaxAnimation = false;
                __minAnimateChanged = true;
            }

            // The original extended style is kept in the thread-static _winLong so that
            // ExitIconicCapturing can write it back.
            _winLong = Native.GetWindowLong(hWnd, Native.GWL_EXSTYLE);
            // The layered style with alpha 1 out of 255 makes the window almost fully transparent,
            // so it can be restored for capture without visibly appearing.
            Native.SetWindowLong(hWnd, Native.GWL_EXSTYLE, _winLong | Native.WS_EX_LAYERED);
            Native.SetLayeredWindowAttributes(hWnd, 0, 1, Native.LWA_ALPHA);
            // Restoring gives the window a normal size and content to paint; SendMessage is
            // synchronous, so the WM_PAINT is handled before this method returns.
            Native.ShowWindow(hWnd, Native.SHOWWINDOW.SW_RESTORE);

            Native.SendMessage(hWnd, WM_PAINT, IntPtr.Zero, IntPtr.Zero);
        }

        /// <summary>
        /// Stops capturing and change window state.
        /// </summary>
        /// <param name="hWnd">the window to be exited.</param>
        private static void ExitIconicCapturing(IntPtr hWnd)
        {
            // The window is minimized again while it is still transparent, and only afterwards
            // gets its original style back.
            Native.ShowWindow(hWnd, Native.SHOWWINDOW.SW_MINIMIZE);
            Native.SetWindowLong(hWnd, Native.GWL_EXSTYLE, _winLong);
            if (__minAnimateChanged)
            {
                Native.MinMaxAnimation = true;
                __minAnimateChanged = false;
            }
        }

        
        private bool _isMovedToBeVisible = false;
        private Point _lastPos;
		/// <summary>
		/// Thread-static: the saved style and the animation flag are kept per thread and shared by
		/// all screens captured on that thread, so Enter and Exit must run on the same thread.
		/// </summary>
		[ThreadStatic]
		private static bool __minAnimateChanged = false;
        [ThreadStatic]
        private static int _winLong;
        /// <summary>
        /// The size and position recorded by EnsureCompletelyVisible for a window that was not
        /// minimized; PutToPreviousPosition uses them.
        /// </summary>
        private Size _lastSize;
        private WindowState _lastWindowState;

        /// <summary>
        /// Ensures the Screen is captured in visible state.
        /// </summary>
        /// <returns>true if window is modified.</returns>
        public bool EnsureCompletelyVisible()
        {

            // Returns false only for a dead screen or a missing window; every other path returns
            // true, even when nothing was changed.
            if ((State == ScreenState.Dead) || (_correspondingWindow == null))
            {
                return false;
            }

            // The state before any change is kept so PutToPreviousPosition can tell whether the
            // window started minimized.
            _lastWindowState = _correspondingWindow.GetHWND().GetWindowState();


            // A minimized window is made capturable through iconic capturing. In this branch
            // _lastPos and _lastSize are not updated, which is why PutToPreviousPosition skips the
            // rectangle restore when the window began minimized.
            if (Native.IsIconic(_correspondingWindow.GetHWND()))
            {
                EnterIconicCapturing(_correspondingWindow.GetHWND());
                _isModifiedState = true;
            }
            else
            {
                Native.RECT rect = Native.GetWindowRect(_correspondingWindow.GetHWND());
                _lastPos = new Point(rect.Left, rect.Top);
                _lastSize = new Size(rect.Width, rect.Height);
            }

			// CheckIfCompletelyVisible will fail on XP. Therefore, only check on modern systems
            if(!__isRunningOnXp)
				MovetoVisiblePosition();          
           
			return true;
        }

        private void MovetoVisiblePosition()
        {
			// The window is moved only when it is not completely visible, and the flag records the
			// move so PutToPreviousPosition can move it back.
			if (!_correspondingWindow.GetHWND().CheckIfCompletelyVisible())
			{
				_isMovedToBeVisible = true;
				_correspondingWindow.GetHWND().EnsureCompletelyVisible();
			}
        }

        /// <summary>
        /// Reset to previous position.
        /// </summary>
        public void PutToPreviousPosition()
        {
            // The position is restored only if this screen moved the window and the window did not
            // start minimized, because for a minimized start the recorded rectangle is stale.
            if (_isMovedToBeVisible && _correspondingWindow != null && _lastWindowState != System.Windows.WindowState.Minimized)
            {
                _correspondingWindow.GetHWND().SetWindowSizeAndPosition(
                     new Rect(_lastPos.X, _lastPos.Y, _lastSize.Width, _lastSize.Height));
                _isMovedToBeVisible = false;
            }

            // Iconic capturing is undone after the position restore, which minimizes the window
            // again and restores its original style.
            if (_isModifiedState && _correspondingWindow != null)
            {
                ExitIconicCapturing(_correspondingWindow.GetHWND());
                _isModifiedState = false;
            }
        }

        /// <summary>
        /// Gets the window HWND of the screen.
        /// </summary>
        public IntPtr Handle
        {
            get
            {
                return _handle;
            }
            set
            {
                // PropertyChanged is raised on every assignment, even when the value is unchanged.
                _handle = value;
                OnPropertyChanged("Handle");
            }
        }

        private void OnTimerTick(object sender, EventArgs e)
        {
            // Example: after MakeScreenShot the countdown is 1000 ms. Each 50 ms tick subtracts
            // 50, so on the 20th tick it reaches 0, the timer stops and UpdateExistent(false)
            // runs, which captures only if the screen is dirty.
            __countdown -= _timer.Interval;
            if (__countdown.Ticks <= 0)
            {
                _timer.Stop();
                UpdateExistent(false);
            }
        }

        private void RegisterListener()
        {
            if (_correspondingWindow == null)
            {
                return;
            }

            // A WPF Window is tracked live through one-way bindings and events; any other window
            // type gets a single snapshot of its title and size.
            if (_correspondingWindow is Window)
            {
                Window window = _correspondingWindow as Window;

                Binding titleBinding = new Binding("Title");
                titleBinding.Source = window;
                titleBinding.Mode = BindingMode.OneWay;
                BindingOperations.SetBinding(this, TitleProperty, titleBinding);

                Binding heightBinding = new Binding("ActualHeight");
                heightBinding.Source = window;
                heightBinding.Mode = BindingMode.OneWay;
                BindingOperations.SetBinding(this, HeightProperty, heightBinding);

                Binding widthBinding = new Binding("ActualWidth");
                widthBinding.Source = window;
                widthBinding.Mode = BindingMode.OneWay;
                BindingOperations.SetBinding(this, WidthProperty, widthBinding);

                // Size changes mark the screen dirty and schedule a debounced capture.
                window.SizeChanged += OnCorrespondingWindowSizeChanged;

                // Side-panel width changes are handled the same way as a size change.
                if (window is Sidepanel.IContainSidePanel)
                {
                    (window as Sidepanel.IContainSidePanel).SidePanelWidthChanged += WindowAppearanceChanged;
                }
            }
            else
            {
                Native.RECT pos = Native.GetWindowRect(_correspondingWindow.GetHWND());
                // A null title becomes an empty string; later title changes are picked up only by
                // UpdateTitle.
                Title = _correspondingWindow.GetTitle() ?? "";
                Height = pos.Height;
                Width = pos.Width;
            }
        }

        /// <summary>
        /// Marks the screen dirty and restarts the capture countdown, with isNew false so the
        /// capture does not ask for history.
        /// </summary>
        private void WindowAppearanceChanged()
        {
            IsDirty = true;
            MakeScreenShot(false);
        }

        private void OnCorrespondingWindowSizeChanged(object sender, SizeChangedEventArgs e)
        {
            WindowAppearanceChanged();
        }

        /// <summary>
        /// Creates a new screenshot when necessary.
        /// </summary>
        internal void MakeScreenShot(bool isNew)
        {
            // Each call restarts the countdown, so a burst of changes yields one capture about
            // 1000 ms after the last call, and the isNew of the last call is the one used.
            _isNew = isNew;
            if (!_timer.IsEnabled)
            {
                _timer.Start();
            }

            __countdown = TimeSpan.FromMilliseconds(1000);
        }

        private void UnregisterListener()
        {
            // The current values are read before the bindings are cleared, because after
            // ClearBinding the property falls back to its default. Writing them back as local
            // values keeps the last known title and size once the window is detached.
            string title = Title;
            double width = Width;
            double height = Height;

            BindingOperations.ClearBinding(this, TitleProperty);
            BindingOperations.ClearBinding(this, HeightProperty);
            BindingOperations.ClearBinding(this, WidthProperty);

            Title = title;
            Width = width;
            Height = height;

            // SourceInitialized is also unhooked for the case where the window is detached before
            // its handle was ever created.
            if (_correspondingWindow is Window)
            {
                (_correspondingWindow as Window).SizeChanged -= OnCorrespondingWindowSizeChanged;
                (_correspondingWindow as Window).SourceInitialized -= OnScreenSourceInitialized;
            }

            if (_correspondingWindow is Sidepanel.IContainSidePanel)
            {
                (_correspondingWindow as Sidepanel.IContainSidePanel).SidePanelWidthChanged -= WindowAppearanceChanged;
            }
        }

        /// <summary>
        /// Gets the unique identification for the screen.
        /// </summary>
        public Guid GUID
        {
            get { return _guid; }
        }

        private Guid _guid;

        /// <summary>
        /// Gets or sets the title of the screen.
        /// </summary>
        public static readonly DependencyProperty TitleProperty =
            DependencyProperty.Register("Title", typeof(string), typeof(Screen), new UIPropertyMetadata(""));

        public string Title
        {
            get
            {
                return (string)GetValue(TitleProperty);
            }
            // Title is a dependency property, so this setter raises PropertyChanged explicitly.
            // Values that arrive through the binding set in RegisterListener bypass this setter
            // and raise no PropertyChanged.
            set
            {
                SetValue(TitleProperty, value);
                OnPropertyChanged("Title");
            }
        }

        internal void UpdateTitle()
        {
            // Only windows that are not a WPF Window are polled here, since a WPF Window's title
            // already arrives through the binding.
            if (ScreenManager.IsActive)
            {
                if (State == ScreenState.Dead)
                {
                    return;
                }

                if (CorrespondingWindow != null && !(CorrespondingWindow is Window))
                {
                    Title = _correspondingWindow.GetTitle() ?? "";
                }
            }
        }
        #endregion "General Properties"

	#region "Screen capturing"
        /// <summary>
        /// Gets the current screenshot of the screen.
        /// </summary>
        private Screenshot _currentScreenshot = null;
        public Screenshot CurrentScreenshot
        {
            get { return _currentScreenshot; }
            private set
            {
                _currentScreenshot = value;
                OnPropertyChanged("CurrentScreenshot");
            }
        }

        /// <summary>
        /// Take a screenshot of the screen. If the <c>saveHistory</c> is <c>true</c> then
        /// the current screenshot is stored into the screenshot collection.
        /// </summary>
        /// <param name="saveHistory">Specifies whether to store the current screenshot.</param>
        private void CreateScreenshot(bool saveHistory)
        {
            // Saving the history is currently switched off.
            saveHistory = false;

            // A dead screen keeps its last screenshot.
            if (State == ScreenState.Dead)
            {
                return;
            }

            if (_currentScreenshot != null && saveHistory)
            {
                if (_flashbackScreenshots.Count == MAXCOUNT)
                {
                    _flashbackScreenshots.RemoveAt(0);
                }
                _flashbackScreenshots.Add(_currentScreenshot);
            }

            // Replaces the current screenshot with a new capture of the window, and the property
            // setter notifies listeners.
            CurrentScreenshot = Screenshot.CreateScreenshot(_correspondingWindow);
        }

        internal void CreateScreenshotOnClosing()
        {
            // Captures a final screenshot whenever a window is still attached, without checking
            // State or the capture-allowed switch.
            if (_correspondingWindow != null)
            {
                CurrentScreenshot = Screenshot.CreateScreenshot(_correspondingWindow);
            }
        }
        internal void CreateNewScreenshot(bool saveHistory)
        {
            // The manager-wide switch gates every capture path except CreateScreenshotOnClosing.
            if (!ScreenManager.__IsAllowedCaptureScreenshots)
            {
                return;
            }

            CreateScreenshot(saveHistory);
        }

        internal void UpdateExistent(bool force)
        {
            if (!ScreenManager.__IsAllowedCaptureScreenshots)
            {
                return;
            }

            // A capture needs the screen to be dirty or force to be set, and
            // ScreenManager.IsActive to be true. A screen that fails any of these checks keeps
            // IsDirty unchanged, so a later call can still capture.
            if ((IsDirty || force) && ScreenManager.IsActive)    
            {
                if (State == ScreenState.Dead)
                {
                    return;
                }

                //in case of local window screens which are still active, streaming might not have worked, so we always need a new screenshot
                if (CorrespondingWindow is CanvasWindow && _currentScreenshot != null)
                {
                    // For a canvas window that already has a screenshot, the same Screenshot
                    // object gets a new bitmap in place, so its own PropertyChanged fires instead
                    // of CurrentScreenshot's.
                    _currentScreenshot.Update(_correspondingWindow);
                    IsDirty = false;
                }
                else
                {
                    // Without a handle nothing is captured and IsDirty stays true, so the next
                    // timer-driven update tries again.
                    if (Handle != IntPtr.Zero)
                    {
                        // _isNew is used as the saveHistory flag and then reset, so only the first
                        // capture after MakeScreenShot(true) asks for history.
                        CreateNewScreenshot(_isNew);
                        _isNew = false;
                        IsDirty = false;
                    }
                }
            }
        }
        #endregion "Screen capturing"

	    #region "Screen Management helper"
        public Screen Parent
        {
            get;
            set;
        }

        public bool IsRoot
        {
            get;
            set;
        }
        #endregion "Screen Management helper"

        #region Screen Management implementation
        /// <summary>
        /// Gets a list of child screens.
        /// </summary>
        public Collection<Screen> Children
        {
            get
            {
                // The collection is built fresh from the Child relationships on each read, so
                // adding or removing items in it does not change Relationships.
                Collection<Screen> list = new Collection<Screen>();
                foreach (Relationship relationship in _relationships)
                {
                    if (relationship.RelationshipType == RelationshipType.Child)
                    {
                        list.Add(relationship.RelationTo);
                    }
                }
                return list;
            }
        }

        public bool HasScreenChildren
        {
            get
            {
                // Stops at the first Child relationship without building a list.
                foreach (Relationship relationship in _relationships)
                {
                    if (relationship.RelationshipType == RelationshipType.Child)
                    {
                        return true;
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// History screenshots of certain time interval along the screen history starting from a start screen.
        /// </summary>
        public FlashbackScreenCollection Screenshots
        {
            get { return _flashbackScreenshots; }
            private set { _flashbackScreenshots = value; }
        }

        /// <summary>
        /// List of relation registered on Screen
        /// <see cref="RelationshipCollection"/> implementation.
        /// </summary>
        public RelationshipCollection Relationships
        {
            get { return _relationships; }
            // Replacing this collection drops all existing parent and child links of the screen.
            set { _relationships = value; }
        }

        /// <summary>
        /// Gets or sets whether screen needs updating screenshot.
        /// </summary>
        public bool IsDirty
        {
            get { return _isDirty; }
            set { _isDirty = value; }
        }
        #endregion

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        public void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        #region IEquatable<Screen> Members

        bool IEquatable<Screen>.Equals(Screen screen)
        {
            // Implemented explicitly, so it is reached through IEquatable<Screen>, for example by
            // the default equality comparer that ScreenCollection.Contains uses. It compares GUIDs
            // and throws on a null argument.
            return GUID == screen.GUID;
        }

        #endregion


        /// <summary>
        /// State of the screen object.
        /// </summary>
        public enum ScreenState
        {
            /// <summary>
            /// Screen alive.
            /// </summary>
            Alive = 1,
            /// <summary>
            /// Screen dead.
            /// </summary>
            Dead = 2,
            /// <summary>
            /// Screen active.
            /// </summary>
            Active = 3
        }

        #region IDisposable Members

        private bool alreadyDisposed = false;

        //Destructor
        ~Screen()
        {
            // The finalizer path releases nothing; it only marks the screen as disposed.
            Dispose(false);
        }

        /// <summary>
        /// Releases all in use resources.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
        }

        /// <summary>
        /// Releases all in use resources.
        /// </summary>
        /// <param name="isDisposing">Specifies whether it is really disposing or finalizing.</param>
        protected virtual void Dispose(Boolean isDisposing)
        {
            //Execute dispose when it was not called before
            if (!alreadyDisposed)
            {
                // Managed cleanup runs only on an explicit Dispose call.
                if (isDisposing)
                {
                    if (_correspondingWindow != null)
                    {
                        // Goes through the property setter, so the listeners and bindings are
                        // removed and State becomes Dead.
                        CorrespondingWindow = null;
                    }

                    //Release timer
                    if (_timer != null)
                    {
                        _timer.Stop();
                        // After this the timer is null, so MakeScreenShot must not be called on a
                        // disposed screen.
                        _timer = null;
                    }

                    //Release current screenshot
                    if (CurrentScreenshot != null)
                    {
                        CurrentScreenshot.Dispose();
                        CurrentScreenshot = null;
                    }

                    //Release screen shot collection
                    foreach (Screenshot _screenshot in _flashbackScreenshots)
                    {
                        _screenshot.Dispose();
                    }

                    _flashbackScreenshots.Clear();
                    _flashbackScreenshots.CurrentScreenshot = null;
                    // After disposal, Screenshots returns null.
                    _flashbackScreenshots = null;
                    _relationships.Clear();
                }
            }
            // Set on both paths, so a second Dispose, or a finalizer that runs after Dispose, does
            // nothing.
            alreadyDisposed = true;
        }

        #endregion
    }
}
