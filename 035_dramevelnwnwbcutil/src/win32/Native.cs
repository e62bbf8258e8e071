namespace dramevel.nw.nwbc.util.win32
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Win32 functions, messages and structures used by the NWBC parts. The functions are the system's own
    /// (user32); where the system lacks them (Mono on Linux) a call throws DllNotFoundException, except for the
    /// wrappers documented as no-ops there.
    /// </summary>
    public static partial class Native
    {
        public const int WM_COPYDATA = 0x004A;

        public const uint MSGFLT_ADD = 1;

        public const uint MSGFLT_REMOVE = 2;

        /// <summary>Data sent with WM_COPYDATA.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct COPYDATASTRUCT
        {
            public IntPtr dwData;

            public int cbData;

            [MarshalAs(UnmanagedType.LPStr)]
            public string lpData;
        }

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        public static extern int SendMessage(int hWnd, int Msg, int wParam, ref COPYDATASTRUCT lParam);

        [DllImport("user32.dll", EntryPoint = "ChangeWindowMessageFilter", SetLastError = true)]
        private static extern bool ChangeWindowMessageFilterNative(uint message, uint dwFlag);

        /// <summary>
        /// Adds (<paramref name="flag"/> 1) or removes (2) a message from the filter that keeps messages of less
        /// privileged processes out. Where the system has no such filter this does nothing and returns false.
        /// </summary>
        public static bool ChangeWindowMessageFilter(uint message, uint flag)
        {
            try
            {
                return ChangeWindowMessageFilterNative(message, flag);
            }
            catch (Exception e) when (e is DllNotFoundException || e is EntryPointNotFoundException)
            {
                return false;
            }
        }
    }
}
