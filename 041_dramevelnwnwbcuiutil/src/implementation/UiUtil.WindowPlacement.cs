namespace dramevel.nw.nwbc.uiutil.implementation
{
    using System;
    using System.Linq;
    using System.Windows;
    using dramevel.nw.nwbc.util.win32;
    using Screen = System.Windows.Forms.Screen;

    // Placement of top-level windows (by handle) on the screens' working areas, in device pixels.
    public static partial class UiUtil
    {
        /// <summary>True when the whole window lies within the working area of one screen.</summary>
        public static bool CheckIfCompletelyVisible(this IntPtr hwnd)
        {
            System.Drawing.Rectangle window = ToRectangle(Native.GetWindowRect(hwnd));
            return Screen.AllScreens.Any(screen => screen.WorkingArea.Contains(window));
        }

        /// <summary>Moves the window into the working area of the screen it is most on, shrinking it when it is larger.</summary>
        public static void EnsureCompletelyVisible(this IntPtr hwnd)
        {
            System.Drawing.Rectangle window = ToRectangle(Native.GetWindowRect(hwnd));
            System.Drawing.Rectangle area = Screen.FromRectangle(window).WorkingArea;
            int width = Math.Min(window.Width, area.Width);
            int height = Math.Min(window.Height, area.Height);
            int left = Math.Max(area.Left, Math.Min(window.Left, area.Right - width));
            int top = Math.Max(area.Top, Math.Min(window.Top, area.Bottom - height));
            Native.SetWindowPos(hwnd, IntPtr.Zero, left, top, width, height, Native.SWP.NOZORDER);
        }

        /// <summary>Gives the window that position and size.</summary>
        public static void SetWindowSizeAndPosition(this IntPtr hwnd, Rect rect)
        {
            Native.SetWindowPos(hwnd, IntPtr.Zero, (int)rect.X, (int)rect.Y, (int)rect.Width, (int)rect.Height, Native.SWP.NOZORDER);
        }

        private static System.Drawing.Rectangle ToRectangle(Native.RECT rect) =>
            new System.Drawing.Rectangle(rect.Left, rect.Top, rect.Width, rect.Height);
    }
}
