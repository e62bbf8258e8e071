using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.core.implementation.ui.windows.CustomChrome;
using dramevel.nw.nwbc.httpruntime.login.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.win32;
using System;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Input;
using System.Windows.Interop;

namespace dramevel.nw.nwbc.core.implementation.ui.windows
{
    /// <summary>
    /// A window to display the application logon screen. The login window is show after application startup and after
    /// selecting a changeable production system. If no logon is required or all authentification challenges are done in
    /// the background than no logon window will be shown.
    /// </summary>
    public partial class LoginScreen : CustomChromeWindow, ILoginUi
    {
        /// <summary>
        /// 'Close'
        /// </summary>
        public static string SH_WINDOW_CLOSE = Translation.Get(NwbcTextID.SH_WINDOW_CLOSE);

        /// <summary>
        /// Margin kept free at the screen border when enlarging the window
        /// </summary>
        private const int SCREEN_MARGIN = 50;

        /// <summary>
        /// Additional space added when enlarging the window
        /// </summary>
        private const int OFFSET_MARGIN = 5;

                /// <summary>
        /// State of the login process
        /// </summary>
        private LogonState _logonState = LogonState.STARTED;
                /// <summary>
        /// Initializes a new instance of the <see cref="LoginScreen"/> class.
        /// </summary>
        public LoginScreen()
        {
            // The Footprint scope brackets the whole constructor, so the trace covers component
            // creation as well as the title and handler setup.
            using (new Footprint())
            {
                InitializeComponent();
                _imClose.Click += OnCloseClicked;
                // This must follow InitializeComponent, because SetTitle writes to _title and
                // _loginControl, which are created there.
                SetTitle(Translation.Get(NwbcTextID.SH_CONNECTING_TITLE));

                this.Closed += LoginScreenClosed;
                this.KeyDown += (sender, e) =>
                {
                    // Escape counts as a user cancel: the state is set to CANCELED before Close,
                    // so the Closed handler already sees the final state.
                    if (e.Key == Key.Escape)
                    {
                        _logonState = LogonState.CANCELED;
                        this.Close();
                    }
                };
                                // The state is reset to STARTED even though the field initializer
                                // already sets it; Escape or the close button later changes it to
                                // CANCELED.
                                _logonState = LogonState.STARTED;

                Window mainwindow = System.Windows.Application.Current.MainWindow;
                // A window cannot own itself, so the owner is only set when another window is the
                // application's main window.
                if (mainwindow != this)
                {
                    this.Owner = mainwindow;
                }
            }
        }

        /// <summary>
        /// Gets or sets the logon state
        /// </summary>
        public LogonState LogonState
        {
            get { return _logonState; }
            set { _logonState = value; }
        }

                /// <summary>
        /// Fires a login end event
        /// </summary>
        /// <param name="status">The login status</param>
        private void FireLoginEnded(ConnectionStatus status)
        {
            // The handler is read twice here, so a subscriber removed between the check and the
            // call could leave a null delegate.
            if (OnLoginEnded != null)
            {
                OnLoginEnded.Invoke(this, new LoginEventArgs(status));
            }
        }

        /// <summary>
        /// Strong event handler for login events. The ILoginUi.OnLoginEnded is a weak event handler but weak events seems
        /// not to work with attached commands in XAML.
        /// </summary>
        public event LoginEventHandler OnLoginEnded;
                /// <summary>
        /// Overrides the mechanism by which the content is positioned and gets to know when Content becomes ready to display.
        /// Close the NwbcCore splash
        /// </summary>
        /// <param name="e">Event args</param>
        protected override void OnContentRendered(EventArgs e)
        {
            using (new Footprint())
            {
                // The splash is closed only once this window has rendered its content, so the
                // screen never shows neither one.
                App.CloseSplash();
                base.OnContentRendered(e);
            }
        }
                /// <summary>
        /// Gets the width, in device pixels, of the element.
        /// </summary>
        internal int ActualPixelWidth { get; private set; }
        /// <summary>
        /// Gets the height, in device pixels, of the element.
        /// </summary>
        internal int ActualPixelHeight { get; private set; }

                /// <summary>
        /// Gets or sets the window handle.
        /// </summary>
        public IntPtr Hwnd
        {
            get
            {
                return _hwnd;
            }

            set
            {
                _hwnd = value;
            }
        }

        /// <summary>
        /// Reference to the window source.
        /// </summary>
        internal HwndSource _hwndSource;
        /// <summary>
        /// Window handle.
        /// </summary>
        IntPtr _hwnd;

        /// <summary>
        /// Are the window source initialized?
        /// </summary>
        internal bool IsSourceInitialized
        {
            get { return _hwndSource != null; }
        }

