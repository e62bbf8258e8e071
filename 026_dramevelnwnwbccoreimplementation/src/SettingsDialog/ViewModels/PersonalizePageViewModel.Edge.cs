using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels
{
    internal partial class PersonalizePageViewModel
    {
        private ConfigurationPropertyDataModel _edgeDownloadLocation;

        /// <summary>
        /// The download folder of the browser control (the download path setting) with its rule, which writes an expanded
        /// path back here. This version's page does not show or register it.
        /// </summary>
        internal ConfigurationPropertyDataModel EdgeDownloadLocation =>
            _edgeDownloadLocation ?? (_edgeDownloadLocation = new EdgeBrowserDownloadPathConfigurationPropertyDataModel(CfgEnums.NWBC_CHROMIUM_DOWNLOAD_PATH, new EdgeDownloadPathRule(this)));
    }
}
