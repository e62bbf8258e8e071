namespace dramevel.nw.nwbc.util.win32
{
    using System;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;

    /// <summary>
    /// Win32 and COM members the IE control and the external browser host use: registering an object in the running
    /// object table (so another process binds to it by moniker), the windows of a thread, window placement. Where the
    /// system lacks them (Mono on Linux) a call throws DllNotFoundException unless noted.
    /// </summary>
    public static partial class Native
    {
        public delegate bool EnumThreadDelegate(IntPtr hwnd, IntPtr lParam);

        [DllImport("user32.dll")]
        public static extern bool EnumThreadWindows(uint dwThreadId, EnumThreadDelegate lpfn, IntPtr lParam);

        [Flags]
        public enum SWP : uint
        {
            NOSIZE = 0x0001,
            NOMOVE = 0x0002,
            NOZORDER = 0x0004,
            FRAMECHANGED = 0x0020
        }

        [DllImport("user32.dll")]
        public static extern bool SetWindowPos(IntPtr hwnd, IntPtr hwndInsertAfter, int x, int y, int cx, int cy, SWP flags);

        public static int SetWindowLong(IntPtr hwnd, GWL index, int value)
        {
            return SetWindowLong(hwnd, (int)index, value);
        }

        [DllImport("ole32.dll")]
        private static extern int GetRunningObjectTable(int reserved, out IRunningObjectTable rot);

        [DllImport("ole32.dll", CharSet = CharSet.Unicode)]
        private static extern int CreateItemMoniker(string delimiter, string item, out IMoniker moniker);

        [DllImport("ole32.dll")]
        private static extern int CreateBindCtx(int reserved, out IBindCtx bindCtx);

        /// <summary>
        /// Registers the object in the running object table under a new item moniker and returns the moniker's display
        /// name (for Marshal.BindToMoniker in another process); null when the object cannot be registered.
        /// </summary>
        public static string GetMonikerNameForRemotableObject(object obj)
        {
            try
            {
                if (GetRunningObjectTable(0, out IRunningObjectTable rot) != 0
                    || CreateItemMoniker("!", "nwbc" + Guid.NewGuid().ToString("N"), out IMoniker moniker) != 0
                    || CreateBindCtx(0, out IBindCtx bindCtx) != 0)
                {
                    return null;
                }
                const int ROTFLAGS_REGISTRATIONKEEPSALIVE = 1;
                rot.Register(ROTFLAGS_REGISTRATIONKEEPSALIVE, obj, moniker);
                moniker.GetDisplayName(bindCtx, null, out string name);
                return name;
            }
            catch (Exception e) when (e is DllNotFoundException || e is EntryPointNotFoundException || e is COMException)
            {
                return null;
            }
        }
    }
}
