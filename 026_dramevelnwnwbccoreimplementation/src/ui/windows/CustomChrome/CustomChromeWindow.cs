using System;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;

namespace dramevel.nw.nwbc.core.implementation.ui.windows.CustomChrome
{
    /// <summary>
    /// Base of the shell's windows that draw their own frame: the window message hook, the DPI scale factor and the last
    /// active window.
    /// </summary>
    public class CustomChromeWindow : Window
    {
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
    }
}
