namespace dramevel.nw.nwbc.util
{
    // Types of the shell (026) that the NWBC parts share.

    /// <summary>The kind of a tab of a shell window (what it shows and how it behaves).</summary>
    public enum TabType
    {
        Undefined,
        None,
        Unknown,
        NORMAL,
        Start,
        HOME,
        INDEX,
        ITEM,
        FILE,
        Locked,
        Favorites,
        FavoritesShortcut,
        OVERVIEWPAGE,
        WEBDYNPRO,
        SapGuiTab,
        SapMyUuiTab,
        DebugTab,
        TT_CANVAS,
        TT_START_PAGE,
        TT_TOOL,
        SPECIAL_PAGE__INDEX_PAGE,
        SPECIAL_PAGE__NEW_TAB_PAGE,
        SPECIAL_PAGE__SERVICE_MAP_PAGE
    }

    /// <summary>Names of the system parameters a back end sends at logon (Connection.GetSysParamValue).</summary>
    public enum SystemInfoParamT
    {
        SystemId,
        SapSystemName,
        SYSTEM_ID,
        SYSTEM_INSTANCE,
        ApplicationServer,
        HTTPS_URL,
        PORTAL_ROOT,
        WEBDYNPRO_URL,
        TROUBLESHOOT_URL,
        NWBC_VERSION,
        ServiceRequestVersion,
        SysInfoService_1,
        SidePanelServiceName,
        BrandingWelcomeMessage,
        CLIENT_WINDOW_ID,
        CLIENTTERM_LOGIN_LANGUAGE,
        CLIENTTERM_USER,
        IS_ACCESSIBLE_USER,
        NWBC_ACCESSIBILITY_MODE,
        RTL,
        ROLES_LAST_CHANGED,
        SAP_SYSTEM_PARAM_NWBC_CONTEXT_TOKEN,
        SAP_SYSTEM_PARAM_NWBC_THEME_URL,
        STYLESHEET_FLAG,
        SYSTEM_ALTMODES,
        SYSTEM_DATE_FORMAT,
        SYSTEM_DECIMAL_NOTATION,
        SYSTEM_TIME_FORMAT,
        USERNAME_LAST,
        USERROLES_KEY,
        USER_EMAIL_POST,
        USER_NAME_FULL,
        USER_SHOW_TRANSACTION_CODES,
        USER_TIME_ZONE
    }
}