        /// <summary>
        /// Gets called when the source is initialized.
        /// </summary>
        /// <param name="e"></param>
        protected override void OnSourceInitialized(EventArgs e)
        {
            // This runs before the handle is taken and before the base call, so the window is
            // moved fully onto a screen before it is first shown.
            UiUtil.EnsureCompletelyVisible(this);

            WindowInteropHelper wih = new WindowInteropHelper(this);
            // FromHwnd can return null, in which case Hwnd stays unset and IsSourceInitialized
            // stays false.
            _hwndSource = HwndSource.FromHwnd(wih.Handle);
            if (_hwndSource != null)
            {
                Hwnd = _hwndSource.Handle;
            }

                        base.OnSourceInitialized(e);
        }

        /// <summary>
        /// Sets the window title and passes it on to the login control.
        /// </summary>
        /// <param name="title">The new title</param>
        public void SetTitle(string title)
        {
            // A null title is treated as empty, and surrounding whitespace is trimmed, so the
            // caption label, the window title and the login control all get the same text.
            if (title == null) title = "";
            title = title.Trim();
            _title.Content = title;
            Title = title;

            _loginControl.WindowTitle = Title;
        }

        /// <summary>
        /// Gets the login control of this window.
        /// </summary>
        /// <returns>The login control</returns>
        public ILoginControl GetLoginControl()
        {
            return _loginControl;
        }

        /// <summary>
        /// Creates and initializes a new web browser instance. Must be called after the window handle exists!
        /// </summary>
        public void CreateBrowser()
        {
            // Handlers are attached before CreateBrowser so that no early load, start or cancel
            // event is missed. Each call adds them again, so this should be called once per
            // window.
            _loginControl.LoginPageLoaded += (sender, e) =>
            {
                AdjustWindowSize();
            };
            _loginControl.OnLoginProcessStarted += OnLoginProcessStarted;
            _loginControl.OnLoginCancelled += OnLogonCancelled;
            _loginControl.CreateBrowser();
        }

        /// <summary>
        /// Signals that the login process was started and we now need to wait for a response.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnLoginProcessStarted(object sender, EventArgs e)
        {
            // The control may raise this event off the UI thread, so the title change is queued on
            // the UI thread.
            UI.Thread.BeginRun(delegate(TaskState state, object[] args)
            {
                SetTitle(Translation.Get(NwbcTextID.SH_LOG_ON_TO_TITLE, _loginControl.LoginData.ConnectionName));
            });
        }

        /// <summary>
        /// Called if the user aborts the login process.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnLogonCancelled(object sender, LoginCanceledEventArgs e)
        {
            // The reason is stored on the connection status before closing, so the status reported
            // from the Closed handler carries it.
            _loginControl.LoginData.Connection.Status.Details = e.Reason;

            // Close window
            UI.Thread.BeginRun(delegate(TaskState state, object[] args)
            {
                // The close is delayed by 200 ms, as the text passed with it states, so the
                // browser can shut down before the window goes.
                this.Close();
            }, 200, "Delay close to give IE a chance to gracefully die. Otherwise navigation will be done in external(!) IE.");
        }

        /// <summary>
        /// Resets redundant WebBrowser instance
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void LoginScreenClosed(object sender, EventArgs e)
        {
            // The browser is destroyed before the end event fires, so subscribers never see a live
            // browser on a closed window.
            _loginControl.DestroyBrowser();
            _hwndSource = null;

            // OnLoginEnded is not a weak event, weak events seems
            // not to work with attached commands in XAML.
            FireLoginEnded(_loginControl.LoginData.Connection.Status);
        }

        /// <summary>
        /// Close the window, cancel the login process.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnCloseClicked(object sender, RoutedEventArgs e)
        {
            // Same cancel path as Escape: the state is set first, then Close raises Closed, which
            // reports the status.
            _logonState = LogonState.CANCELED;
            this.Close();
        }

