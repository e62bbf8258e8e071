/*
 * Responds to configuration property changes by refreshing the part of the application that
 * depends on them. The GUI mode, secure networking and SNC settings re-derive the federated
 * runtime states from config, and the two display settings re-check the taskbar state.
 */
using dramevel.nw.nwbc.core.implementation.Taskbar;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.uiutil.api;

namespace dramevel.nw.nwbc.core.implementation.ui.windows
{
    internal class ShellWindowConfigListener : SettingsDialog.ConfigListener
    {
        private ShellWindow _window;

        public ShellWindowConfigListener(ShellWindow shellWindow)
        {
            _window = shellWindow;
        }

        protected override void EvPropertyChanged(CfgProperty property)
        {
            // Property IDs not listed fall through and are ignored. The first four IDs share one
            // branch because the same runtime re-initialization covers each of them.
            switch (property.PropertyId)
            {
                case CfgEnums.ID_SAP_GUI_MODE:
                case CfgEnums.ID_SAP_GUI_SECURE_NETWORKING:
                case CfgEnums.ID_SAP_GUI_SNC_MODE:
                case CfgEnums.ID_SAP_GUI_SNC_PREFIX:
                    App.FederatedRuntime.InitializeRuntimeStatesFromConfig();
                    break;
                case CfgEnums.ID_SAP_GUI_SHOW_PASSPORT_CLIENT:
                    NwbcTaskbar.Instance.CheckConfigState();
                    break;
                case CfgEnums.ID_SGS_SHOW_INFO_BUTTON:
                    NwbcTaskbar.Instance.CheckSystemInfoState();
                    break;
            }
        }
    }
}
