namespace dramevel.nw.nwbc.util.win32
{
    using System;

    // Forms of the window functions the shell's windows (026) call.
    public static partial class Native
    {
        public partial struct RECT
        {
            /// <summary>The rectangle at (left, top) of the given size.</summary>
            public RECT(int left, int top, SIZE size)
            {
                Left = left;
                Top = top;
                Right = left + size.cx;
                Bottom = top + size.cy;
            }
        }

        /// <summary>Sends a registered window message (RegisterWindowMessage gives its number as uint).</summary>
        [System.Runtime.InteropServices.DllImport("user32.dll", CharSet = System.Runtime.InteropServices.CharSet.Auto)]
        public static extern IntPtr SendMessage(IntPtr hwnd, uint msg, IntPtr wParam, IntPtr lParam);

        public static bool GetWindowRect(IntPtr hwnd, out RECT rect)
        {
            return GetWindowRectNative(hwnd, out rect);
        }
    }
}
