using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Win32;

namespace dramevel.nw.nwbc.config
{
    /// <summary>Where the configuration and landscape files are, and small helpers around them.</summary>
    public static class CfgUtil
    {
        private const string RegistryKeyPath = @"Software\SAP\SAPLogon\Options";
        private const string GlobalLandscapeValueName = "LandscapeFileOnServer";
        private const string MigrationStateValueName = "MigrationState";
        private const string DontUseMigrationValueName = "DontUseSapGuiMigration";
        private const string LandscapeFormatValueName = "LandscapeFormatEnabled";
        private const string UserConfigFolderValueName = "NwbcUserConfigFolder";
        private const string AdminConfigFileValueName = "NwbcAdminConfigFile";

        /// <summary>The user's folder of the program's files (the one the settings use too).</summary>
        public static string UserFolderPath =>
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SAP", "NWBC");

        /// <summary>The global landscape file in the machine-wide folder the administrator puts the global files in.</summary>
        public static string LandscapeGlobalCommonFolderPath =>
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "SAP", "NWBC", "LandscapeGlobal.xml");

        /// <summary>The user configuration file in the folder the settings page recorded in the registry, else in the user folder.</summary>
        public static string GetUserConfigFilePath() =>
            Path.Combine(GetRegistryPathByKeyName(UserConfigFolderValueName) as string ?? UserFolderPath, "NwbcConfiguration.xml");

        /// <summary>The admin configuration file the settings page recorded in the registry, else the one in the common folder.</summary>
        public static string GetAdminConfigFilePath() =>
            GetRegistryPathByKeyName(AdminConfigFileValueName) as string ?? Path.Combine(Path.GetDirectoryName(LandscapeGlobalCommonFolderPath), "NwbcConfiguration.xml");

        /// <summary>Records the user configuration folder and admin configuration file the next start opens (null: the default one).</summary>
        public static void SetConfigFilePaths(string userFolder, string adminFile)
        {
            SetRegistryValue(UserConfigFolderValueName, userFolder);
            SetRegistryValue(AdminConfigFileValueName, adminFile);
        }

        public static string GetLandscapeLocalFilePath() => Path.Combine(UserFolderPath, "Landscape.xml");

        /// <summary>The global landscape file the registry names, else the one in the common folder.</summary>
        public static string GetLandscapeGlobalFilePath()
        {
            string path = GetRegistryPathOfGlobalLandscapeFile();
            return string.IsNullOrEmpty(path) ? LandscapeGlobalCommonFolderPath : path;
        }

        /// <summary>The path of the global landscape file set in the user's registry; null when none is set.</summary>
        public static string GetRegistryPathOfGlobalLandscapeFile() => GetRegistryPathByKeyName(GlobalLandscapeValueName) as string;

        /// <summary>A value under a key of the user's registry (by default the GUI logon options); null when it is not set.</summary>
        public static object GetRegistryPathByKeyName(string valueName, string keyPath = RegistryKeyPath)
        {
            try
            {
                using (RegistryKey key = Registry.CurrentUser.OpenSubKey(keyPath))
                {
                    return key?.GetValue(valueName);
                }
            }
            catch (Exception e) when (e is System.Security.SecurityException || e is UnauthorizedAccessException || e is IOException)
            {
                return null;
            }
        }

        private static void SetRegistryValue(string valueName, object value)
        {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(RegistryKeyPath))
            {
                if (value == null)
                {
                    key.DeleteValue(valueName, false);
                }
                else
                {
                    key.SetValue(valueName, value);
                }
            }
        }

        /// <summary>The state the GUI tool's landscape migration recorded; null when it never ran.</summary>
        public static string GetRegistryPathOfMigrationState() => GetRegistryPathByKeyName(MigrationStateValueName)?.ToString();

        public static void DeleteRegistryPathOfMigrationState() => SetRegistryValue(MigrationStateValueName, null);

        /// <summary>Whether the GUI tool keeps its systems in the landscape format (not in its ini files).</summary>
        public static string GetRegistryPathLandscapeFormatEnabled() => GetRegistryPathByKeyName(LandscapeFormatValueName)?.ToString();

        /// <summary>Tells the GUI tool not to migrate its systems itself (the shell migrated them).</summary>
        public static void SetDontUseSapGuiMigrationValue(bool dontUse) => SetRegistryValue(DontUseMigrationValueName, dontUse ? 1 : 0);

        /// <summary>The user's folder of the files the GUI tool and the shell share.</summary>
        public static string CommonUserFolderPath =>
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SAP", "Common");

        public static string SapLogonTreeFilePath => Path.Combine(CommonUserFolderPath, "SapLogonTree.xml");

        /// <summary>The ini file of the GUI tool's systems (<see cref="NwbcConnectionTypeID.IniFileLogon"/>) or of its shortcuts.</summary>
        public static string GetIniFilePath(NwbcConnectionTypeID type) =>
            Path.Combine(CommonUserFolderPath, type == NwbcConnectionTypeID.LnkFileLogon ? "sapshortcut.ini" : "saplogon.ini");

        /// <summary>True unless Windows is set to show apps dark.</summary>
        public static bool AppsInLightMode() =>
            !(GetRegistryPathByKeyName("AppsUseLightTheme", @"Software\Microsoft\Windows\CurrentVersion\Themes\Personalize") is int light) || light != 0;

        /// <summary>True when a dark high-contrast scheme is on.</summary>
        public static bool IsHighContrastDark()
        {
            bool on = GetRegistryPathByKeyName("Flags", @"Control Panel\Accessibility\HighContrast") is string flags &&
                      int.TryParse(flags, out int bits) && (bits & 1) != 0;
            string scheme = GetRegistryPathByKeyName("High Contrast Scheme", @"Control Panel\Accessibility\HighContrast") as string ?? "";
            return on && (scheme.IndexOf("Black", StringComparison.OrdinalIgnoreCase) >= 0 || scheme.IndexOf("Dark", StringComparison.OrdinalIgnoreCase) >= 0);
        }

        /// <summary>Deletes a file, or with <paramref name="recursive"/> a whole folder; returns whether something was deleted.</summary>
        public static bool DeleteFile(string path, bool recursive)
        {
            if (File.Exists(path))
            {
                File.Delete(path);
                return true;
            }

            if (recursive && Directory.Exists(path))
            {
                Directory.Delete(path, true);
                return true;
            }

            return false;
        }

        public static bool IsAny<T>(IEnumerable<T> items) => items.IsAny();
    }
}
