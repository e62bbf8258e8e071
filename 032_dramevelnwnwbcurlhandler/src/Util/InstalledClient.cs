/*
 * Describes an installed client by its version string and folder. It lists clients from the
 * subkeys under HKLM Software\SAP\SAP Shared that have both an nwbc_version and an SAPDestDir
 * value, plus a development folder read from configuration. The handler type filters the list: URL
 * launches accept every client, while shortcut launches need major version 5 or higher. The same
 * list decides whether a chooser is shown and fills that chooser.
 */
using System;
using System.Collections.Generic;
using System.IO;
using dramevel.nw.nwbc.urlhandler.Implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.config;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.urlhandler.Util
{
    public class InstalledClient
    {
        public readonly string Version;
        public readonly string InstallationFolder;

        public InstalledClient(string version, string installationFolder)
        {
            Version = version;
            InstallationFolder = installationFolder;
        }

        public int VersionNumber
        {
            get
            {
                int result = 0;
                // The major version is the text before the first dot; "7.70.1" gives 7, while
                // "DEV" (no dot) or ".5" (dot at index 0) gives 0.
                int pointIndex = Version.IndexOf(".", StringComparison.Ordinal);
                if (pointIndex > 0)
                {
                    try
                    {
                        String majorVersion = Version.Substring(0, pointIndex);
                        result = Convert.ToInt32(majorVersion);
                    }
                    catch (Exception ex)
                    {
                        // A non-numeric major part, such as "x.1", is logged and leaves the result
                        // at 0.
                        Log.LogException(ex, "Something is wrong with this installed version nummber => " + Version);
                    }
                }
                return result;
            }
        }

        public static List<InstalledClient> GetInstalledClients(HandlerType type)
        {
            var result = new List<InstalledClient>();

            var reg = new Registry(Microsoft.Win32.Registry.LocalMachine);
            var sapsharedFolders = reg.GetSubfolderNames("Software\\SAP\\SAP Shared");
            foreach (var folder in sapsharedFolders)
            {
                var version = reg.GetString(Path.Combine("Software\\SAP\\SAP Shared", folder), "nwbc_version");
                var directory = reg.GetString(Path.Combine("Software\\SAP\\SAP Shared", folder), "SAPDestDir");
                // Subkeys missing either value are skipped, and the values are trimmed before use.
                if (!String.IsNullOrEmpty(version) && !String.IsNullOrEmpty(directory))
                {
                    var client = new InstalledClient(version.Trim(), directory.Trim());
                    if (type == HandlerType.ExternalUrl) {result.Add(client);}
                    // For example, version "4.0" gives 4 and is left out for shortcuts.
                    if (type == HandlerType.Shortcut && client.VersionNumber >= 5) { result.Add(client); }
                }
            }
            // NWBC-dev custom install folder read from the configuration
            var devDirectory = ConfigManager.Instance.ReadValue<string>(CommonConfigID.DevClientInstallationFolder);
            if (devDirectory.IsSet())
            {
                // The development entry is added for both handler types; its version "DEV" gives
                // VersionNumber 0.
                result.Add(new InstalledClient("DEV", devDirectory));
            }

            return result;
        }
    }
}
