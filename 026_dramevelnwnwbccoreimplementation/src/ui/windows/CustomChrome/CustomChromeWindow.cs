using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using dramevel.nw.nwbc.util.win32;

namespace dramevel.nw.nwbc.core.implementation.ui.windows.CustomChrome
{
    /// <summary>
    /// Base of the shell's windows that draw their own frame: the window message hook, the DPI scale factor, the last
    /// active window and the resize handlers of the frame's border elements (MouseDown="OnSizeNorth"...).
    /// </summary>
    public class CustomChromeWindow : Window
    {
        private const int WM_SYSCOMMAND = 0x0112;
        private const int SC_SIZE = 0xF000;

        private enum SizeDirection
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


        /// <summary>The custom chrome window that was activated last.</summary>
        public static Window LastActiveWindow { get; private set; }

        /// <summary>The theme this window shows when it differs from the program's theme; null: the program's theme.</summary>
        public NwbcThemes.Theme WindowTheme { get; set; }

        /// <summary>Device pixels per WPF unit of this window.</summary>
        public double DpiScaleFactor
        {
            get { return VisualTreeHelper.GetDpi(this).DpiScaleX; }
        }

        protected override void OnSourceInitialized(EventArgs e)
        {
            base.OnSourceInitialized(e);
            HwndSource source = PresentationSource.FromVisual(this) as HwndSource;
            if (source != null)
            {
                source.AddHook(HwndSourceHook);
            }
        }

        protected override void OnActivated(EventArgs e)
        {
            LastActiveWindow = this;
            base.OnActivated(e);
        }

        protected override void OnClosed(EventArgs e)
        {
            if (LastActiveWindow == this)
            {
                LastActiveWindow = null;
            }
            base.OnClosed(e);
        }

        /// <summary>Window message hook of the window; derived windows handle messages and call the base.</summary>
        protected virtual IntPtr HwndSourceHook(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            return IntPtr.Zero;
        }

        protected void OnSizeNorth(object sender, MouseButtonEventArgs e) { StartResize(e, SizeDirection.North); }
        protected void OnSizeSouth(object sender, MouseButtonEventArgs e) { StartResize(e, SizeDirection.South); }
        protected void OnSizeWest(object sender, MouseButtonEventArgs e) { StartResize(e, SizeDirection.West); }
        protected void OnSizeEast(object sender, MouseButtonEventArgs e) { StartResize(e, SizeDirection.East); }
        protected void OnSizeNorthWest(object sender, MouseButtonEventArgs e) { StartResize(e, SizeDirection.NorthWest); }
        protected void OnSizeNorthEast(object sender, MouseButtonEventArgs e) { StartResize(e, SizeDirection.NorthEast); }
        protected void OnSizeSouthWest(object sender, MouseButtonEventArgs e) { StartResize(e, SizeDirection.SouthWest); }
        protected void OnSizeSouthEast(object sender, MouseButtonEventArgs e) { StartResize(e, SizeDirection.SouthEast); }

        /// <summary>Lets the system size the window from the pressed border (as if the native frame was dragged).</summary>
        private void StartResize(MouseButtonEventArgs e, SizeDirection direction)
        {
            if (e.ChangedButton != MouseButton.Left || ResizeMode == ResizeMode.NoResize || WindowState == WindowState.Maximized)
            {
                return;
            }
            HwndSource source = PresentationSource.FromVisual(this) as HwndSource;
            if (source != null)
            {
                Mouse.Capture(null);
                Native.SendMessage(source.Handle, WM_SYSCOMMAND, (IntPtr)(SC_SIZE + (int)direction), IntPtr.Zero);
                e.Handled = true;
            }
        }
    }
}
