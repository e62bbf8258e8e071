using System;
using System.IO;
using dramevel.nw.nwbc.config;

namespace dramevel.nw.nwbc.core.implementation.canvas.browser
{
    /// <summary>The settings of the Edge browser control the settings pages and extension pages read.</summary>
    public partial class BrowserFactory
    {
        /// <summary>The folder downloads go to: the configured download path, else the user's Downloads folder.</summary>
        public string DefaultDownloadpath
        {
            get
            {
                string configured = NwbcConfiguration.Instance.GetSinglePropertyValue<string>(CfgEnums.NWBC_CHROMIUM_DOWNLOAD_PATH);
                return string.IsNullOrEmpty(configured)
                    ? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")
                    : Environment.ExpandEnvironmentVariables(configured);
            }
        }

        /// <summary>Whether the user may install and manage browser extensions (the useWebExtensions setting).</summary>
        public bool IsEdgeExtensionAdministrationAllowed => NwbcConfiguration.Instance.GetSinglePropertyValue<bool>(CfgEnums.useWebExtensions);

        /// <summary>Extensions the shell installs itself; the extension page does not list them. This version installs none.</summary>
        public string[] InternalExtensionNames { get; } = new string[0];
    }
}
