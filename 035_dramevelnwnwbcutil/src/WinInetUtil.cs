namespace dramevel.nw.nwbc.util
{
    using System;
    using System.Runtime.InteropServices;
    using dramevel.nw.nwbc.util.trace;

    /// <summary>Tells the system's internet settings library (WinInet) that its settings changed.</summary>
    public static class WinInetUtil
    {
        private const int INTERNET_OPTION_REFRESH = 37;
        private const int INTERNET_OPTION_SETTINGS_CHANGED = 39;

        [DllImport("wininet.dll", SetLastError = true)]
        private static extern bool InternetSetOption(IntPtr hInternet, int option, IntPtr buffer, int length);

        /// <summary>Makes changed internet settings (proxy, connection limits) apply without a restart.</summary>
        public static void Notify_OptionSettingChanges()
        {
            try
            {
                InternetSetOption(IntPtr.Zero, INTERNET_OPTION_SETTINGS_CHANGED, IntPtr.Zero, 0);
                InternetSetOption(IntPtr.Zero, INTERNET_OPTION_REFRESH, IntPtr.Zero, 0);
            }
            catch (DllNotFoundException ex)
            {
                DebugUtil.IgnoreException(ex, "No WinInet on this system");
            }
        }
    }
}
