using System;
using dramevel.nw.nwbc.remoting.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using Microsoft.Win32;
using Registry = Microsoft.Win32.Registry;

namespace dramevel.nw.nwbc.runtime.implementation
{
    /// <summary>
    /// Sets the proxy a start link names in the user's internet settings for the time the shell runs. The user's own
    /// settings are backed up first and put back on exit; a backup a crashed session left behind is put back at the
    /// next start.
    /// </summary>
    public static class ProxyUtil
    {
        private const string InternetSettingsKey = @"Software\Microsoft\Windows\CurrentVersion\Internet Settings";
        internal const string BackupKey = @"Software\SAP\NWBC\ProxyBackup";
        private static readonly string[] ProxyValues = { "ProxyEnable", "ProxyServer", "ProxyOverride" };
        private static bool __restoreOnExit;

        /// <summary>Puts back the settings a session backed up and did not restore.</summary>
        public static void RestorePendingOriginalProxySettingsFromPreviousSession() => RestoreOriginalProxySettings();

        /// <summary>Keeps the user's proxy settings, to be put back later.</summary>
        public static void BackupOriginalProxySettings()
        {
            using (RegistryKey settings = Registry.CurrentUser.CreateSubKey(InternetSettingsKey))
            using (RegistryKey backup = Registry.CurrentUser.CreateSubKey(BackupKey))
            {
                foreach (string name in ProxyValues)
                {
                    object value = settings.GetValue(name);
                    if (value != null)
                    {
                        backup.SetValue(name, value);
                    }
                }
                // Marks a complete backup; without it nothing was set.
                backup.SetValue("Saved", 1);
            }
        }

        /// <summary>Puts the backed-up settings back when the program ends.</summary>
        public static void RestoreOriginalProxySettingsOnExit()
        {
            if (!__restoreOnExit)
            {
                __restoreOnExit = true;
                AppDomain.CurrentDomain.ProcessExit += (sender, e) => RestoreOriginalProxySettings();
            }
        }

        /// <summary>Sets the proxy of the start link: its server and port for http, its secure ones for https.</summary>
        public static void SetProxySettings(SapNwbcUrl url)
        {
            string server = JoinServer(url.ProxyServer, url.ProxyPort);
            string secure = JoinServer(url.ProxySecureServer, url.ProxySecurePort);
            if (server == null && secure == null)
            {
                return;
            }

            string proxy = secure == null ? server : server == null ? "https=" + secure : "http=" + server + ";https=" + secure;
            using (RegistryKey settings = Registry.CurrentUser.CreateSubKey(InternetSettingsKey))
            {
                settings.SetValue("ProxyServer", proxy);
                settings.SetValue("ProxyEnable", 1, RegistryValueKind.DWord);
            }
            Log.Debug("Proxy set from start link: ", proxy);
            WinInetUtil.Notify_OptionSettingChanges();
        }

        private static string JoinServer(string server, string port) =>
            !server.IsSet() ? null : port.IsSet() ? server + ":" + port : server;

        private static void RestoreOriginalProxySettings()
        {
            using (RegistryKey backup = Registry.CurrentUser.OpenSubKey(BackupKey))
            {
                if (backup == null || backup.GetValue("Saved") == null)
                {
                    Registry.CurrentUser.DeleteSubKeyTree(BackupKey, false);
                    return;
                }
                using (RegistryKey settings = Registry.CurrentUser.CreateSubKey(InternetSettingsKey))
                {
                    foreach (string name in ProxyValues)
                    {
                        object value = backup.GetValue(name);
                        if (value != null)
                        {
                            settings.SetValue(name, value);
                        }
                        else
                        {
                            settings.DeleteValue(name, false);
                        }
                    }
                }
            }
            Registry.CurrentUser.DeleteSubKeyTree(BackupKey, false);
            WinInetUtil.Notify_OptionSettingChanges();
        }
    }
}
