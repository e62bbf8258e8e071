using System;
using System.Runtime.InteropServices;
using dramevel.nw.nwbc.util.win32;

namespace dramevel.nw.nwbc.browser.chromium.util
{
    /// <summary>Finds the window of the browser's render widget, whose messages the control listens to.</summary>
    internal static class ChromeWidgetHandleFinder
    {
        private const string ChromeWidgetClassName = "Chrome_RenderWidgetHostHWND";

        private delegate bool EnumWindowProc(IntPtr hwnd, IntPtr lParam);

        [DllImport("user32.dll")]
        private static extern bool EnumChildWindows(IntPtr hwndParent, EnumWindowProc lpEnumFunc, IntPtr lParam);

        /// <summary>
        /// The widget window among the children of the browser's window, once CEF has made it. Where the system has no
        /// window functions (Mono on Linux) the browser engine draws in the browser control's own window, which is then
        /// the widget.
        /// </summary>
        public static bool TryFindHandle(IntPtr browserHandle, out IntPtr chromeWidgetHandle)
        {
            chromeWidgetHandle = IntPtr.Zero;
            if (browserHandle == IntPtr.Zero)
            {
                return false;
            }
            try
            {
                IntPtr found = IntPtr.Zero;
                EnumChildWindows(browserHandle, (hwnd, lParam) =>
                {
                    if (Native.GetWindowClassName(hwnd) == ChromeWidgetClassName)
                    {
                        found = hwnd;
                        return false;
                    }
                    return true;
                }, IntPtr.Zero);
                chromeWidgetHandle = found;
            }
            catch (DllNotFoundException)
            {
                chromeWidgetHandle = browserHandle;
            }
            return chromeWidgetHandle != IntPtr.Zero;
        }
    }
}
