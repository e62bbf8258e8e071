using System;
using System.IO;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.uiutil.implementation
{
    /// <summary>Starts the programs the shell hands work to: the default browser, Internet Explorer, control panel, own tools.</summary>
    public static class ProcessUtil
    {
        public static void StartUrlInDefaultBrowser(string url)
        {
            SystemUtil.StartProcessWithoutExceptions(url);
        }

        public static void StartUrlInIE(string url)
        {
            SystemUtil.StartProcessWithoutExceptions("iexplore.exe", url);
        }

        /// <summary>Starts a file of the installation folder (the folder of the program) with the given arguments.</summary>
        public static void StartInInstallationFolder(string relativePath, string arguments)
        {
            string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, relativePath);
            SystemUtil.StartProcessWithoutExceptions(path, arguments);
        }

        public static void StartRundll32(string arguments)
        {
            SystemUtil.StartProcessWithoutExceptions("rundll32.exe", arguments);
        }
    }
}
