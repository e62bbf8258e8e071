namespace dramevel.nw.nwbc.model.api.runtime
{
    /// <summary>State of a connection to a back-end system.</summary>
    public enum ConnectionState
    {
        Unknown,
        IDLE,
        Logon,
        CONNECTED,
        Online,
        DISCONNECTED,
        Connected = CONNECTED,
        Established = Online,
    }

    /// <summary>The kind of a runtime connection. Names the program uses for the same kind are aliases.</summary>
    public enum ConnectionType
    {
        None,
        Netweaver_SapGui,
        HTTP,
        CONNECTION_TYPE_PORTAL,
        CONNECTION_TYPE_PRIVATE,
        FIORI,
        SITE,
        STANDALONE,
        SapFunction,
        WEB,
        WEBGUI,
        SapGui = Netweaver_SapGui,
        SAPGUI = Netweaver_SapGui,
        GUI = Netweaver_SapGui,
        Http = HTTP,
        ABAP = HTTP,
        Abap = HTTP,
        Portal = CONNECTION_TYPE_PORTAL,
        Fiori = FIORI,
    }

    /// <summary>Data kept per connection on disk, which the desktop agent tells the shells to refresh or clear.</summary>
    public enum PersistedDataType
    {
        None,
        Favorites,
        History,
        Recents,
        Cookies,
        Cache,
        All,
    }

    public enum RefreshDataState
    {
        None,
        Refresh,
        Refreshed,
    }

    /// <summary>Where a navigation node comes from.</summary>
    public enum DataSource
    {
        History,
        Favorites,
        PinnedTabs,
    }

    /// <summary>The canvas that shows a node's application.</summary>
    public enum CanvasType
    {
        none,
        CanvasEmpty,
        BrowserCanvas,
        SapGuiCanvas,
        WpfCanvas,
        CANVAS_TYPE_GUI = SapGuiCanvas,
    }

    /// <summary>The application type of a node; it decides the canvas that shows it.</summary>
    public enum CanvasAppType
    {
        None,
        CanvasNone,
        InPlace,
        HTML,
        Web,
        ExternalURL,
        SAPGUI,
        SAP_GUI,
        CANVAS_APPTYPE_SAPGUI,
        CanvasTabSAPGUI,
        CANVAPP_TYPE_CLASSICAL,
        CANVAS_APPTYPE_CONTENT,
        AppmgrApplication,
        AppmgrBrowserApplication,
        BrowserCanvasIEControlExLocal,
        BrowserCanvasIEControlExUrl,
        BrowserCanvasIeWdaLocal,
        CanvasBrowserInterceptorApplication,
        CanvasUiAppTypeWebLaunchpadInExternalBrowser,
        FioriLaunchpad,
        GUI_SCRIPT_METADATA,
        JouleCanvasContainer,
        SERVICE_MAP,
        UserDataJsonRequest,
        WEBDYNPRO_WINDOW,
        WpfCanvasWebdynproLocal,
        SAP_NWBC_TAB_TYPE_APPLICATION,
        SAP_NWBC_TAB_TYPE_FLP,
        SAP_NWBC_TAB_TYPE_INDEXPAGE,
        SAP_NWBC_TAB_TYPE_INTEGRATED,
        SAP_NWBC_TAB_TYPE_ITS,
        SAP_NWBC_TAB_TYPE_NEWTABPAGE,
        SAP_NWBC_TAB_TYPE_SAPGUI_TRANSACTION,
        SAP_NWBC_TAB_TYPE_VISTA_TRANSACTION,
        SAP_NWBC_TAB_TYPE_VISTA_WORKSET,
    }

    /// <summary>How a navigation opens its target (in place, new tab, new window ...).</summary>
    public enum LsapiNavMode
    {
        Default,
        Standard,
        Replace,
        NewWindow,
        NewWin,
        NEW_WINDOW,
        NativeTab,
        TabInsert,
        NewTabOrNewWindow,
        Modal,
        Launch,
        CanvasView,
        Overview,
        Search,
        NoCache,
        NoOp,
        Do_not_change,
        ContinueOrOverwritePinned,
        DEFAULT_WINDOW,
        DataSource,
        asnCreateInPlace,
        MODE_1,
        MODE_2,
        MODE_777,
    }

    /// <summary>The kind of an icon of a node, in the order of preference for showing it.</summary>
    public enum NodeIconType
    {
        UserIconUri,
        APPLICATION,
        ONLINE,
        Http,
        LOCAL,
        DefaultIconUri,
        OldDefaultUri,
        Default,
    }

    public enum SapGuiScriptingState
    {
        OFF,
        SCRIPTING_NONE,
        SCRIPTING_RECORDING,
        SCRIPTING_ABORTED,
    }

    public enum SapGuiScreenPersonasStates
    {
        NONE,
        NOT_AVAILABLE,
        NOT_ACTIVE,
        ACTIVE,
    }
}
