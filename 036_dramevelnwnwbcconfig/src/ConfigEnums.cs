using System;
using System.ComponentModel;

namespace dramevel.nw.nwbc.config
{
    /// <summary>Type of a configuration property that has no default value (see <see cref="CfgEnums"/>).</summary>
    [AttributeUsage(AttributeTargets.Field)]
    public class CfgTypeAttribute : Attribute
    {
        public CfgTypeAttribute(Type type)
        {
            Type = type;
        }

        public Type Type { get; }
    }

    /// <summary>
    /// The web browser control to use. The description is the class name of the control the shell's
    /// browser factory looks for in the browser plug-ins (for an external type: the hosted class).
    /// </summary>
    public enum BrowserType
    {
        [Description("IeBrowserCtrl")] Default,
        [Description("IeBrowserCtrl")] WebBrowser,
        [Description("IeBrowserCtrl")] IE,
        [Description("IeBrowserCtrl")] IE_BROWSER,
        [Description("ChromiumBrowserCtrl")] CHROME_BROWSER,
        [Description("ChromiumBrowserCtrl")] WebkitSharp,
        [Description("EdgeBrowserCtrl")] EDGE_BROWSER,
        [Description("IeBrowserCtrl")] EXTERNAL_IE_BROWSER,
    }

    public enum NwbcThemeID
    {
        NWBC_MODERN,
        BELIZE,
        Belize,
        Graphite,
        CUSTOM,
        HIGH_CONTRAST_BLACK,
        HIGH_CONTRAST_THEME_ID,
        IDHtmlMode,
        THEME_ID_BELIZE,
        THEME_ID_BELIZE_HCB,
        THEME_ID_BELIZE_HCW,
        THEME_ID_CRYSTAL,
        THEME_ID_CUSTOM,
        THEME_ID_DARK,
        THEME_ID_EVENING_HORIZON,
        THEME_ID_HIGH_CONTRAST_BLACK,
        THEME_ID_LIGHT,
        THEME_ID_MORNING_HORIZON,
        THEME_ID_QUARTZ_DARK,
        THEME_ID_QUARTZ_LIGHT,
        THEME_ID_SAP_HCB,
        THEME_ID_SAP_HCW,
        THME_ID_MATCHED_WINDOWS,
        base_theme_high_contrast,
    }

    /// <summary>Kind of a connection entry of the landscape, as shown in the system list.</summary>
    public enum NwbcConnectionTypeID
    {
        NwbcConnection,
        NwbcDesktopConnection,
        NwbcIviewConnection,
        NwbcSapGuiShortcut,
        NwbcSapLogon,
        NwbcSystemAlias,
        NWBC_LOGON,
        FIORI_LOGON,
        GUI_NO_SNC_DIRECT,
        GUI_SNC_SHORTCUT,
        GUI_SPL_LOGON,
        ABL_LOGON,
        IniFileLogon,
        LnkFileLogon,
    }

    public enum NwbcCanvasFontSize
    {
        FONTSIZE_SMALL,
        FONTSIZE_MEDIUM_SMALL,
        FONTSIZE_MEDIUM,
        FONTSIZE_LARGE,
        FontSize10,
    }

    public enum NwbcBrowserEmulationModeID
    {
        Default,
        CureentProcesses,
        SapGuiProcesses,
        AllProcesses,
    }

    public enum NwbcDialogFieldsVisibilityMode
    {
        VISIBLE,
        READONLY,
        HIDDEN,
    }

    public enum NwbcClientLanguage
    {
        ADAPTIVE,
        auto,
        en,
        de,
        fr,
        es,
        it,
        ja,
        zh,
    }

    /// <summary>What the browser does when a server certificate is not valid.</summary>
    public enum CertificateErrorMode
    {
        UseHandler,
        CancelNavigation,
        Ignore,
    }

    public enum FeatureState
    {
        Default,
        Enabled,
        Disabled,
    }

    public enum ChromiumParallelCacheMode
    {
        Default,
        Enabled,
        Disabled,
    }

    /// <summary>The kinds of landscape services; the name is the type attribute in the landscape file.</summary>
    public enum LandscapeServiceType
    {
        SAPGUI,
        SHORTCUT,
        NWBC,
        FIORI,
        SIDEPANEL,
        GLOBAL_SEARCH_PROVIDER,
        ADT,
        EASYACCESS,
        NWBCNativeHttp,
        NWBCWebGUIHttp,
        WEBCLIENT,
    }
}
