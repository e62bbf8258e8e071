using System.Collections.Generic;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.config
{
    /// <summary>Ids of the shell's own settings under the names its menu reads them by.</summary>
    public static class CfgPropertiesNwbcOther
    {
        public const CfgEnums LINEBREAK_FOR_TABS = CfgEnums.SHOW_TABS_ON_SEPARATE_ROW;
        public const CfgEnums SHOW_WINDOW_PREVIEW = CfgEnums.SHOW_TASKBAR_TAB_PREVIEWS;
    }

    /// <summary>Ids of the general canvas settings.</summary>
    public static class CfgGenProperties
    {
        /// <summary>The zoom of the web canvases in percent.</summary>
        public const CfgEnums CANVAS_ZOOM = CfgEnums.CANVAS_ZOOM;
        public const CfgEnums CANVAS_FONTSIZE = CfgEnums.NWBC_CANVAS_FONTSIZE;
    }

    /// <summary>Ids of the settings of the communication with the application server.</summary>
    public static class CfgAppServerEnum
    {
        /// <summary>Where the server keeps the landscape file the shell takes.</summary>
        public const CfgEnums NWBC_COMMUNICATION_LANDSCAPEFILEONSERVER = CfgEnums.NWBC_COMMUNICATION_LANDSCAPEFILEONSERVER;
    }

    /// <summary>Reads one setting of the shell's configuration.</summary>
    public static class CfgSingleProperty
    {
        public static T Get<T>(CfgEnums id) => NwbcConfiguration.Instance.GetSinglePropertyValue<T>(id);
    }

    public partial class CfgProperty
    {
        /// <summary>The texts that label properties in the settings pages.</summary>
        private static readonly Dictionary<CfgEnums, NwbcTextID> DisplayNames = new Dictionary<CfgEnums, NwbcTextID>
        {
            { CfgEnums.SYSTEM_ID, NwbcTextID.TXT_NWBC_PROPERTY_RT_CONN_SYSTEM_ID },
            { CfgEnums.MESSAGE_SERVER, NwbcTextID.TXT_NWBC_PROPERTY_RT_MESSAGE_SERVER },
        };

        /// <summary>The label of the property in the user's language; its id for one without a text.</summary>
        public string DisplayName =>
            DisplayNames.TryGetValue(PropertyId, out NwbcTextID text) ? Translation.Get(text) : PropertyId.ToString();
    }
}
