using System;
using System.Runtime.InteropServices;

namespace dramevel.nw.nwbc.core.implementation.Taskbar
{
    /// <summary>Grabbing a window's area for the tab previews.</summary>
    public partial class NwbcTaskbar
    {
        /// <summary>The live (Windows Runtime) capture of the shell window is not part of this build: previews use GDI copies.</summary>
        internal static bool IsWinRtCapturingAvailable => false;

        /// <summary>A GDI bitmap (the caller owns it) with the window's area (client coordinates), or zero with the error text set.</summary>
        internal static IntPtr CaptureWindowBitmapImmediately(IntPtr hwnd, int x, int y, int width, int height, ref string lastError)
        {
            IntPtr windowDc = GetDC(hwnd);
            if (windowDc == IntPtr.Zero)
            {
                lastError = "GetDC failed: " + Marshal.GetLastWin32Error();
                return IntPtr.Zero;
            }
            IntPtr memoryDc = CreateCompatibleDC(windowDc);
            IntPtr bitmap = CreateCompatibleBitmap(windowDc, width, height);
            IntPtr old = SelectObject(memoryDc, bitmap);
            bool copied = BitBlt(memoryDc, 0, 0, width, height, windowDc, x, y, 0x00CC0020 /* SRCCOPY */);
            SelectObject(memoryDc, old);
            DeleteDC(memoryDc);
            ReleaseDC(hwnd, windowDc);
            if (!copied)
            {
                lastError = "BitBlt failed: " + Marshal.GetLastWin32Error();
                DeleteObject(bitmap);
                return IntPtr.Zero;
            }
            return bitmap;
        }

        [DllImport("user32.dll", SetLastError = true)] private static extern IntPtr GetDC(IntPtr hwnd);
        [DllImport("user32.dll")] private static extern int ReleaseDC(IntPtr hwnd, IntPtr hdc);
        [DllImport("gdi32.dll")] private static extern IntPtr CreateCompatibleDC(IntPtr hdc);
        [DllImport("gdi32.dll")] private static extern IntPtr CreateCompatibleBitmap(IntPtr hdc, int width, int height);
        [DllImport("gdi32.dll")] private static extern IntPtr SelectObject(IntPtr hdc, IntPtr obj);
        [DllImport("gdi32.dll", SetLastError = true)] private static extern bool BitBlt(IntPtr hdcDest, int xDest, int yDest, int width, int height, IntPtr hdcSrc, int xSrc, int ySrc, int rop);
        [DllImport("gdi32.dll")] private static extern bool DeleteDC(IntPtr hdc);
        [DllImport("gdi32.dll")] private static extern bool DeleteObject(IntPtr obj);
    }
}
