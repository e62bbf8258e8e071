/*
 * Gives each browser tab of a ShellWindow its own taskbar entry by registering a small WinForms
 * proxy form through NwbcTaskbar.Instance.TaskbarList. Ordinary tab items tell DWM they draw their
 * own previews, then answer DWM's iconic thumbnail and live-preview requests with bitmaps taken
 * from the tab model's CompressedBitmap. The active-tab item exists once per ShellWindow in
 * ActiveTabItems and is re-pointed at each newly active tab. When WinRT capturing is available it
 * is shown offscreen at the shell window's client size, so CaptureWindowBitmap can render the
 * shell window into it through a DWM thumbnail and grab the pixels. WndProc turns taskbar
 * activation, close, maximize and minimize into actions on the view model and shell window.
 * CompressedBitmap keeps the PNG bytes and hands out HBITMAPs that callers must free with
 * DeleteObject.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Windows.Controls;
using System.Threading.Tasks;
using System.IO;
using System.Windows.Media.Imaging;
using System.Windows.Media;

using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;
using dramevel.nw.nwbc.util.win32;

using MessageBox = System.Windows.MessageBox;
using WinForms  = System.Windows.Forms;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;


namespace dramevel.nw.nwbc.core.implementation.Taskbar
{
    /// <summary>
    /// Each instance owns a window handle registered as a taskbar tab; Release or Dispose
    /// unregisters it.
    /// </summary>
    internal class NwbcTaskbarItem : WinForms.Form
    {
        /// <summary>
        /// WndProc never forwards this message to the base class. Default SC_CLOSE handling, which
        /// sends WM_CLOSE, therefore cannot close the proxy form; closing goes through the tab
        /// close command instead.
        /// </summary>
        private const int WM_CLOSE = 0x0010;

        /// <summary>
        /// Not readonly because Create re-points a reused active item to the newly active tab
        /// model.
        /// </summary>
        internal TabbedBrowsing.TabModel _tabModel;
        internal readonly ShellWindow _shellWindow;        
        /// <summary>
        /// Fixed at construction and selects between the ordinary-tab behaviour and the offscreen
        /// active-tab behaviour.
        /// </summary>
        internal readonly bool _isActiveTab;
        /// <summary>
        /// Shell window client rectangle in pixels, filled by AdjustSize; its size is the capture
        /// size.
        /// </summary>
        private Native.RECT _clientRect;
        /// <summary>
        /// Screen the shell window was on at the last check, so ShellWindow_LocationChanged reacts
        /// only to screen changes.
        /// </summary>
        private WinForms.Screen _lastShellWindowScreen;
        /// <summary>
        /// Re-entrancy guard: setting Top and Left in MoveOffscreen raises Move, whose handler
        /// calls MoveOffscreen again.
        /// </summary>
        private bool _moving = false;               
        /// <summary>
        /// Makes Release run its body once; Dispose calls Release(true) again afterwards.
        /// </summary>
        private bool _released = false;
        /// <summary>
        /// Set while the deferred close command runs, so a second queued close for this item does
        /// nothing meanwhile.
        /// </summary>
        private bool _inCloseCommand = false;

        /// <summary>
        /// This dictionary contains the active NwbcTaskbarItem per
        /// parent form. This is required for handling the active tab
        /// item in the taskbar.
        /// </summary>
        internal static Dictionary<ShellWindow, NwbcTaskbarItem> ActiveTabItems = new Dictionary<ShellWindow, NwbcTaskbarItem>();
        
        /// <summary>
        /// Ordinary tabs always get a fresh item. For the active tab the first call per ShellWindow
        /// creates and stores one. Later calls reuse it: they swap in the new model, subscribe to
        /// its changes, refresh title and icon, and register the handle again with the same
        /// active-tab flags the constructor uses.
        /// </summary>
        internal static NwbcTaskbarItem Create(TabbedBrowsing.TabModel tabModel, ShellWindow shellWindow, bool isActiveTab = false)
        {
            if (!isActiveTab)
            {
                // Standard tab items don't need specific behavior so
                // we can simply return a new instance.
                return new NwbcTaskbarItem(tabModel, shellWindow);
            }

            // Active tab item: Create the NwbcTaskbarItem only if
            // required and try to find an existing NwbcTaskbarItem.
            NwbcTaskbarItem item;

            // Keyed by ShellWindow, so a window never has more than one entry; ShellWindow_Closed
            // removes it.
            if (!ActiveTabItems.ContainsKey(shellWindow))
            {
                item = new NwbcTaskbarItem(tabModel, shellWindow, isActiveTab);
                ActiveTabItems.Add(shellWindow, item);
                return item;
            }

            // When we get here we know that we have an existing
            // Active Tab Item, so we can just update it and return it.
            item = ActiveTabItems[shellWindow];

            item._tabModel = tabModel;
            // Subscribing the reused item makes later Title and TaskbarIconSource changes of the
            // new model update this entry.
            tabModel.PropertyChanged += item.OnTabModelPropertyChanged;

            item.SetTitle(tabModel.Title);
            item.SetIcon(tabModel.TaskbarIconSource);

            // Register the new tab model.
            NwbcTaskbar.Instance.TaskbarList.RegisterTab(item.Handle, shellWindow.HWND);
            // These flags make the taskbar show the application window's own thumbnail and peek
            // for this tab instead of asking the proxy for bitmaps.
            NwbcTaskbar.Instance.TaskbarList.SetTabProperties(item.Handle, Native.STPFLAG.STPF_USEAPPTHUMBNAILALWAYS | Native.STPFLAG.STPF_USEAPPPEEKALWAYS);
            // Marks this proxy as the active tab in the shell window's taskbar group.
            NwbcTaskbar.Instance.TaskbarList.SetTabActive(item.Handle, shellWindow.HWND, 0);

            return item;
        }
        
        /// <summary>
        /// Private; Create is the entry point, and it also maintains ActiveTabItems.
        /// </summary>
        private NwbcTaskbarItem(TabbedBrowsing.TabModel tabModel, ShellWindow shellWindow, bool isActiveTab = false)
        {
            _tabModel = tabModel;
            _shellWindow = shellWindow;
            _isActiveTab = isActiveTab;

            _tabModel.PropertyChanged += OnTabModelPropertyChanged;

            // Starts as a 1×1 form; only the active-tab path with WinRT capture resizes it later,
            // in AdjustSize.
            Size = new System.Drawing.Size(1, 1);

            SetTitle(tabModel.Title);
            SetIcon(tabModel.TaskbarIconSource);
            // Reading Handle makes WinForms create the native window if it doesn't exist yet,
            // which RegisterTab needs.
            NwbcTaskbar.Instance.TaskbarList.RegisterTab(this.Handle, shellWindow.HWND);

            if (_isActiveTab)
            {
                NwbcTaskbar.Instance.TaskbarList.SetTabProperties(this.Handle,
                    Native.STPFLAG.STPF_USEAPPTHUMBNAILALWAYS | Native.STPFLAG.STPF_USEAPPPEEKALWAYS);

                NwbcTaskbar.Instance.TaskbarList.SetTabActive(this.Handle, shellWindow.HWND, 0);

                // Without WinRT capture the active item stays hidden and only registered. With it,
                // the form is shown offscreen and follows the shell window's size, state and
                // screen.
                if(NwbcTaskbar.IsWinRtCapturingAvailable)
                {
                    _lastShellWindowScreen = WinForms.Screen.FromHandle(shellWindow.HWND);
                    AdjustSize();

                    shellWindow.Closed              += ShellWindow_Closed;
                    shellWindow.SizeChanged         += ShellWindow_SizeChanged;
                    shellWindow.StateChanged        += ShellWindow_StateChanged;
                    shellWindow.LocationChanged     += ShellWindow_LocationChanged;
                    Move                            += NwbcTaskbarItem_Move;

                    Show();
                }
            }
            else
            {
                // Ordinary tabs declare custom previews, which makes DWM send the
                // DWMSENDICONICTHUMBNAIL and DWMSENDICONICLIVEPREVIEWBITMAP messages handled in
                // WndProc.
                EnableCustomWindowPreview(this.Handle, true);
            }
        }

        private void ShellWindow_LocationChanged(object sender, EventArgs e)
        {
            // Screens are compared by Bounds, so moves within one screen cost nothing; a move to
            // another screen recomputes size and the offscreen spot.
            var currentScreen = WinForms.Screen.FromHandle(_shellWindow.HWND);
            if(currentScreen.Bounds != _lastShellWindowScreen.Bounds)
            {
                // ShellWindow has been moved to another screen.
                // Trigger calculation of the client size and offset.
                _lastShellWindowScreen = currentScreen;
                AdjustSize();
            }
        }

        private void ShellWindow_StateChanged(object sender, EventArgs e)
        {
            // Restoring or maximizing the shell window restores and resizes the proxy. Minimizing
            // minimizes it and records the time that WndProc uses to ignore an activation arriving
            // within one second.
            if (_shellWindow.WindowState != System.Windows.WindowState.Minimized)
            {
                this.WindowState = WinForms.FormWindowState.Normal;
                AdjustSize();
            }
            else
            {
                _lastTimeMinimized = DateTime.Now;
                this.WindowState = WinForms.FormWindowState.Minimized;
            }
        }

        private void ShellWindow_SizeChanged(object sender, System.Windows.SizeChangedEventArgs e)
        {
            AdjustSize();
        }

        /// <summary>
        /// Starts at MinValue so the one-second check in WndProc passes until the first minimize.
        /// </summary>
        private DateTime _lastTimeMinimized = DateTime.MinValue;
        /// <summary>
        /// Shift of the capture source inside the shell client area; set only when the shell window
        /// is maximized and exposed through CaptureOffset.
        /// </summary>
        private System.Drawing.Point _offset = new System.Drawing.Point(0, 0);

        private void NwbcTaskbarItem_Move(object sender, EventArgs e)
        {
            // Any move of the proxy, including one made by the system, is pushed back offscreen;
            // _moving stops the recursion that MoveOffscreen's own moves would cause.
            MoveOffscreen();
        }

        private void ShellWindow_Closed(object sender, EventArgs e)
        {
            // Removing the entry first means a later Create for a new window with the same key
            // builds a fresh item. Dispose(false) then runs Release(true), which detaches the
            // shell window handlers.
            ActiveTabItems.Remove(_shellWindow);
            Dispose(false);
        }      

        private void OnTabModelPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Property names are matched as plain strings; any other property change is ignored.
            if(e.PropertyName == "Title")
            {
                SetTitle(_tabModel.Title);
            }
            else if (e.PropertyName == "TaskbarIconSource")
            {
                SetIcon(_tabModel.TaskbarIconSource);
            }
        }

        internal Task<Bitmap> CaptureWindowBitmap(int offsetY)
        {
            using (new Footprint())
            {
                // A minimized shell window can't be rendered, so an already-completed task with a
                // null bitmap is returned.
                if(_shellWindow.WindowState == System.Windows.WindowState.Minimized)
                {
                    Log.Verbose("ShellWindow is minimized. Cannot capture screenshot.");
                    return Task.FromResult<Bitmap>(null);
                }

                DateTime startCapture = DateTime.Now;

                // Register current window and source
                var thumbnail = new IntPtr();
                // From here DWM draws the shell window's client area into this proxy form, whose
                // pixels are then captured.
                DWM.DwmRegisterThumbnail(Handle, _shellWindow.HWND, out thumbnail);

                // Set properties
                DWM.ThumbnailProperties props = new DWM.ThumbnailProperties();
                props.Visible = true;
                // The destination covers exactly the proxy client area at the shell's client size,
                // so content is copied 1:1 without scaling.
                props.Destination = new DWM.Rect(0, 0, _clientRect.Width, _clientRect.Height);
                props.SourceClientAreaOnly = true;              
                // The arguments are edges, so right and bottom add _offset to the client width and
                // height. With _offset (8,12) and a 1920×1040 client, the source is
                // (8,12)-(1928,1052).
                props.Source = new DWM.Rect(_offset.X,
                                            _offset.Y,
                                            _clientRect.Width + _offset.X,
                                            _clientRect.Height + _offset.Y);
                props.Flags = DWM.ThumbnailFlags.Visible | DWM.ThumbnailFlags.RectSource
                              | DWM.ThumbnailFlags.RectDestination | DWM.ThumbnailFlags.SourceClientAreaOnly;
                DWM.DwmUpdateThumbnailProperties(thumbnail, ref props);

                // Y skips the frame above the client area, estimated as the total non-client
                // height minus half the side-border width, plus offsetY. Example: Size 816×639,
                // ClientSize 800×600 and offsetY 10 give Y = 10 + (39 − 8) = 41 and height 590.
                var captureRect = new System.Drawing.Rectangle(0, 
                    Convert.ToInt32(offsetY + ((Size.Height - ClientSize.Height) - (Size.Width - ClientSize.Width) / 2)), ClientSize.Width, ClientSize.Height - offsetY);

                // Handle is read on the calling thread, so the worker only uses the plain HWND
                // value and never touches the form.
                var targetHWND = this.Handle;

                // The worker returns the captured Bitmap, or null if no HBITMAP came back or an
                // exception occurred; errors are logged, not thrown.
                return Task.Run<Bitmap>(() =>
                    {
                        string lastError = null;
                        try
                        {
                            var hBitmap = NwbcTaskbar.CaptureWindowBitmapImmediately(targetHWND,
                                                                               captureRect.X, captureRect.Y,
                                                                               captureRect.Width, captureRect.Height,
                                                                               ref lastError);

                            // Unregister DWM connection 
                            DWM.DwmUnregisterThumbnail(thumbnail);
                            
                            if (hBitmap != IntPtr.Zero)
                            {
                                // FromHbitmap makes a GDI+ copy, so the native bitmap can be
                                // deleted immediately after.
                                Bitmap bitmap = System.Drawing.Image.FromHbitmap(hBitmap);
                                Native.DeleteObject(hBitmap);
                                Log.Verbose("Screenshot captured in " + (DateTime.Now - startCapture).TotalMilliseconds + " ms.");
                                return bitmap;
                            }
                        }
                        catch(Exception ex)
                        {
                            Log.Error("Unhandled error when calling NwbcTaskbar.CaptureWindowBitmap(): " + ex.Message);
                        }
                       
                        if(lastError.IsSet())
                            Log.Error("Screenshot couldn't be captured. Error from CaptureWindowBitmapImmediately(): " + lastError);

                        return null;
                    });          
            }         
        }

        /// <summary>
        /// Returns the shift applied to the capture source, so callers can relate the captured
        /// image to the shell window.
        /// </summary>
        internal Point CaptureOffset
        {
            get
            {
                return new Point(_offset.X, _offset.Y);
            }
        }

        /// <summary>
        /// Re-reads the shell client rectangle, resizes the proxy to match and parks it offscreen.
        /// When the shell window is maximized, X is half the difference between its DPI-scaled
        /// render width and the client width; for example (1936×1.0 − 1920)/2 = 8.
        /// </summary>
        internal void AdjustSize()
        {
            Native.GetClientRect(_shellWindow.HWND, ref _clientRect);

            System.Drawing.Point offset = new System.Drawing.Point(0, 0);

            if (Native.IsZoomed(_shellWindow.HWND))
            {
                // Support maximized windows
                offset.X = Convert.ToInt32(((_shellWindow.RenderSize.Width * _shellWindow.DpiScaleFactor) - _clientRect.Width) / 2);
                offset.Y = 12;
            }

            // The proxy's client size must equal the thumbnail destination set in
            // CaptureWindowBitmap.
            ClientSize = new System.Drawing.Size(_clientRect.Width, _clientRect.Height);

            MoveOffscreen();

            // _offset is stored only after the move, so CaptureWindowBitmap reads the value from
            // the latest adjustment.
            _offset = offset;
        }

        private void MoveOffscreen()
        {
            // Each candidate sits outside a corner of the current screen with just one pixel
            // overlapping it. Example: bounds (0,0,1920,1080) and an 800×600 form give top-left
            // (-799,-599) for the first one.
            if (!_moving)
            {
                _moving = true;

                WinForms.Screen currentScreen = WinForms.Screen.FromHandle(_shellWindow.HWND);

                var locations = new System.Drawing.Rectangle[]
                {
                    new System.Drawing.Rectangle(currentScreen.Bounds.Left - (Width - 1),  currentScreen.Bounds.Top - (Height - 1), Width, Height),
                    new System.Drawing.Rectangle(currentScreen.Bounds.Right - 1, currentScreen.Bounds.Top - (Height - 1), Width, Height),
                    new System.Drawing.Rectangle(currentScreen.Bounds.Left - (Width - 1),  currentScreen.Bounds.Bottom - 1, Width, Height),
                    new System.Drawing.Rectangle(currentScreen.Bounds.Right - 1, currentScreen.Bounds.Bottom - 1, Width, Height),
                };
                
                foreach (var rect in locations)
                {
                    // FromRectangle picks the screen with the largest overlap. A corner bordering
                    // another monitor maps to that monitor and is skipped, so the first corner
                    // still belonging to the current screen wins.
                    if (WinForms.Screen.FromRectangle(rect).Bounds == currentScreen.Bounds)
                    {
                        Top = rect.Top;
                        Left = rect.Left;
                        _moving = false;
                        return;
                    }
                }

                /*  Taskbar is placed at the top:
                    +---------------------------+
                    |        TASKBAR            | Top =  Screen.Bounds.Top - (Height - 1)
                    +-------------+-------------+
                    | SCREEN 1    | SCREEN 2    |
                    |             |             |
                    +-------------+-------------+

                    Taskbar isn't at the top:
                    +-------------+-------------+
                    | SCREEN 1    | SCREEN 2    |
                    |             |             |
                    +-------------+-------------+
                    |        TASKBAR            | Top =  Screen.Bounds.Top 
                    +---------------------------+
                 */

                if (currentScreen.WorkingArea.Top > currentScreen.Bounds.Top)
                {
                    // Used only if every corner touched another monitor; the working-area test
                    // tells whether the taskbar sits at the top.
                    Left = currentScreen.Bounds.Left;
                    Top =  currentScreen.Bounds.Top - (Height - 1);
                }
                else
                {
                    // Otherwise the form goes just below the bottom edge, with its top row on the
                    // screen's last pixel row.
                    Left = currentScreen.Bounds.Left;
                    Top = currentScreen.Bounds.Bottom - 1;
                }

                // Reset on the fallback path as well, so later Move events reach this method
                // again.
                _moving = false;
            }            
        }

        internal void SetTitle(string title)
        {
            // Null, empty or unchanged titles are ignored, so a tab whose title becomes empty
            // keeps its previous taskbar text.
            if (title != null && title.Length > 0 && title != Text)
            {
                this.Text = title;
            }
        }

        /// <summary>
        /// Unregisters the tab once. On an active item, disposing false returns right after
        /// unregistering and leaves the shell window handlers and the form alone; disposing true
        /// detaches those handlers. On an ordinary item, disposing false also disposes the form.
        /// </summary>
        internal void Release(bool disposing = false)
        {
            if(!_released)
            {
                // Passing null destroys the current native icon without creating another.
                SetIcon(null);
                _tabModel.PropertyChanged -= OnTabModelPropertyChanged;
                NwbcTaskbar.Instance.TaskbarList.UnregisterTab(this.Handle);
                // Set before Dispose(true) below, so the Release(true) that Dispose makes returns
                // at once.
                _released = true;

                if(_isActiveTab)
                {
                    if(disposing)
                    {
                        // In case that it is a top level item the ShellWindow
                        // property will be still used by main form. So
                        // unregister the event handler.
                        _shellWindow.Closed -= ShellWindow_Closed;
                        _shellWindow.SizeChanged -= ShellWindow_SizeChanged;
                        _shellWindow.StateChanged -= ShellWindow_StateChanged;
                        _shellWindow.LocationChanged -= ShellWindow_LocationChanged;
                    }
                    else
                    {
                        // Window is closing, nothing to do here.
                       return;
                    }
                }

                if (!disposing)
                    Dispose(true);
            }
        }
        
        protected override void Dispose(bool disposing)
        {
            // Release runs before the base dispose, so any disposal of the form also unregisters
            // the taskbar tab.
            Release(true);
            base.Dispose(disposing);
        }

        /// <summary>
        /// Native icon handle created by SetIcon and owned by this item; the next SetIcon call
        /// destroys it.
        /// </summary>
        private IntPtr _hicon = IntPtr.Zero;
        internal void SetIcon(BitmapSource imageSource)
        {
            if (_hicon != IntPtr.Zero)
            {
                Native.DestroyIcon(_hicon);
            }

            if(imageSource != null)
            {
                using (var memory = new MemoryStream())
                {
                    try
                    {
                        // Converts to premultiplied 32-bit BGRA before encoding, so transparency
                        // survives the round trip.
                        var converted = new FormatConvertedBitmap(imageSource, PixelFormats.Pbgra32, BitmapPalettes.WebPaletteTransparent, 100);

                        // The WPF BitmapSource reaches System.Drawing by encoding it to PNG in
                        // memory and loading that stream into a GDI+ Bitmap.
                        var encoder = new PngBitmapEncoder();
                        BitmapFrame outputFrame = BitmapFrame.Create(converted);
                        encoder.Frames.Add(outputFrame);
                        encoder.Save(memory);

                        using (var bm = new Bitmap(memory))
                        {
                            // The HICON from GetHicon outlives the disposed Bitmap.
                            // Icon.FromHandle does not take ownership, which is why the handle is
                            // kept in _hicon for DestroyIcon.
                            _hicon = bm.GetHicon();
                            if(_hicon != IntPtr.Zero)
                            {
                                this.Icon = Icon.FromHandle(_hicon);
                            }
                        }
                    }
                    catch (System.Exception ex)
                    {
                        // On failure the error is logged and the form keeps whatever Icon it had.
                        Log<Ambits.Taskbar>.LogException(ex, "Converting BitmapSource to Icon for TaskbarItem.");
                    }

                }
            }
        }

        protected override void WndProc(ref WinForms.Message m)
        {
            // Fetched for every message and may be null; each use below checks for that.
            TabbedViewModel viewModel = _tabModel.FetchViewModel();

            if(m.Msg == (int)Native.WM.WM_ACTIVATE)
            {
                // A WParam of 1 means plain activation, such as a click on the tab's taskbar
                // thumbnail. An ordinary item first makes its tab current in the view model, then
                // brings up the shell window.
                if (m.WParam == new IntPtr(1))
                {
                    // The tab item has been activated.
                    // Show the parent window for this item.
                    // This ensures that the window does not
                    // "escape" the shell and gets activated first
                    // before the user changes the currently
                    // active item on the shell.
                    if(!_isActiveTab)
                    {
                        if (viewModel != null)
                        {
                            viewModel.CurrentTab = _tabModel;
                        }

                        _shellWindow.ActivateWindow();                       
                    }
                    else
                    {
                        // 'Last time minimized' defines a time when the user restores a minimized window (== fore ground).
                        // Usually a WM_ACTIVATE will be fired after a current window has been closed.
                        // We only bring the shell window to the foreground, if it wasn't due to this specific situation.
                        if (DateTime.Now - _lastTimeMinimized > TimeSpan.FromSeconds(1))
                        {
                            _shellWindow.ActivateWindow();
                        }
                    }
                }
            }            
            else if (m.Msg == (int) Native.WM.WM_SYSCOMMAND)
            {
                if ((int)m.WParam == (int)Native.SC.SC_CLOSE)
                {
                    // Under SC_CLOSE the close itself is queued on the dispatcher; the message
                    // still reaches base.WndProc afterwards, whose resulting WM_CLOSE is dropped.
                    m.Result = new IntPtr(1);
                    if (viewModel != null)
                    {
                        // A throwaway element whose DataContext is this tab tells the close
                        // command which tab to close.
                        var closeScope = new System.Windows.FrameworkElement();
                        closeScope.DataContext = _tabModel;
                        var closeCmd = viewModel.CloseTabCommandModel as TabbedViewModel.CloseTabCommand;
                        if(closeCmd != null)
                        {
                            // Perform close command asynchrounsly
                            System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(
                            new Action(delegate
                            {
                                // The command runs after WndProc returns. The flag keeps a second
                                // close queued for this item from running while one is still
                                // executing.
                                if (!_inCloseCommand)
                                {
                                    _inCloseCommand = true;                                
                                    closeCmd.ExecuteWithoutUiElement(closeScope);
                                    _inCloseCommand = false;
                                }
                            }),
                           new object[] { });                            
                        }                   
                    }            
                }
                else if ((int)m.WParam == (int)Native.SC.SC_MAXIMIZE)
                {                                                           
                    // Maximize and minimize from the taskbar thumbnail menu act on the shell
                    // window, not on the proxy.
                    _shellWindow.WindowState = System.Windows.WindowState.Maximized;
                }
                else if ((int)m.WParam == (int)Native.SC.SC_MINIMIZE)
                {                    
                    _shellWindow.WindowState = System.Windows.WindowState.Minimized;
                }
            }
            else if (m.Msg == (int)Native.WM.DWMSENDICONICTHUMBNAIL)
            {
                // DWM packs the requested maximum size into LParam, width in the high word and
                // height in the low word; 0x00C80096 gives 200×150.
                int sizeHiWord = (int) ((long)m.LParam >> 16);
                int sizeLoWord = (int) ((long)m.LParam & 0xffff);

                System.Drawing.Size requestedSize = new System.Drawing.Size(sizeHiWord, sizeLoWord);
                
                IntPtr hbitmap = IntPtr.Zero;

                // Expired images still count here; the whole image is scaled to fit with its
                // aspect ratio kept.
                if(_tabModel.ThumbnailImage.State != CompressedBitmap.States.Empty)
                {
                    hbitmap = _tabModel.ThumbnailImage.GetHbitmap(System.Drawing.Rectangle.Empty, requestedSize, true);
                }

                if (hbitmap != IntPtr.Zero)
                {
                    try 
                    {
                        SetIconicThumbnail(this.Handle, hbitmap);
                        // DWM keeps its own copy of the thumbnail, so the HBITMAP is freed right
                        // after handing it over.
                        Native.DeleteObject(hbitmap); 
                    }
                    catch(Exception ex)
                    {
                        Log.LogException(ex, "Failed to SetIconicThumnail");
                    }
                }

                // Without a stored image, an empty bitmap of the requested size is sent, so DWM
                // still gets an answer.
                if (hbitmap == IntPtr.Zero)
                {
                    try
                    {
                        using (Bitmap bitmapPlaceholder = new Bitmap(sizeHiWord, sizeLoWord))
                        {                           
                            hbitmap = bitmapPlaceholder.GetHbitmap();
                            SetIconicThumbnail(this.Handle, hbitmap);
                            Native.DeleteObject(hbitmap);
                        }
                    }
                    catch(Exception ex)
                    {
                        Log.LogException(ex, "Failed to SetIconicThumnail");
                    }                        
                }           
            }

            // DWMSENDICONICLIVEPREVIEWBITMAP
            if (m.Msg == (int)Native.WM.DWMSENDICONICLIVEPREVIEWBITMAP)
            {
                IntPtr hbitmap = IntPtr.Zero;

                // Unlike the thumbnail, the live preview is sent only for a Valid image, at full
                // size with its stored Offset and no frame.
                if (_tabModel.ThumbnailImage.State == CompressedBitmap.States.Valid)
                {
                    hbitmap = _tabModel.ThumbnailImage.GetHbitmap();                    
                }               

                if (hbitmap != IntPtr.Zero)
                {
                    SetPeekBitmap(this.Handle, hbitmap, _tabModel.ThumbnailImage.Offset, false);
                    Native.DeleteObject(hbitmap);                    
                }          
            }
            else if (m.Msg != WM_CLOSE)
            {
                base.WndProc(ref m);
            }                 
        }

        private void SetIconicThumbnail(IntPtr hwnd, IntPtr hBitmap)
        {
            // A flag value of 1 asks DWM to draw a frame around the iconic thumbnail.
            CheckHR(DWM.DwmSetIconicThumbnail(hwnd, hBitmap, 1));
        }

        private void SetPeekBitmap(IntPtr hwnd, IntPtr bitmap, System.Drawing.Point offset, bool displayFrame)
        {
            Native.POINT offsetPoint = new Native.POINT(offset.X, offset.Y);

            try
            {
                // Other HRESULT failures still propagate from CheckHR to the caller.
                CheckHR(DWM.DwmSetIconicLivePreviewBitmap(hwnd, bitmap, ref offsetPoint, (uint)(displayFrame ? 1 : 0)));
            }
            catch(ArgumentException ex)
            {
                // This exception can occur when the bitmap is wider than the window. 
                // Seems that no screenshots get captured at all in this case.                 
                Log<Ambits.Taskbar>.Verbose("Exception in NwbcTaskbarItem.SetPeekBitmap: " + ex.Message);
            }
        }

        /// <summary>
        /// Writes a 4-byte BOOL to unmanaged memory and sets both DWM attributes from it; the
        /// finally block frees the memory even when CheckHR throws.
        /// </summary>
        private void EnableCustomWindowPreview(IntPtr hwnd, bool enable)
        {
            const uint DWMWA_HAS_ICONIC_BITMAP = 10;
            const uint DWMWA_FORCE_ICONIC_REPRESENTATION = 7;
            
            // Allocate unmanaged memory space
            var p = Marshal.AllocHGlobal(4);

            // Write pointer that is used by SetWindowAttribute.
            Marshal.WriteInt32(p, enable ? 1 : 0);

            try
            {
                // Option A: Specify that current Window will supply an iconic, but not a live preview
                CheckHR(DWM.DwmSetWindowAttribute(hwnd, DWMWA_HAS_ICONIC_BITMAP, p, 4));

                // Option B: Specify that current Window is used for both thumbnail and preview
                CheckHR(DWM.DwmSetWindowAttribute(hwnd, DWMWA_FORCE_ICONIC_REPRESENTATION, p, 4));
            }
            finally
            {
                // Release memory
                Marshal.FreeHGlobal(p);
            }
        }

        private void CheckHR(int hr)
        {
            // Zero is success; any other value goes to ThrowExceptionForHR.
            // EnableCustomWindowPreview doesn't catch, so a failure there escapes from the
            // constructor.
            if (hr != 0) Marshal.ThrowExceptionForHR(hr);
        }
    }

    /// <summary>
    /// Keeps a bitmap compressed as PNG in memory.
    /// </summary>
    public class CompressedBitmap : IDisposable
    {
        /// <summary>
        /// Empty until the first non-null Update. Valid after an image is stored. Expired after a
        /// null update that follows content, with the old PNG still kept.
        /// </summary>
        public enum States
        {
            Empty,
            Valid,
            Expired
        }

        private States _state = States.Empty;

        public States State
        {
            get
            {
                return _state;
            }
        }

        /// <summary>
        /// The offset of the content image in the native format relative to the left/top window 
        /// border.
        /// </summary>
        public System.Drawing.Point Offset { get; set; }

        /// <summary>
        /// Rewinding and truncating first keeps bytes of a longer previous PNG from trailing after
        /// the new one. A null bitmap changes only the state and keeps the last image available.
        /// </summary>
        public void Update(Bitmap bitmap)
        {
            if (bitmap != null)
            {
                _buffer.Position = 0;
                _buffer.SetLength(0);
                bitmap.Save(_buffer, System.Drawing.Imaging.ImageFormat.Png);                    
                _state = States.Valid;
            }
            else
            {
                _state = _state == States.Empty ? States.Empty : States.Expired;
            }
        }

        /// <summary>
        /// Converts the compressed image to a native HBITMAP with (w,h) <=
        /// (requestWidth, requestHeight). Option
        /// keepAspect defines the stretch mode.
        /// </summary>
        /// <param name="clippingRectangle">Source rectangle in native coordinates. If empty the complete wholw image is converted.</param>
        /// <param name="requestedSize">Target with/height</param>
        /// <param name="keepAspect">If true the image's aspect ratio is preserved.</param>
        /// <returns>Native HBITMAP or NULL</returns>
        public IntPtr GetHbitmap(System.Drawing.Rectangle clippingRectangle, System.Drawing.Size requestedSize, bool keepAspect = true)
        {
            IntPtr fullbitmap = IntPtr.Zero;
            // GetBitmap returns null for an Empty state, leaving the result IntPtr.Zero; the
            // caller owns any returned HBITMAP and must DeleteObject it.
            using (Bitmap bitmap = GetBitmap())
            {
                if (bitmap != null)
                {
                    if (clippingRectangle != System.Drawing.Rectangle.Empty)
                    {
                        // Crop image
                        using (Bitmap croppedBitmap = bitmap.Clone(clippingRectangle, bitmap.PixelFormat))
                        {
                            // This bitmap will be disposed with this method, but it doesn't contain allocated GDI resources, 
                            // however we need a reference to it because MSDN says it needs to stay alive as long as
                            // the native HBITMAP is used.
                            Bitmap scaled = keepAspect ? ResizeImageWithAspect(croppedBitmap, requestedSize.Width, requestedSize.Height, true) : (Bitmap)croppedBitmap.GetThumbnailImage(requestedSize.Width, requestedSize.Height, null, IntPtr.Zero);
                            // GetHbitmap yields a separate GDI object, so disposing the scaled
                            // Bitmap right after doesn't affect the returned handle.
                            fullbitmap = scaled.GetHbitmap();
                            Log<Ambits.Taskbar>.Verbose(">>>>>>>>>>>> GetHbitmap [Calculated bitmap size: " + scaled.Size + "] <<<<<<<<<<<<<<<");
                            scaled.Dispose();
                        }
                    }
                    else
                    {
                        using (Bitmap scaled = keepAspect ? ResizeImageWithAspect(bitmap, requestedSize.Width, requestedSize.Height, true) : (Bitmap)bitmap.GetThumbnailImage(requestedSize.Width, requestedSize.Height, null, IntPtr.Zero))
                        {
                            Log<Ambits.Taskbar>.Verbose(">>>>>>>>>>>> GetHbitmap [Calculated bitmap size: " + scaled.Size + "] <<<<<<<<<<<<<<<");
                            fullbitmap = scaled.GetHbitmap();
                        }
                    }
                }
            }
            
            return fullbitmap;
        }

        /// <summary>
        /// With resizeIfWider, an image no wider than requested keeps its width, and the width is
        /// then reduced further if the height limit demands it. Example: 800×1200 into 200×150
        /// gives height 300, too tall, so it becomes 100×150; 1600×900 gives 200×112. Integer
        /// division truncates.
        /// </summary>
        private Bitmap ResizeImageWithAspect(Bitmap originalBitmap, int newWidth, int maxHeight, bool resizeIfWider)
        {
            if (resizeIfWider && originalBitmap.Width <= newWidth)
            {
                newWidth = originalBitmap.Width;
            }

            // Calculate height with new desired width
            int newHeight = originalBitmap.Height * newWidth / originalBitmap.Width;
            if (newHeight > maxHeight)
            {
                // Resize with height instead  
                newWidth = originalBitmap.Width * maxHeight / originalBitmap.Height;
                newHeight = maxHeight;
            }

            return (Bitmap)originalBitmap.GetThumbnailImage(newWidth, newHeight, null, IntPtr.Zero);
        }

        /// <summary>
        /// Full-size HBITMAP of the stored image, or IntPtr.Zero when Empty; the caller must free
        /// it.
        /// </summary>
        public IntPtr GetHbitmap()
        {
            IntPtr bmp = IntPtr.Zero;
            using (Bitmap bitmap = GetBitmap())
            {
                if (bitmap != null)
                {
                    bmp = bitmap.GetHbitmap();
                }
            }

            return bmp;
        }

        public Bitmap GetBitmap()
        {
            if (State != States.Empty)
            {
                // The returned Bitmap decodes from its own copy of the bytes. That stream stays
                // open for the Bitmap's lifetime, and later Update calls cannot disturb it.
                var stream = new MemoryStream();
                _buffer.Position = 0;
                _buffer.CopyTo(stream);

                return new Bitmap(stream);
            }
                
            return null;
        }

        /// <summary>
        /// Holds the PNG bytes. Update and GetBitmap both move its Position.
        /// </summary>
        private MemoryStream _buffer = new MemoryStream();
        public void Dispose()
        {
            _buffer.Dispose();
            // Resetting to Empty makes GetBitmap return null afterwards instead of reading the
            // disposed buffer.
            _state = States.Empty;
        }
    }
}
