using System;

namespace dramevel.nw.nwbc.util.win32
{
    /// <summary>The native window behind a handle (HWND) of a shell window.</summary>
    public class NativeWindow
    {
        public NativeWindow(IntPtr handle)
        {
            Handle = handle;
        }

        public IntPtr Handle { get; }
    }
}