        /// <summary>
        /// Ask the login control about the desired content size, adjust the side of the login window accordingly
        /// </summary>
        private async void AdjustWindowSize()
        {
            // The await returns on the captured context, and the resize is still queued through
            // UI.Thread so it runs on the UI thread.
            System.Drawing.Size scrollSize = await _loginControl.GetScrollSize();

            UI.Thread.BeginRun(delegate(TaskState state, object[] args)
            {
                using (Footprint f = new Footprint())
                {
                    string result = "";
                    try
                    {
                        // Once logged in, the page is no longer the login page, so its scroll size
                        // is ignored.
                        if (_loginControl.IsLoggedIn)
                        {
                            // No more login page displayed -> no more resizing needed, login page may contain weird content size :)
                            return;
                        }

                        Screen screen = Screen.FromHandle(UiUtil.GetHwnd(this));
                        if (_windowsFormsHost != null)
                        {
                            // handle width

                            double deltaWidth = UiUtil.FromDevicePixels(scrollSize.Width) - _canvas.ActualWidth;
                            if (deltaWidth > 0)
                            {
                                double newWidth = this.ActualWidth + deltaWidth + OFFSET_MARGIN;
                                // The width is capped at the screen's working-area width minus 50
                                // device pixels. Example: a 1920 px wide work area caps the width
                                // at 1870 px, converted to DIPs.
                                newWidth = Math.Min(newWidth, UiUtil.FromDevicePixels(screen.WorkingArea.Width - SCREEN_MARGIN));

                                // The delta is recomputed after the cap, so centring uses the
                                // growth that actually happened: moving Left by half of it keeps
                                // the window centred.
                                deltaWidth = newWidth - this.ActualWidth;
                                Width = newWidth;
                                Left = Left - deltaWidth / 2.0;
                                result += " NewWidth=" + newWidth;
                            }

                            // handle height
                            double deltaHeight = UiUtil.FromDevicePixels(scrollSize.Height) - _canvas.ActualHeight;
                            if (deltaHeight > 0)
                            {
                                double newHeight = this.ActualHeight + deltaHeight + OFFSET_MARGIN;
                                // The same cap applies to height. Example: a 1040 px high work
                                // area allows at most 990 px.
                                newHeight = Math.Min(newHeight, UiUtil.FromDevicePixels(screen.WorkingArea.Height - SCREEN_MARGIN));

                                deltaHeight = newHeight - this.ActualHeight;
                                Height = newHeight;
                                // Top moves up by half the growth so the window grows evenly above
                                // and below.
                                Top = Top - deltaHeight / 2.0;
                                result += " NewHeight=" + newHeight;
                            }

                            Native.RECT rect;
                            Native.GetWindowRect(Hwnd, out rect);

                            Log.Verbose(new object[] { "HTML/canvas delta size: ", deltaWidth, "x", deltaHeight });
                        }

                        // A result is recorded on the footprint only if the width or height
                        // actually changed.
                        if (result.IsSet())
                            f.SetResult(result);
                    }
                    catch (Exception e)
                    {
                        // Resize failures are logged and swallowed; the window keeps its current
                        // size.
                        Log.LogException(e, "Failed to resize window according to desired browser size");
                    }
                }
            });
        }

        /// <summary>
        /// Identifies the <see cref="HasDropShadow"/> dependency property.
        /// </summary>
        public static readonly DependencyProperty HasDropShadowProperty =
            DependencyProperty.Register(
                "HasDropShadow",
                typeof(bool),
                typeof(LoginScreen),
                new FrameworkPropertyMetadata(true, FrameworkPropertyMetadataOptions.None, new PropertyChangedCallback(OnHasDropShadowChanged)));

        /// <summary>
        /// Gets or sets if window draws drop shadow or not.
        /// </summary>
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.Description("Indicates has window drop shadow or not.")]
        public bool HasDropShadow
        {
            get
            {
                return (bool)GetValue(HasDropShadowProperty);
            }
            set
            {
                SetValue(HasDropShadowProperty, value);
            }
        }

        /// <summary>
        /// Called when value of has drop shadow property changed.
        /// </summary>
        /// <param name="obj">Dependency object for which has drop shadow value was changed.</param>
        /// <param name="e">Event arguments.</param>
        private static void OnHasDropShadowChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            var window = (LoginScreen)obj;
            // The static callback forwards to a virtual instance method so subclasses can react to
            // the change. Here that method does nothing.
            window.OnHasDropShadowChanged((bool)e.OldValue, (bool)e.NewValue);
        }

        /// <summary>
        /// Called when value of has drop shadow property changed.
        /// </summary>
        /// <param name="oldHasDropShadow">Previous value of has drop shadow property.</param>
        /// <param name="newHasDropShadow">New value of has drop shadow property.</param>
        protected virtual void OnHasDropShadowChanged(bool oldHasDropShadow, bool newHasDropShadow)
        {
        }

        /// <summary>
        /// Registers an OnMouseDown handler for dragging the window
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        internal void OnDragMove(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // if we aren't on Vista or higher call the default DragMove()
            if (!UiUtil.IsOSVistaOrNewer)
                this.DragMove();
        }

        /// <summary>
        /// Shows the window modally.
        /// </summary>
        void ILoginUi.ShowDialog()
        {
            // This blocks until the window closes; Escape, the close button and a logon cancel all
            // end it through Close.
            this.ShowDialog();
        }

        /// <summary>
        /// Closes the window.
        /// </summary>
        void ILoginUi.Close()
        {
            this.Close();
        }

        /// <summary>
        /// Occurs when the window is closed.
        /// </summary>
        event EventHandler ILoginUi.Closed
                                {
                                      add {
                    // Subscriptions are forwarded to the window's own Closed event, so they fire
                    // after LoginScreenClosed, which was attached in the constructor.
                    this.Closed += value;
                }
                                      remove {
                    this.Closed -= value;
                }
                            }

    }
}
