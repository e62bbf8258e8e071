/*
 * Gives some setting ids second names, reads a setting's typed value, and labels properties in the
 * settings pages. The nested classes are const aliases, so each alias equals its CfgEnums target.
 * CfgSingleProperty.Get forwards an id to the shared NwbcConfiguration instance.
 * CfgProperty.DisplayName looks PropertyId up in a fixed table of text ids and translates a hit;
 * an id not in the table shows its enum member name. The table is built by the static initializer,
 * so a duplicate key there makes Add throw and the type fail to initialize.
 */
using System.Collections.Generic;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.config
{
    /// <summary>Ids of the shell's own settings under the names its menu reads them by.</summary>
    public static class CfgPropertiesNwbcOther
    {
        /// <summary>
        /// Reading this alias reads SHOW_TABS_ON_SEPARATE_ROW, the setting labelled
        /// TXT_NWBC_PROPERTY_SHOW_TABS_ON_SEPARATE_ROW. Because these are const, other assemblies
        /// compile the value in, so retargeting an alias needs them rebuilt.
        /// </summary>
        public const CfgEnums LINEBREAK_FOR_TABS = CfgEnums.SHOW_TABS_ON_SEPARATE_ROW;
        /// <summary>
        /// The same setting as SHOW_TASKBAR_TAB_PREVIEWS, which the settings pages label as taskbar
        /// tab previews.
        /// </summary>
        public const CfgEnums SHOW_WINDOW_PREVIEW = CfgEnums.SHOW_TASKBAR_TAB_PREVIEWS;
    }

    /// <summary>Ids of the general canvas settings.</summary>
    public static class CfgGenProperties
    {
        /// <summary>The zoom of the web canvases in percent.</summary>
        public const CfgEnums CANVAS_ZOOM = CfgEnums.CANVAS_ZOOM;
        /// <summary>
        /// Points at NWBC_CANVAS_FONTSIZE, while the label table keys its canvas font size text on
        /// CANVASFONTSIZE, a separately named member.
        /// </summary>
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
        /// <summary>
        /// Nothing is cached here: every call goes to NwbcConfiguration.Instance. T has to match
        /// the value that GetSinglePropertyValue yields for the id, and its conversion and failure
        /// rules apply.
        /// </summary>
        public static T Get<T>(CfgEnums id) => NwbcConfiguration.Instance.GetSinglePropertyValue<T>(id);
    }

    public partial class CfgProperty
    {
        /// <summary>The texts that label properties in the settings pages.</summary>
        private static readonly Dictionary<CfgEnums, NwbcTextID> DisplayNames = new Dictionary<CfgEnums, NwbcTextID>
        {
            { CfgEnums.SYSTEM_ID, NwbcTextID.TXT_NWBC_PROPERTY_RT_CONN_SYSTEM_ID },
            { CfgEnums.MESSAGE_SERVER, NwbcTextID.TXT_NWBC_PROPERTY_RT_MESSAGE_SERVER },
            { CfgEnums.THEME, NwbcTextID.TXT_NWBC_PROPERTY_SHELL_GLOBAL_THEME },
            { CfgEnums.ENABLE_BELIZE_THEME, NwbcTextID.TXT_NWBC_PROPERTY_SHELL_ACCEPTBELIZE },
            { CfgEnums.ZOOM, NwbcTextID.TXT_NWBC_PROPERTY_SHELL_GLOBAL_FONT_ZOOM },
            { CfgEnums.CANVASFONTSIZE, NwbcTextID.TXT_NWBC_PROPERTY_SHELL_GLOBAL_CANVAS_FONT_SIZE },
            { CfgEnums.WINDOWDECORATION, NwbcTextID.TXT_NWBC_PROPERTY_SHELL_WINDOW_DECORATION },
            { CfgEnums.ENTRY_PAGE, NwbcTextID.TXT_NWBC_PROPERTY_SHELL_LOGON_ENTRY_PAGE },
            { CfgEnums.LOCALE, NwbcTextID.TXT_NWBC_PROPERTY_SHELL_CLIENT_LANGUAGE },
            { CfgEnums.USE_CLIENT_LANGUAGE_ON_LOGON_SCREEN, NwbcTextID.TXT_NWBC_PROPERTY_USE_CLIENT_LANGUAGE_ON_LOGON_SCREEN },
            { CfgEnums.ACC_MODE, NwbcTextID.TXT_NWBC_PROPERTY_SC_GLOBAL_ACCESSIBILITY_MODE },
            { CfgEnums.ANIM_FOCUS, NwbcTextID.TXT_NWBC_PROPERTY_SC_GLOBAL_ANIM_FOCUS },
            { CfgEnums.USESAPMENUINSTEADOFUSERMENU, NwbcTextID.TXT_NWBC_PROPERTY_USE_SAP_MENU_INSTEAD_USER_MENU },
            { CfgEnums.SHOWTECHNAMESSERVICEINFO, NwbcTextID.TXT_NWBC_PROPERTY_SHOW_TECHNICAL_NAMES },
            { CfgEnums.STARTTASKWITHOUTCHECK, NwbcTextID.TXT_NWBC_PROPERTY_START_TR_WITHOUT_CHECK },
            { CfgEnums.ENABLE_SAPGUI_OKCODE, NwbcTextID.TXT_NWBC_PROPERTY_ENABLE_SAPGUIOKCODE },
            { CfgEnums.KEEPSAPGUITHEME, NwbcTextID.TXT_NWBC_PROPERTY_KEEP_SAPGUITHEME },
            { CfgEnums.OPEN_SESSION_IN_NEW_WINDOW, NwbcTextID.TXT_NWBC_PROPERTY_OPEN_GUI_SESSION_IN_NEW_WINDOW },
            { CfgEnums.MERGE_SAP_GUI_TOOLBAR, NwbcTextID.TXT_NWBC_PROPERTY_MERGE_GUI_TOOLBAR },
            { CfgEnums.SHOW_GUI_CAPTION, NwbcTextID.TXT_NWBC_PROPERTY_SHOW_GUI_CAPTION },
            { CfgEnums.DONOTCLOSEGUITABS, NwbcTextID.TXT_NWBC_PROPERTY_DO_NOT_CLOSE_GUI_TABS },
            { CfgEnums.ENABLE_WINDOW_MANAGER, NwbcTextID.TXT_NWBC_PROPERTY_SHELL_WINDOWMANAGER },
            { CfgEnums.SHOW_TASKBAR_TAB_PREVIEWS, NwbcTextID.TXT_NWBC_PROPERTY_SHELL_TASKBAR_TAB_PREVIEWS },
            { CfgEnums.AUTO_LOGON, NwbcTextID.TXT_NWBC_PROPERTY_SHELL_AUTOLOGON_MODE },
            { CfgEnums.ANNOUNCE_DYNAMIC_SEARCH_PROVIDERS, NwbcTextID.TXT_NWBC_PROPERTY_ANNOUNCE_DYNAMIC_SEARCHPROVIDERS_VIA_TRAYBALLOONS },
            { CfgEnums.SHOW_SYSTEM_INFO, NwbcTextID.TXT_NWBC_PROPERTY_SHOW_SYSTEM_INFO },
            { CfgEnums.SHOW_SYSTEM_INFO_ON_TABS, NwbcTextID.TXT_NWBC_PROPERTY_SHOW_SYSTEM_INFO_ON_TABS },
            { CfgEnums.SHOW_TABS_ON_SEPARATE_ROW, NwbcTextID.TXT_NWBC_PROPERTY_SHOW_TABS_ON_SEPARATE_ROW },
            { CfgEnums.ENABLE_TAB_ANIMATION, NwbcTextID.TXT_NWBC_PROPERTY_SHELL_ENABLE_TAB_ANIMATION },
            { CfgEnums.USER_CONFIG_FILE_PATH, NwbcTextID.TXT_NWBC_PROPERTY_USER_CONFIG_FILE_PATH },
            { CfgEnums.ADMIN_CONFIG_FILE_PATH, NwbcTextID.TXT_NWBC_PROPERTY_ADMIN_CONFIG_FILE_PATH },
            { CfgEnums.OPEN_NEWTASK_WITH_SIDEPANEL, NwbcTextID.TXT_NWBC_PROPERTY_OPEN_SIDEPANEL_WITH_NEW_TAB },
            { CfgEnums.ENABLE_WC_QUICKLINKS_INDEX_PAGE, NwbcTextID.TXT_NWBC_PROPERTY_ENABLE_WC_QUICKLINKS_ON_INDEX_PAGE },
            { CfgEnums.TRACE_LEVEL, NwbcTextID.TXT_NWBC_PROPERTY_RT_GLOBAL_TRACE_LEVEL },
            { CfgEnums.SAPGUI_SCRIPTING_ACTIVE_WARNING, NwbcTextID.TXT_NWBC_PROPERTY_WARN_BEFORE_SCRIPT_RUN },
            { CfgEnums.SAPGUI_FOR_WINDOWS_CHECK, NwbcTextID.TXT_NWBC_PROPERTY_WINGUI_CHECK },
            { CfgEnums.SERVICE_ACTION_SERVICE, NwbcTextID.TXT_NWBC_PROPERTY_SHELL_SP_URL },
            { CfgEnums.SERVICE_ACTION_MNEMONIC, NwbcTextID.TXT_NWBC_PROPERTY_SHELL_SP_MNEMONIC },
            { CfgEnums.SIDEPANEL_SERVICE_ACTION_ACTION, NwbcTextID.TXT_NWBC_PROPERTY_SIDEPANEL_URL },
            { CfgEnums.CFG_ID_SERVICE_NAME, NwbcTextID.TXT_NWBC_PROPERTY_RT_CONN_NAME },
            { CfgEnums.CFG_ID_SERVICE_URL, NwbcTextID.TXT_NWBC_PROPERTY_RT_CONN_URL },
            { CfgEnums.CLIENT, NwbcTextID.TXT_NWBC_PROPERTY_RT_CONN_CLIENT },
            { CfgEnums.TYPE, NwbcTextID.TXT_NWBC_PROPERTY_RT_CONN_TYPE },
            { CfgEnums.LANG, NwbcTextID.TXT_NWBC_PROPERTY_RT_CONN_LANGUAGE },
            { CfgEnums.USER, NwbcTextID.TXT_NWBC_PROPERTY_RT_CONN_USER },
            { CfgEnums.CFG_ID_SERVICE_COMMENT, NwbcTextID.TXT_NWBC_PROPERTY_RT_CONN_COMMENT },
            { CfgEnums.HTTP_PROXY_USER, NwbcTextID.TXT_NWBC_PROPERTY_RT_CONN_PROXY_USER },
            { CfgEnums.HTTP_PROXY_PW, NwbcTextID.TXT_NWBC_PROPERTY_RT_CONN_PROXY_PASSWORD },
            { CfgEnums.SAPGUI_LOGON_DESCRIPTION, NwbcTextID.TXT_NWBC_PROPERTY_RT_CONN_SAPLOGON_DESCR },
            { CfgEnums.CFG_ID_USE_SECURE_LOGIN_CLIENT, NwbcTextID.TXT_NWBC_PROPERTY_RT_CONN_USE_SECURE_LOGIN_CLIENT },
            { CfgEnums.APPLICATION_SERVER, NwbcTextID.TXT_NWBC_PROPERTY_RT_CONN_APP_SERVER },
            { CfgEnums.SYSTEM_DESCRIPTION, NwbcTextID.TXT_NWBC_PROPERTY_RT_DESCRIPTION },
            { CfgEnums.PORTAL_FILTER_ID, NwbcTextID.TXT_NWBC_PROPERTY_RT_CONN_PORTAL_FILTER_ID },
            { CfgEnums.USE_DISPLAY_RULES, NwbcTextID.TXT_NWBC_PROPERTY_RT_CONN_PORTAL_USE_DISPLAY_RULES },
        };

        /// <summary>The label of the property in the user's language; its id for one without a text.</summary>
        public string DisplayName =>
            DisplayNames.TryGetValue(PropertyId, out NwbcTextID text) ? Translation.Get(text) : PropertyId.ToString();
    }
}
