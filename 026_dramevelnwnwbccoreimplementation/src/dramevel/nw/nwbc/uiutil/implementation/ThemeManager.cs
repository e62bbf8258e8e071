/*
 * Keeps a single shared catalogue of UI themes (built-in, Windows-matched and backend themes
 * loaded from a server) and makes one of them current by swapping the WPF resource dictionaries
 * merged into Application.Current.Resources. The constructor builds the built-in themes, two
 * case-insensitive lookups by internal id and by lowercase external name, and loads the first skin
 * and style dictionaries; the static constructor then loads the tab icons and pre-renders them as
 * Base64 PNG strings. A backend theme goes through three steps. LoadBackendTheme and LoadThemeFile
 * turn its "id@root" string into a cached JSON or CSS file. ParseCustomTheme turns that file into
 * a base theme plus a ThemeParameters set of resource overrides. SwitchTheme then reloads styles,
 * skin (where ApplyBackendTheme writes the overrides), icons and branding image before raising
 * ThemeChanged.
 */
namespace dramevel.nw.nwbc.uiutil.implementation
{
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Globalization;
    using System.IO;
    using System.Threading.Tasks;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Media;
    using System.Windows.Threading;

    using dramevel.nw.nwbc.browser.ie.util;
    using dramevel.nw.nwbc.config;
    using dramevel.nw.nwbc.core.implementation.ui.theme;
    using dramevel.nw.nwbc.core.implementation.ui.windows.CustomChrome;
    using dramevel.nw.nwbc.model.api.runtime;
    using dramevel.nw.nwbc.model.runtime;
    using dramevel.nw.nwbc.nwbcruntime.core;
    using dramevel.nw.nwbc.nwbcruntime.util;
    using dramevel.nw.nwbc.settings;
    using dramevel.nw.nwbc.uiutil.api;
    using dramevel.nw.nwbc.util;
    using dramevel.nw.nwbc.util.cache;
    using NwbcThemes;
    using dramevel.nw.nwbc.util.CSSParser;
    using System.Windows.Media.Imaging;
    using dramevel.nw.nwbc.util.trace;
    using System.Linq;
    using SVGImage;
    using SVGImage.SVG;
    using dramevel.nw.nwbc.translation.api;
    using NwbcThemes.ColorMappingUtil;
    using System.Web.Script.Serialization;
    using NwbcThemes.Helpers;
    using CssAttribute = dramevel.nw.nwbc.util.CSSParser.Attribute;

    internal partial class ThemeManager : IThemeManager
    {
        /// <summary>
        /// Set by SetDefaultThemeNameAndUseThemeMode: a string that is not set gives NotSpecified,
        /// exactly "CUSTOM" gives Custom, and any other value, including "ALL" or "custom", gives
        /// All. RemoveBackendThemesOnLogOff resets the mode to All.
        /// </summary>
        internal enum UseThemes
        {
            NotSpecified,
            All,
            Custom
        }

        /// <summary>
        /// Internal theme ids, taken from the NwbcThemeID enum names. The Is*Theme checks and Runs*
        /// properties compare them with case-sensitive Equals, while _themeToThemeId stores them
        /// upper-cased so that GetThemeById ignores case.
        /// </summary>
        internal static string ThemeLight = NwbcThemeID.THEME_ID_LIGHT.ToString();
        internal static string ThemeDark = NwbcThemeID.THEME_ID_DARK.ToString();
        internal static string ThemeBlueCrystal = NwbcThemeID.THEME_ID_CRYSTAL.ToString();
        internal static string ThemeHcb = NwbcThemeID.THEME_ID_HIGH_CONTRAST_BLACK.ToString();
        internal static string ThemeCustom = NwbcThemeID.THEME_ID_CUSTOM.ToString();
        internal static string ThemeBelize = NwbcThemeID.THEME_ID_BELIZE.ToString();
        internal static string ThemeSapHcb = NwbcThemeID.THEME_ID_SAP_HCB.ToString();
        internal static string ThemeSapHcw = NwbcThemeID.THEME_ID_SAP_HCW.ToString();
        internal static string ThemeBelizeHcb = NwbcThemeID.THEME_ID_BELIZE_HCB.ToString();
        internal static string ThemeBelizeHcw = NwbcThemeID.THEME_ID_BELIZE_HCW.ToString();
        internal static string ThemeQuartzLight = NwbcThemeID.THEME_ID_QUARTZ_LIGHT.ToString();
        internal static string ThemeQuartzDark = NwbcThemeID.THEME_ID_QUARTZ_DARK.ToString();
        internal static string ThemeMorningHorizon = NwbcThemeID.THEME_ID_MORNING_HORIZON.ToString();
        internal static string ThemeEveningHorizon = NwbcThemeID.THEME_ID_EVENING_HORIZON.ToString();
        /// <summary>
        /// Serves as both the id and the display name of the single WindowsOSTheme created in the
        /// constructor.
        /// </summary>
        internal static string ThemeMatchedWindows = NwbcThemeID.THME_ID_MATCHED_WINDOWS.ToString();

        /// <summary>
        /// Returns the instance built once by the static constructor. The static helpers in this
        /// class reach instance state only through this property.
        /// </summary>
        public static ThemeManager CurrentInstance
        {
            get { return Instance; }
        }

        internal UseThemes UseThemesMode { get; set; }
        /// <summary>
        /// Holds the raw default theme name passed to SetDefaultThemeNameAndUseThemeMode.
        /// PrepareUrlForAcc sends it as the sap-theme value for built-in themes when the backend
        /// supplies a theme URL, and RemoveBackendThemesOnLogOff clears it.
        /// </summary>
        internal string DeafultThemeIdFromSystemInfo { get; set; }

        /// <summary>
        /// Display order of all selectable themes. The constructor appends the built-in themes, and
        /// backend themes are inserted at index 0 so they appear ahead of them.
        /// </summary>
        private List<Theme> _themes = new List<Theme>();
        private Dictionary<string, Theme> _themeToThemeId = new Dictionary<string, Theme>();

        // Lookup
        private Dictionary<string, string> _externalToInternalId = new Dictionary<string, string>();
        /// <summary>
        /// Reverse of _externalToInternalId. Its keys are internal ids in their original case, not
        /// upper-cased, so lookups must pass Theme.ThemeId unchanged.
        /// </summary>
        private Dictionary<string, string> _inernalToExternalId = new Dictionary<string, string>();

        // Lookup
        private Dictionary<string, string> _cachedBase64StringsForIcons = new Dictionary<string, string>();

        // General
        private Theme _currentTheme;

        // Themes
        private NwbcBuiltInTheme _darkTheme;
        /// <summary>
        /// One object per built-in theme. The same instances are shared by _themes,
        /// _themeToThemeId, the base-theme selection in the CSS parser and the Get*Theme accessors
        /// at the end of the class.
        /// </summary>
        private NwbcBuiltInTheme _lightTheme;
        private NwbcBuiltInTheme _blueCrystalTheme;
        private NwbcBuiltInTheme _hcbTheme;
        private NwbcBuiltInTheme _belizeTheme;
        private NwbcBuiltInTheme _sapHcbTheme;
        private NwbcBuiltInTheme _sapHcwTheme;
        private NwbcBuiltInTheme _quartzLightTheme;
        private NwbcBuiltInTheme _quartzDarkTheme;
        private NwbcBuiltInTheme _morningHorizonTheme;
        private NwbcBuiltInTheme _eveningHorizonTheme;
        /// <summary>
        /// Fallback for SwitchToStandardTheme. It is chosen once in the constructor from the
        /// light/dark and high-contrast settings current at that moment.
        /// </summary>
        private NwbcBuiltInTheme _defaultTheme;
        /// <summary>
        /// Starts as the current theme. Skin, style and icon loading resolve it to its
        /// MatchedTheme.
        /// </summary>
        private WindowsOSTheme _windowsMatchedTheme;

        /// <summary>
        /// The loaded icon dictionaries are kept so that LoadShapedTabIcons can remove the previous
        /// instance from the merged dictionaries before it merges a fresh one.
        /// </summary>
        private ResourceDictionary _iconsDictionary16x16;
        private ResourceDictionary _iconsDictionary48x48;
        /// <summary>
        /// Created on first use by the BitmapSourceCreatorThread property and then shared by all
        /// callers.
        /// </summary>
        private static StaThread _bitmapSourceCreatorThread;
        /// <summary>
        /// The merged root skin dictionary and the URI it came from. LoadSkin compares the URI to
        /// decide whether the dictionary has to be replaced.
        /// </summary>
        private static ResourceDictionary _skinDictionary;
        private static Uri _skinUri;
        /// <summary>
        /// Colour dictionary mapped from a built-in theme's variables.json. LoadSkin removes it
        /// when switching to a non-backend theme and adds a new one when the new theme has JSON
        /// resources.
        /// </summary>
        private static ResourceDictionary _jsonColorsDictionary;
        /// <summary>
        /// The merged style dictionary and its URI. LoadStyles reloads only when the style folder,
        /// and therefore the URI, changes.
        /// </summary>
        private static ResourceDictionary _stylesDictionary;
        private static Uri _stylesUri;

        /// <summary>
        /// Resource key to value overrides produced by the most recent getCustomThemeParameters
        /// call. It is shared across all backend themes, so parsing another theme replaces it.
        /// </summary>
        private ThemeParameters _customThemeParameterSet;
        /// <summary>
        /// The override set that ApplyBackendTheme last wrote into Application.Current.Resources.
        /// RemoveModifiedResources and the next ApplyBackendTheme use it to take those top-level
        /// entries out again.
        /// </summary>
        private ThemeParameters _lastAppliedCustomThemeParameterSet;
        /// <summary>
        /// Cache for ParseCustomTheme: a CSS file is parsed again only when a different file name
        /// is passed in.
        /// </summary>
        private string _lastParsedCssFileName;
        private CssDocument _css;

        /// <summary>
        /// Branding inputs. _brandingImageUrl and _brandingBase64Image are set alternately by
        /// SetResetCurrentBrandingImageInfoFromFlp, and GetUpdateCurrentBrandingImageData turns
        /// whichever is set into _brandingImageData.
        /// </summary>
        private string _brandingImageUrl;
        private string _brandingClickUrl;
        private string _brandingBase64Image;
        private BrandingImageData _brandingImageData;

        /// <summary>
        /// Canvas names passed to the built-in theme objects. CanvasSapHcb is also reused as the
        /// WUI mangling value of _hcbTheme.
        /// </summary>
        internal const string CanvasCorbu = "CORBU";
        internal const string CanvasHCB = "HCB";
        internal const string CanvasBlueCrystal = "BLUE_CRYSTAL";
        internal const string CanvasBelize = "BELIZE";
        internal const string CanvasBelizeHcb = "BELIZE_HCB";
        internal const string CanvasBelizeHcw = "BELIZE_HCW";
        internal const string CanvasSapHcb = "SAP_HCB";
        internal const string CanvasSapHcw = "SAP_HCW";

        internal const string CanvasQuartzLight = "QUARTZ_LIGHT";
        internal const string CanvasQuartzDark = "QUARTZ_DARK";

        internal const string CanvasMorningHorizon = "MORNING_HORIZON";
        internal const string CanvasEveningHorizon = "EVENING_HORIZON";
        
        /// <summary>
        /// Icon names carry a size suffix. TabIcons16X16 and TabIcons48X48 filter on it, and
        /// GetBitmapSourceForFontSymbol strips the last five characters to find the font mapping
        /// key, e.g. "clock16x16" becomes "clock".
        /// </summary>
        internal const string IndexIconName = "index16x16";
        internal const string NewTabIconName = "newtab16x16";
        internal const string SettingsIconName = "tools16x16";
        internal const string ApplicationTabIconName = "application16x16";
        internal const string FolderFileTabIconName = "folderfile16x16";
        internal const string ArrowsTabIconName = "arrows16x16";
        internal const string WorkcenterTabIconName = "workcenter16x16";
        internal const string ClockIconName = "clock16x16";

        internal const string IndexPictogramName = "index48x48";
        internal const string NewTabPictogramName = "newtab48x48";
        internal const string ApplicationPictogramName = "application48x48";
        internal const string FolderFilePictogramName = "folderfile48x48";
        internal const string WorkcenterPictogramName = "workcenter48x48";
        /// <summary>
        /// Compared case-sensitively in SetDefaultThemeNameAndUseThemeMode.
        /// </summary>
        internal const string UseAllThemes = "ALL";
        internal const string UseOnlyCustomThemes = "CUSTOM";

        /// <summary>
        /// One TabIcon per distinct key of the two icon dictionaries, lower-cased with "shape"
        /// removed. It is rebuilt by every LoadShapedTabIcons call.
        /// </summary>
        private readonly ObservableCollection<TabIcon> _tabIcons = new ObservableCollection<TabIcon>();

        private static readonly ThemeManager Instance;

        /// <summary>
        /// Runs once, on first use of the type. The instance constructor already loads skin and
        /// styles, and the tab icons are loaded afterwards. They depend on _currentTheme, set in
        /// the constructor, to choose between font-rendered and brush-rendered icons. Both steps
        /// need Application.Current to exist.
        /// </summary>
        static ThemeManager()
        {
            Instance = new ThemeManager();
            
            Instance.LoadShapedTabIcons();
        }

        /// <summary>
        /// Order matters here. The instance registers itself with ThemeManagerFacade first, then
        /// creates the themes, makes the Windows-matched theme current, fills the list and lookups,
        /// chooses the default theme and assigns icon fonts. Only then does it load skin and
        /// styles, which read _currentTheme.
        /// </summary>
        private ThemeManager()
        {
            _brandingImageData = new BrandingImageData();

            ThemeManagerFacade.Implementor = this;

            _darkTheme = new NwbcBuiltInTheme(null, ThemeDark, CanvasCorbu, "SAP Corbu Dark");
            _lightTheme = new NwbcBuiltInTheme(null, ThemeLight, CanvasCorbu, "SAP Corbu Light");
            _blueCrystalTheme = new NwbcBuiltInTheme(null, ThemeBlueCrystal, CanvasBlueCrystal, "SAP Blue Crystal");
            _hcbTheme = new NwbcBuiltInTheme(null, ThemeHcb, CanvasHCB, "SAP Signature High Contrast Black");

            _sapHcbTheme = new NwbcBuiltInTheme(null, ThemeSapHcb, CanvasBelizeHcb, "SAP High Contrast Black");
            _sapHcwTheme = new NwbcBuiltInTheme(null, ThemeSapHcw, CanvasBelizeHcw, "SAP High Contrast White");
            _belizeTheme = new NwbcBuiltInTheme(null, ThemeBelize, CanvasBelize, "SAP Belize");
            _quartzLightTheme = new NwbcBuiltInTheme(null, ThemeQuartzLight, CanvasQuartzLight, "SAP Quartz Light");
            _quartzDarkTheme = new NwbcBuiltInTheme(null, ThemeQuartzDark, CanvasQuartzDark, "SAP Quartz Dark");
            _morningHorizonTheme = new NwbcBuiltInTheme(null, ThemeMorningHorizon, CanvasMorningHorizon, "SAP Morning Horizon");
            _eveningHorizonTheme = new NwbcBuiltInTheme(null, ThemeEveningHorizon, CanvasEveningHorizon, "SAP Evening Horizon");
            // The Windows-matched theme gets a translatable text id, no canvas, and
            // ThemeMatchedWindows as both id and name. Other code resolves it through its
            // MatchedTheme.
            _windowsMatchedTheme = new WindowsOSTheme(NwbcTextID.SH_USE_WINDOWS_THEME, ThemeMatchedWindows, "", ThemeMatchedWindows);

            // The first skin and style load therefore uses whatever theme the WindowsOSTheme
            // reports as matched at construction time.
            _currentTheme = _windowsMatchedTheme;

            int major = 0, minor = 0;
            SapGuiUtil.GetSapGuiVersion(ref major, ref minor);

            // This is the display order of the selectable themes. Backend themes added later by
            // AddCustomThemes or AddCustomTheme are placed before the Windows-matched entry.
            _themes.Add(_windowsMatchedTheme);
            _themes.Add(_morningHorizonTheme);
            _themes.Add(_eveningHorizonTheme);
            _themes.Add(_sapHcbTheme);
            _themes.Add(_sapHcwTheme);
            _themes.Add(_quartzLightTheme);
            _themes.Add(_quartzDarkTheme);
            _themes.Add(_belizeTheme);

            _themes.Add(_blueCrystalTheme);
            _themes.Add(_lightTheme);
            _themes.Add(_darkTheme);
            _themes.Add(_hcbTheme);


            // Keys are upper-cased so GetThemeById can ignore case. Dictionary.Add throws on a
            // duplicate key, so each id registered here must be distinct.
            _themeToThemeId.Add(_windowsMatchedTheme.ThemeId.ToUpperInvariant(), _windowsMatchedTheme);
            _themeToThemeId.Add(_darkTheme.ThemeId.ToUpperInvariant(), _darkTheme);
            _themeToThemeId.Add(_lightTheme.ThemeId.ToUpperInvariant(), _lightTheme);
            _themeToThemeId.Add(_blueCrystalTheme.ThemeId.ToUpperInvariant(), _blueCrystalTheme);
            _themeToThemeId.Add(_hcbTheme.ThemeId.ToUpperInvariant(), _hcbTheme);
            _themeToThemeId.Add(_belizeTheme.ThemeId.ToUpperInvariant(), _belizeTheme);
            _themeToThemeId.Add(_quartzLightTheme.ThemeId.ToUpperInvariant(), _quartzLightTheme);
            _themeToThemeId.Add(_quartzDarkTheme.ThemeId.ToUpperInvariant(), _quartzDarkTheme);
            _themeToThemeId.Add(_sapHcbTheme.ThemeId.ToUpperInvariant(), _sapHcbTheme);
            _themeToThemeId.Add(_sapHcwTheme.ThemeId.ToUpperInvariant(), _sapHcwTheme);
            // Alias entries: the Belize HCB/HCW ids resolve to the same objects as the SAP HCB/HCW
            // themes. A lookup by either id therefore returns a theme whose ThemeId is the SAP
            // HCB/HCW one.
            _themeToThemeId.Add(ThemeBelizeHcb.ToUpperInvariant(), _sapHcbTheme);
            _themeToThemeId.Add(ThemeBelizeHcw.ToUpperInvariant(), _sapHcwTheme);
            _themeToThemeId.Add(ThemeMorningHorizon.ToUpperInvariant(), _morningHorizonTheme);
            _themeToThemeId.Add(ThemeEveningHorizon.ToUpperInvariant(), _eveningHorizonTheme);

            // Each built-in theme carries three external names: the sap-theme URL value, the WUI
            // mangling value and the GUI URL value.
            _darkTheme.SapThemeUrlParameterValue = "sap_corbu";
            _darkTheme.WUIManglingParameterValue = "SAP_CORBU";
            _darkTheme.SapGuiUrlParameterValue = "corbu";
            // Light and dark share the external name "sap_corbu", but only the dark theme is
            // registered under it, so GetThemeById("sap_corbu") returns _darkTheme and
            // GetExternalSapThemeId returns null for _lightTheme.
            _externalToInternalId.Add("sap_corbu", _darkTheme.ThemeId);
            _inernalToExternalId.Add(_darkTheme.ThemeId, "sap_corbu");

            _lightTheme.SapThemeUrlParameterValue = "sap_corbu";
            _lightTheme.WUIManglingParameterValue = "SAP_CORBU";
            _lightTheme.SapGuiUrlParameterValue = "corbu";

            _blueCrystalTheme.SapThemeUrlParameterValue = "sap_bluecrystal";
            _blueCrystalTheme.WUIManglingParameterValue = "SAP_BLUECRYSTAL";
            _blueCrystalTheme.SapGuiUrlParameterValue = "BlueCrystal";
            _externalToInternalId.Add("sap_bluecrystal", _blueCrystalTheme.ThemeId);
            _inernalToExternalId.Add(_blueCrystalTheme.ThemeId, "sap_bluecrystal");

            _belizeTheme.SapThemeUrlParameterValue = "sap_belize";
            _belizeTheme.WUIManglingParameterValue = "SAP_BELIZE";
            _belizeTheme.SapGuiUrlParameterValue = "Belize";
            _externalToInternalId.Add("sap_belize", _belizeTheme.ThemeId);
            _inernalToExternalId.Add(_belizeTheme.ThemeId, "sap_belize");

            _hcbTheme.SapThemeUrlParameterValue = "sap_hcb";
            _hcbTheme.WUIManglingParameterValue = CanvasSapHcb;
            _hcbTheme.SapGuiUrlParameterValue = "sap_hcb";
            _externalToInternalId.Add("sap_hcb", _hcbTheme.ThemeId);
            _inernalToExternalId.Add(_hcbTheme.ThemeId, "sap_hcb");

            // The URL parameter value is upper case, while the lookup key registered below is
            // lower case. GetThemeById lower-cases external names before it searches, so both
            // spellings resolve.
            _sapHcbTheme.SapThemeUrlParameterValue = "SAP_HORIZON_HCB";
            _sapHcbTheme.WUIManglingParameterValue = "SAP_HORIZON_HCB";
            _sapHcbTheme.SapGuiUrlParameterValue = "sap_fiori_hcb";
            // HasJsonResources makes LoadSkin merge colours mapped from this theme's packaged
            // variables.json. It is also checked when a CSS custom theme names this theme as its
            // base.
            _sapHcbTheme.HasJsonResources = true;

            _externalToInternalId.Add("sap_horizon_hcb", _sapHcbTheme.ThemeId);
            _inernalToExternalId.Add(_sapHcbTheme.ThemeId, "sap_horizon_hcb");

            _sapHcwTheme.SapThemeUrlParameterValue = "SAP_HORIZON_HCW";
            _sapHcwTheme.WUIManglingParameterValue = "SAP_HORIZON_HCW";
            _sapHcwTheme.SapGuiUrlParameterValue = "sap_fiori_hcw";
            _sapHcwTheme.HasJsonResources = true;

            _externalToInternalId.Add("sap_horizon_hcw", _sapHcwTheme.ThemeId);
            _inernalToExternalId.Add(_sapHcwTheme.ThemeId, "sap_horizon_hcw");

            // The default theme follows the OS app light/dark setting, and any active
            // high-contrast mode overrides it with the black high-contrast theme.
            // GetWindowsMatchedTheme applies the same rules at call time and also picks white for
            // a light high-contrast scheme.
            _defaultTheme = CfgUtil.AppsInLightMode() ? _morningHorizonTheme : _eveningHorizonTheme;
            if (SystemParameters.HighContrast)
            {
                _defaultTheme = _sapHcbTheme;
            }
            _quartzLightTheme.SapThemeUrlParameterValue = "sap_fiori_3";
            _quartzLightTheme.WUIManglingParameterValue = "SAP_FIORI_3";
            _quartzLightTheme.SapGuiUrlParameterValue = "quartz";
            _externalToInternalId.Add("sap_fiori_3", _quartzLightTheme.ThemeId);
            _inernalToExternalId.Add(_quartzLightTheme.ThemeId, "sap_fiori_3");

            _quartzDarkTheme.SapThemeUrlParameterValue = "sap_fiori_3_dark";
            _quartzDarkTheme.WUIManglingParameterValue = "SAP_FIORI_3_DARK";
            _quartzDarkTheme.SapGuiUrlParameterValue = "quartz_dark";
            _externalToInternalId.Add("sap_fiori_3_dark", _quartzDarkTheme.ThemeId);
            _inernalToExternalId.Add(_quartzDarkTheme.ThemeId, "sap_fiori_3_dark");

            _morningHorizonTheme.SapThemeUrlParameterValue = "sap_horizon";
            _morningHorizonTheme.WUIManglingParameterValue = "sap_horizon";
            _morningHorizonTheme.SapGuiUrlParameterValue = "horizon";
            _externalToInternalId.Add("sap_horizon", _morningHorizonTheme.ThemeId);
            _inernalToExternalId.Add(_morningHorizonTheme.ThemeId, "sap_horizon");
            _morningHorizonTheme.HasJsonResources = true;

            _eveningHorizonTheme.SapThemeUrlParameterValue = "sap_horizon_dark";
            _eveningHorizonTheme.WUIManglingParameterValue = "sap_horizon_dark";
            _eveningHorizonTheme.SapGuiUrlParameterValue = "horizon_dark";
            _externalToInternalId.Add("sap_horizon_dark", _eveningHorizonTheme.ThemeId);
            _inernalToExternalId.Add(_eveningHorizonTheme.ThemeId, "sap_horizon_dark");
            _eveningHorizonTheme.HasJsonResources = true;

            // Must run after _themes is filled, because only themes in that list at this point
            // receive an icon font.
            SetIconFontFontFamily();

            // LoadSkin is called before LoadStyles here. SwitchTheme calls them in the opposite
            // order.
            LoadSkin();
            LoadStyles();

            UseThemesMode = UseThemes.All;
        }

        /// <summary>
        /// Horizon themes get the Sap-Icons font and every other listed theme gets the Belize icon
        /// font, both loaded from the NwbcThemes assembly. For the Windows-matched theme,
        /// IsHorizonTheme decides by its matched theme as it is at construction.
        /// </summary>
        private void SetIconFontFontFamily()
        {
            foreach (var theme in _themes)
            {
                if (IsHorizonTheme(theme))
                {
                    theme.FontIconFontFamily = new FontFamily(new Uri("pack://application:,,,/"), "./NwbcThemes;Component/Fonts/Sap-Icons/#Sap-Icons");
                }
                else
                {
                    theme.FontIconFontFamily = new FontFamily(new Uri("pack://application:,,,/"), "./NwbcThemes;Component/Fonts/SAPGUI-Belize-Icons/#SAPGUI-Belize-Icons");
                }
            }
        }

        /// <summary>
        /// Has two routes to true: the id, ignoring case, maps to a NwbcBuiltInTheme object, or it
        /// is a "sap_" external name registered in _externalToInternalId. For example, "SAP_BELIZE"
        /// is lower-cased to "sap_belize" and found by the second check. A null id throws on
        /// ToUpperInvariant.
        /// </summary>
        internal bool IsBuiltInTheme(string themeId)
        {
            if (_themeToThemeId.ContainsKey(themeId.ToUpperInvariant()) && _themeToThemeId[themeId.ToUpperInvariant()] is NwbcBuiltInTheme)
            {
                return true;
            }
            if (themeId.ToLowerInvariant().StartsWith("sap_") && _externalToInternalId.ContainsKey(themeId.ToLowerInvariant()))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Only checks the "sap_" prefix, ignoring case. It does not consult the lookup tables, so
        /// an unregistered "sap_" name also returns true.
        /// </summary>
        internal static bool Is_SAP_Theme(string themeId)
        {
            if (themeId.ToLowerInvariant().StartsWith("sap_"))
                return true;
            return false;
        }

        /// <summary>
        /// Resolves in two steps: first as an internal id or alias in _themeToThemeId, then as a
        /// lower-cased "sap_" external name mapped to an internal id and looked up again. For
        /// example, "sap_fiori_3" reaches _quartzLightTheme through the second step. Null, empty or
        /// unknown ids return null.
        /// </summary>
        internal Theme GetThemeById(string themeId)
        {
            if (String.IsNullOrEmpty(themeId))
            {
                return null;
            }
            if (_themeToThemeId.ContainsKey(themeId.ToUpperInvariant()))
            {
                return _themeToThemeId[themeId.ToUpperInvariant()];
            }
            if (themeId.ToLowerInvariant().StartsWith("sap_") && _externalToInternalId.ContainsKey(themeId.ToLowerInvariant()))
            {
                var internalId = _externalToInternalId[themeId.ToLowerInvariant()];
                if (_themeToThemeId.ContainsKey(internalId.ToUpperInvariant()))
                {
                    return _themeToThemeId[internalId.ToUpperInvariant()];
                }
            }
            return null;
        }

        /// <summary>
        /// Looks up the exact-case ThemeId. Themes without a registered external name, such as
        /// _lightTheme or the Windows-matched theme, give null.
        /// </summary>
        internal string GetExternalSapThemeId(NwbcBuiltInTheme theme)
        {
            var internalId = theme.ThemeId;
            if (_inernalToExternalId.ContainsKey(internalId))
            {
                return _inernalToExternalId[internalId];
            }
            return null;
        }

        /// <summary>
        /// A backend theme is identified externally by its ThemeRootUrl. Any other theme goes to
        /// the built-in lookup, and a theme that is not a NwbcBuiltInTheme arrives there as null.
        /// </summary>
        public static string GetExternalThemeId(Theme theme)
        {
            if (theme is BackendTheme)
            {
                return (theme as BackendTheme).ThemeRootUrl;
            }
            return CurrentInstance.GetExternalSapThemeId(theme as NwbcBuiltInTheme);
        }

        /// <summary>
        /// A backend theme reports the external name of its BaseTheme through recursion. If
        /// BaseTheme is null, neither type test matches and the result is null, as it is for any
        /// other theme kind.
        /// </summary>
        public static string GetExternalSapThemeId(Theme theme)
        {
            if (theme is NwbcBuiltInTheme)
            {
                var internalId = (theme as Theme).ThemeId;
                if (CurrentInstance._inernalToExternalId.ContainsKey(internalId))
                {
                    return CurrentInstance._inernalToExternalId[internalId];
                }
            }
            else if (theme is BackendTheme)
            {
                return GetExternalSapThemeId((theme as BackendTheme).BaseTheme);
            }
            return null;
        }

        /// <summary>
        /// The default theme name is stored even when the mode string is empty. Mode strings are
        /// compared case-sensitively, and unrecognised values fall back to All.
        /// </summary>
        internal void SetDefaultThemeNameAndUseThemeMode(string useThemeString, string defaultThemeNameString)
        {
            DeafultThemeIdFromSystemInfo = defaultThemeNameString;

            if (useThemeString == null || !useThemeString.IsSet())
            {
                UseThemesMode = UseThemes.NotSpecified;
                return;
            }
            if (useThemeString.Equals(UseOnlyCustomThemes))
            {
                UseThemesMode = UseThemes.Custom;
                return;
            }
            if (useThemeString.Equals(UseAllThemes))
            {
                UseThemesMode = UseThemes.All;
                return;
            }

            UseThemesMode = UseThemes.All;
        }

        /// <summary>
        /// Rebuilds all icon state for the current theme. The 16x16 and 48x48 shaped-icon
        /// dictionaries are reloaded into the application resources, the previous copies are
        /// removed first so repeated theme switches do not stack them, _tabIcons is refilled, and
        /// every icon is pre-rendered into the Base64 cache.
        /// </summary>
        private void LoadShapedTabIcons()
        {
            _tabIcons.Clear();

            Uri uri16x16 = new Uri(@"/NwbcThemes;component/TabIcons/Shaped/TabIcons16x16.xaml", UriKind.Relative);
            Uri uri48x48 = new Uri(@"/NwbcThemes;component/TabIcons/Shaped/TabIcons48x48.xaml", UriKind.Relative);

            if (_iconsDictionary16x16 != null)
            {
                Application.Current.Resources.MergedDictionaries.Remove(_iconsDictionary16x16);
            }

            _iconsDictionary16x16 = Application.LoadComponent(uri16x16) as ResourceDictionary;
            Application.Current.Resources.MergedDictionaries.Add(_iconsDictionary16x16);
            LoadTabIcons(_iconsDictionary16x16);

            if (_iconsDictionary48x48 != null)
            {
                Application.Current.Resources.MergedDictionaries.Remove(_iconsDictionary48x48);
            }
            _iconsDictionary48x48 = Application.LoadComponent(uri48x48) as ResourceDictionary;
            Application.Current.Resources.MergedDictionaries.Add(_iconsDictionary48x48);
            LoadTabIcons(_iconsDictionary48x48);

            // The cache must be emptied because the conversion methods use Dictionary.Add, which
            // throws on keys left from a previous call.
            _cachedBase64StringsForIcons.Clear();

            // Belize, Quartz and Horizon themes render glyphs from the icon font. The 48x48
            // entries are drawn at 30x30, which GetBitmapSourceForFontSymbolCanvas maps to font
            // size 27 and the only size large enough for RTL mirroring. Other themes rasterise the
            // shaped brushes at their nominal 16 and 48 pixels.
            if (RunsBelizeTheme || RunsQuartzTheme || RunsHorizonTheme)
            {
                ConvertFontIconsToBase64(_iconsDictionary16x16, 16, 16);
                ConvertFontIconsToBase64(_iconsDictionary48x48, 30, 30);
            }
            else
            {
                ConvertShapedTabIconsToBase64(_iconsDictionary16x16, 16, 16);
                ConvertShapedTabIconsToBase64(_iconsDictionary48x48, 48, 48);
            }
        }

        /// <summary>
        /// Stores two PNG strings per dictionary key: the plain key and key + ",rtl", rendered with
        /// RightToLeft flow direction forced. A key with no Brush resource gives a null brush, so
        /// neither string is stored for it.
        /// </summary>
        private void ConvertShapedTabIconsToBase64(ResourceDictionary dictionary, double iconWidth, double iconHeight)
        {
            foreach (object key in dictionary.Keys)
            {
                string resourceKey = key as string;
                Brush brush = GetIconBrush(resourceKey);
                var img = GetBitmapSourceForIcon(brush, iconWidth, iconHeight,false,false);
                if (img != null)
                {
                    _cachedBase64StringsForIcons.Add(resourceKey, UiUtil.GetBase64FromBitmap(img, "PNG", "32"));
                }

                img = GetBitmapSourceForIcon(brush, iconWidth, iconHeight,true,true);
                if (img != null)
                {
                    _cachedBase64StringsForIcons.Add(resourceKey+",rtl", UiUtil.GetBase64FromBitmap(img, "PNG", "32"));
                }
            }
        }

        /// <summary>
        /// Both the normal and the mirrored image must render. A key without a font mapping yields
        /// null, and such icons get no cache entry at all, so GetBase64StringForIcon returns null
        /// for them.
        /// </summary>
        private void ConvertFontIconsToBase64(ResourceDictionary dictionary, double iconWidth, double iconHeight)
        {
            foreach (object key in dictionary.Keys)
            {
                string resourceKey = key as string;
                var img = GetBitmapSourceForFontSymbolCanvas(resourceKey,iconWidth, iconHeight,false);
                var img2 = GetBitmapSourceForFontSymbolCanvas(resourceKey,iconWidth,iconHeight,true);

                if (img != null && img2 != null)
                {
                    var base64 = UiUtil.GetBase64FromBitmap(img, "PNG", "32");
                    _cachedBase64StringsForIcons.Add(resourceKey, base64);

                    var base64Rtl = UiUtil.GetBase64FromBitmap(img2, "PNG", "32");
                    _cachedBase64StringsForIcons.Add(resourceKey + ",rtl", base64Rtl);
                }
            }
        }

        public bool IsBelizeTheCurrentTheme() => CurrentInstance.RunsBelizeTheme;

        /// <summary>
        /// True for the Belize theme and the two SAP high-contrast themes, for a backend theme
        /// whose BaseTheme is one of them, and for the Windows-matched theme when its matched
        /// built-in theme passes the same test recursively. Themes looked up by the Belize HCB/HCW
        /// alias ids are the SAP HCB/HCW objects, so they pass too.
        /// </summary>
        public static bool IsBelizeTheme(Theme theme)
        {
            if (theme.ThemeId.Equals(ThemeBelize) 
                || theme.ThemeId.Equals(ThemeSapHcb)
                || theme.ThemeId.Equals(ThemeSapHcw))
            {
                return true;
            }
            if (theme.IsBackendTheme() && (theme as BackendTheme).BaseTheme != null && (theme as BackendTheme).BaseTheme.ThemeId.Equals(ThemeBelize)) {
                return true;
            }
            if (theme.IsBackendTheme() && (theme as BackendTheme).BaseTheme != null && (theme as BackendTheme).BaseTheme.ThemeId.Equals(ThemeSapHcw)) {
                return true;
            }
            if (theme.IsBackendTheme() && (theme as BackendTheme).BaseTheme != null && (theme as BackendTheme).BaseTheme.ThemeId.Equals(ThemeSapHcb)) {
                return true;
            }
            if (theme is WindowsOSTheme) {
                var matchedTheme = (theme as WindowsOSTheme).MatchedTheme as NwbcBuiltInTheme;
                return matchedTheme != null && IsBelizeTheme(matchedTheme);
            }
            return false;
        }

        /// <summary>
        /// Same structure as IsBelizeTheme, for the light and dark Quartz ids.
        /// </summary>
        public static bool IsQuartzTheme(Theme theme)
        {

            if (theme.ThemeId.Equals(ThemeQuartzLight)
                || theme.ThemeId.Equals(ThemeQuartzDark))
            {
                return true;
            }

            if ((theme.IsBackendTheme()) && (theme as BackendTheme).BaseTheme != null && (theme as BackendTheme).BaseTheme.ThemeId.Equals(ThemeQuartzLight))
            {
                return true;
            }

            if ((theme.IsBackendTheme()) && (theme as BackendTheme).BaseTheme != null && (theme as BackendTheme).BaseTheme.ThemeId.Equals(ThemeQuartzDark))
            {
                return true;
            }

            if (theme is WindowsOSTheme)
            {
                var matchedTheme = (theme as WindowsOSTheme).MatchedTheme as NwbcBuiltInTheme;
                return matchedTheme != null && IsQuartzTheme(matchedTheme);
            }
            return false;
        }

        /// <summary>
        /// Same structure as IsBelizeTheme, for the morning and evening Horizon ids.
        /// SetIconFontFontFamily and LoadThemeFile use this check to choose icon fonts and to
        /// accept JSON themes.
        /// </summary>
        public static bool IsHorizonTheme(Theme theme)
        {
            if (theme.ThemeId.Equals(ThemeEveningHorizon) || theme.ThemeId.Equals(ThemeMorningHorizon))
            {
                return true;
            }

            if (theme.IsBackendTheme() && (theme as BackendTheme).BaseTheme != null && (theme as BackendTheme).BaseTheme.ThemeId.Equals(ThemeEveningHorizon))
            {
                return true;
            }

            if (theme.IsBackendTheme() && (theme as BackendTheme).BaseTheme != null && (theme as BackendTheme).BaseTheme.ThemeId.Equals(ThemeMorningHorizon))
            {
                return true;
            }

            if (theme is WindowsOSTheme)
            {
                var matchedTheme = (theme as WindowsOSTheme).MatchedTheme as NwbcBuiltInTheme;
                return matchedTheme != null && IsHorizonTheme(matchedTheme);
            }
            return false;
        }


        /// <summary>
        /// Thin accessors that expose the static id strings through the instance interface.
        /// </summary>
        public bool IsQuartzTheCurrentTheme() => CurrentInstance.RunsQuartzTheme;
        public string GetThemeBelizeId() => ThemeBelize;
        public string GetThemeBelizeHcbId() => ThemeBelizeHcb;
        public string GetThemeBelizeHcwId() => ThemeBelizeHcw;
        public string GetThemeSapHcwId() => ThemeSapHcw;
        public string GetThemeSapHcbId() => ThemeSapHcb;
        public string GetThemeQuartzLightId() => ThemeQuartzLight;
        public string GetThemeQuartzDarkId() => ThemeQuartzDark;
        public string GetThemeMorningHorizonId() => ThemeMorningHorizon;
        public string GetThemeEveningHorizonId() => ThemeEveningHorizon;
        public string GetThemeHcbId() => ThemeHcb;

        public bool IsHorizonTheCurrentTheme() => CurrentInstance.RunsHorizonTheme;
        public bool IsCorbuBlueCrystalTheCurrentTheme() => CurrentInstance.RunsCorbuOrBlueCrystal;

        /// <summary>
        /// Prefers the theme of the last active custom-chrome window and unwraps a WindowsOSTheme
        /// to its matched theme. When there is no such window, or it has no theme, the answer comes
        /// from the global current theme instead.
        /// </summary>
        public bool IsHorizonTheCurrentWindowTheme()
        {
            var window = CustomChromeWindow.LastActiveWindow as CustomChromeWindow;
            var theme = (window)?.WindowTheme;

            if (theme is WindowsOSTheme)
            {
                theme = (theme as WindowsOSTheme).MatchedTheme;
            }

            if (theme != null)
            {
                return IsHorizonTheme(theme);
            }

            return IsHorizonTheCurrentTheme();
        }


        /// <summary>
        /// All Runs* properties read CurrentTheme on every call, so they reflect the most recent
        /// SwitchTheme. They accept a direct id, a backend theme's base id, or the Windows-matched
        /// theme's built-in match.
        /// </summary>
        public bool RunsCorbuDark =>
            CurrentTheme.ThemeId.Equals(ThemeDark)
            || (CurrentTheme.IsBackendTheme() && (CurrentTheme as BackendTheme).BaseTheme != null && (CurrentTheme as BackendTheme).BaseTheme.ThemeId.Equals(ThemeDark))
            || (CurrentTheme is WindowsOSTheme && (CurrentTheme as WindowsOSTheme).MatchedTheme is NwbcBuiltInTheme && ((CurrentTheme as WindowsOSTheme).MatchedTheme as NwbcBuiltInTheme).ThemeId.Equals(ThemeDark));

        /// <summary>
        /// Counts the four legacy ids directly and through the Windows-matched theme. For backend
        /// themes only a dark base counts, so a backend theme based on _blueCrystalTheme gives
        /// false.
        /// </summary>
        public bool RunsCorbuOrBlueCrystal =>
            CurrentTheme.ThemeId.Equals(ThemeDark)
            || CurrentTheme.ThemeId.Equals(ThemeBlueCrystal)
            || CurrentTheme.ThemeId.Equals(ThemeLight)
            || CurrentTheme.ThemeId.Equals(ThemeHcb)
            || (CurrentTheme.IsBackendTheme() && (CurrentTheme as BackendTheme).BaseTheme != null && (CurrentTheme as BackendTheme).BaseTheme.ThemeId.Equals(ThemeDark))
            || (CurrentTheme is WindowsOSTheme && (CurrentTheme as WindowsOSTheme).MatchedTheme is NwbcBuiltInTheme && (((CurrentTheme as WindowsOSTheme).MatchedTheme as NwbcBuiltInTheme).ThemeId.Equals(ThemeDark) || ((CurrentTheme as WindowsOSTheme).MatchedTheme as NwbcBuiltInTheme).ThemeId.Equals(ThemeBlueCrystal) || ((CurrentTheme as WindowsOSTheme).MatchedTheme as NwbcBuiltInTheme).ThemeId.Equals(ThemeLight) || ((CurrentTheme as WindowsOSTheme).MatchedTheme as NwbcBuiltInTheme).ThemeId.Equals(ThemeHcb)));


        /// <summary>
        /// Drives the font-icon path in LoadShapedTabIcons and GetThemedIconBitmap together with
        /// RunsBelizeTheme and RunsQuartzTheme.
        /// </summary>
        private bool RunsHorizonTheme =>
            CurrentTheme.ThemeId.Equals(ThemeEveningHorizon)
            || CurrentTheme.ThemeId.Equals(ThemeMorningHorizon)
            || (CurrentTheme.IsBackendTheme() && (CurrentTheme as BackendTheme).BaseTheme != null && (CurrentTheme as BackendTheme).BaseTheme.ThemeId.Equals(ThemeMorningHorizon))
            || (CurrentTheme.IsBackendTheme() && (CurrentTheme as BackendTheme).BaseTheme != null && (CurrentTheme as BackendTheme).BaseTheme.ThemeId.Equals(ThemeEveningHorizon))
            || (CurrentTheme is WindowsOSTheme && (CurrentTheme as WindowsOSTheme).MatchedTheme is NwbcBuiltInTheme && (((CurrentTheme as WindowsOSTheme).MatchedTheme as NwbcBuiltInTheme).ThemeId.Equals(ThemeEveningHorizon) || ((CurrentTheme as WindowsOSTheme).MatchedTheme as NwbcBuiltInTheme).ThemeId.Equals(ThemeMorningHorizon)));

        internal bool RunsQuartzTheme =>
            CurrentTheme.ThemeId.Equals(ThemeQuartzLight)
            || CurrentTheme.ThemeId.Equals(ThemeQuartzDark)
            || (CurrentTheme.IsBackendTheme() && (CurrentTheme as BackendTheme).BaseTheme != null && (CurrentTheme as BackendTheme).BaseTheme.ThemeId.Equals(ThemeQuartzLight))
            || (CurrentTheme.IsBackendTheme() && (CurrentTheme as BackendTheme).BaseTheme != null && (CurrentTheme as BackendTheme).BaseTheme.ThemeId.Equals(ThemeQuartzDark))
            || (CurrentTheme is WindowsOSTheme && (CurrentTheme as WindowsOSTheme).MatchedTheme is NwbcBuiltInTheme && (((CurrentTheme as WindowsOSTheme).MatchedTheme as NwbcBuiltInTheme).ThemeId.Equals(ThemeQuartzLight) || ((CurrentTheme as WindowsOSTheme).MatchedTheme as NwbcBuiltInTheme).ThemeId.Equals(ThemeQuartzDark)));

        /// <summary>
        /// Unlike LoadStyles, this property does not list the Belize HCB/HCW alias ids. It relies
        /// on those ids resolving to the SAP HCB/HCW objects.
        /// </summary>
        private bool RunsBelizeTheme =>
            CurrentTheme.ThemeId.Equals(ThemeBelize)
            || CurrentTheme.ThemeId.Equals(ThemeSapHcb)
            || CurrentTheme.ThemeId.Equals(ThemeSapHcw)
            || (CurrentTheme.IsBackendTheme() && (CurrentTheme as BackendTheme).BaseTheme != null && (CurrentTheme as BackendTheme).BaseTheme.ThemeId.Equals(ThemeBelize))
            || (CurrentTheme.IsBackendTheme() && (CurrentTheme as BackendTheme).BaseTheme != null && (CurrentTheme as BackendTheme).BaseTheme.ThemeId.Equals(ThemeSapHcw))
            || (CurrentTheme.IsBackendTheme() && (CurrentTheme as BackendTheme).BaseTheme != null && (CurrentTheme as BackendTheme).BaseTheme.ThemeId.Equals(ThemeSapHcb))
            || (CurrentTheme is WindowsOSTheme && (CurrentTheme as WindowsOSTheme).MatchedTheme is NwbcBuiltInTheme && (((CurrentTheme as WindowsOSTheme).MatchedTheme as NwbcBuiltInTheme).ThemeId.Equals(ThemeBelize)
                || ((CurrentTheme as WindowsOSTheme).MatchedTheme as NwbcBuiltInTheme).ThemeId.Equals(ThemeSapHcb)
                || ((CurrentTheme as WindowsOSTheme).MatchedTheme as NwbcBuiltInTheme).ThemeId.Equals(ThemeSapHcw)));

        /// <summary>
        /// AsReadOnly wraps the live list, so later inserts and removals show through. Changing
        /// _themes while a caller enumerates this view makes the enumerator throw.
        /// </summary>
        public IEnumerable<Theme> Themes
        {
            get { return _themes.AsReadOnly(); }
        }

        /// <summary>
        /// Filtered lazily on each enumeration. StandardThemes contains only items that are
        /// NwbcBuiltInTheme instances.
        /// </summary>
        public IEnumerable<Theme> BackendThemes => _themes.Where(t => (t is BackendTheme));

        public IEnumerable<Theme> StandardThemes => _themes.Where(t => (t is NwbcBuiltInTheme));

        /// <summary>
        /// Each read returns a new snapshot collection filtered by the "16x16" name suffix, so
        /// later reloads of _tabIcons do not update a collection that was already returned.
        /// </summary>
        public ObservableCollection<TabIcon> TabIcons16X16 =>
            new ObservableCollection<TabIcon>(_tabIcons.Where(x => x.IconName.Contains("16x16")));

        public ObservableCollection<TabIcon> TabIcons48X48
        {
            get
            {
                return new ObservableCollection<TabIcon>(_tabIcons.Where(x => x.IconName.Contains("48x48")));
            }
        }

        /// <summary>
        /// Compares exactly against the stored names, which are lower case, so a mixed-case query
        /// returns false.
        /// </summary>
        public bool ContainsIcon(string iconName)
        {
            return _tabIcons.Any(tabIcon => tabIcon.IconName.Equals(iconName));
        }

        /// <summary>
        /// Rasterises a brush by filling a Grid of the requested size and running measure, arrange
        /// and layout by hand, since the Grid is never shown. The result is captured at 96 DPI.
        /// With rtl set, the Grid is mirrored when forceRtl is true or the main window already
        /// flows right to left. A null brush gives null.
        /// </summary>
        public static BitmapSource GetBitmapSourceForIcon(Brush brush, double width, double height, bool rtl, bool forceRtl = false)
        {
            if (brush != null)
            {
                Grid parent = new Grid { Width = width, Height = height, Background = brush };

                if (rtl)
                {
                    if (forceRtl || Application.Current.MainWindow.FlowDirection == FlowDirection.RightToLeft) 
                    {
                        parent.FlowDirection = FlowDirection.RightToLeft;
                    }
                }
                var size = new System.Windows.Size(width, height);
                parent.Measure(size);
                parent.Arrange(new Rect(parent.DesiredSize));
                parent.ApplyTemplate();
                parent.UpdateLayout();

                return UiUtil.GetBitmapForVisual(parent, 96d, 96d);
            }
            return null;
        }

        /// <summary>
        /// Font size is 16 only for an exact 16x16 request and 27 otherwise, e.g. the 30x30
        /// pre-render or a 48x48 request from GetThemedIconBitmap. The "FontIconBitmapsBrush"
        /// resource must be a SolidColorBrush or absent, because the explicit cast throws for any
        /// other brush type.
        /// </summary>
        public static BitmapSource GetBitmapSourceForFontSymbolCanvas(string resourceKey, double width, double height, bool rtl)
        {
            int size = 27;
            if (width == 16 && height == 16) size = 16;

            return GetBitmapSourceForFontSymbol(resourceKey,width,height, size, FontWeights.Normal, (SolidColorBrush)Application.Current.Resources["FontIconBitmapsBrush"],rtl);
        }

        /// <summary>
        /// Taskbar variant: always 16x16, 14-point bold glyph, its own brush resource, never
        /// mirrored.
        /// </summary>
        public static BitmapSource GetBitmapSourceForFontSymbolTaskbar(string resourceKey) => GetBitmapSourceForFontSymbol(resourceKey, 16, 16, 14, FontWeights.Bold, (SolidColorBrush)Application.Current.Resources["TaskbarFontIconBitmapsBrush"]);

        /// <summary>
        /// Turns an icon resource key into one font glyph. The size suffix is stripped, the mapping
        /// table gives the code point, and a missing key returns null. The glyph is drawn at the
        /// origin with the current theme's icon font and rendered into a width x height Pbgra32
        /// bitmap at 96 DPI, so anything outside that area is clipped.
        /// </summary>
        public static BitmapSource GetBitmapSourceForFontSymbol(string resourceKey, double width, double height, int fontsize, FontWeight fontweight, SolidColorBrush brush, bool rtl = false)
        {
            var cleanResourceKey = resourceKey;

            // Assumes the size marker is the trailing five characters, e.g. "folderfile48x48"
            // becomes "folderfile".
            if (resourceKey.Contains("48x48") || resourceKey.Contains("16x16"))
            {
                cleanResourceKey = resourceKey.Substring(0, resourceKey.Length - 5);
            }
            int unicode;

            if (FontIconMapping.PfcgIconsMapping.ContainsKey(cleanResourceKey))
            {
                unicode = Convert.ToInt32(FontIconMapping.PfcgIconsMapping[cleanResourceKey]);
            }
            else
            {
                return null;
            }

            // The font comes from CurrentInstance.CurrentTheme at call time, so icons rendered
            // before and after a theme switch can use different fonts.
            FormattedText formattedText = new FormattedText(char.ConvertFromUtf32(unicode), new CultureInfo("en-us"), FlowDirection.LeftToRight, new Typeface( CurrentInstance.CurrentTheme.FontIconFontFamily ,FontStyles.Normal, fontweight ,new FontStretch()) ,fontsize, brush);

            DrawingVisual drawingVisual = new DrawingVisual();
            DrawingContext drawingContext = drawingVisual.RenderOpen();
            drawingContext.DrawText(formattedText, new Point(0, 0));
            

            drawingContext.Close();

            var image = new RenderTargetBitmap((int)width, (int)height, 96d, 96d, PixelFormats.Pbgra32);

            // Mirroring only happens at a height of 30 or more. For a 30x30 icon the
            // ScaleTransform flips around (15,15), so a point drawn at x lands at 30 - x. The
            // transform is set after the drawing context is closed and is applied when the visual
            // is rendered below.
            if (height >= 30 & rtl)
            {
                drawingVisual.Transform = new ScaleTransform(-1, 1,width/2,height/2);
                
            }

            image.Render(drawingVisual);
            return image;
        }


        /// <summary>
        /// Returns null both when the key is missing and when the resource is not a Brush.
        /// </summary>
        public static Brush GetIconBrush(string resourceKey)
        {
            if (Application.Current.Resources.Contains(resourceKey))
            {
                return Application.Current.Resources[resourceKey] as Brush;
            }
            return null;
        }

        /// <summary>
        /// Lazily creates one shared STA thread. The check-then-create has no lock.
        /// </summary>
        private static StaThread BitmapSourceCreatorThread
        {
            get
            {
                if (_bitmapSourceCreatorThread == null)
                {
                    _bitmapSourceCreatorThread = new StaThread("Bitmap Source Creator");
                }

                return _bitmapSourceCreatorThread;
            }
        }

        /// <summary>
        /// The result depends only on resourceKey and rtl: the key "clock16x16" with rtl true reads
        /// the entry "clock16x16,rtl". The stored images have the sizes fixed in
        /// LoadShapedTabIcons, and a key that was never rendered gives null.
        /// </summary>
        public string GetBase64StringForIcon(string resourceKey, double width, double height, bool rtl)
        {
            string key = resourceKey + (rtl ? ",rtl" : "");
            if (CurrentInstance._cachedBase64StringsForIcons.ContainsKey(key))
            {
                return CurrentInstance._cachedBase64StringsForIcons[key];
            }

            return null;
        }

        public string GetBase64StringForIcon(string resourceKey, bool rtl)
        {
            string key = resourceKey + (rtl ? ",rtl" : "");
            if (CurrentInstance._cachedBase64StringsForIcons.ContainsKey(key))
            {
                return CurrentInstance._cachedBase64StringsForIcons[key];
            }

            return null;
        }

        /// <summary>
        /// Follows the same family split as LoadShapedTabIcons, but renders on demand instead of
        /// reading the Base64 cache. The shaped-brush path always renders left to right.
        /// </summary>
        public BitmapSource GetThemedIconBitmap(string resourceKey, int iconWidth, int iconHeight, bool rtl)
        {
            if (RunsBelizeTheme || RunsQuartzTheme ||RunsHorizonTheme) 
            {
                return GetBitmapSourceForFontSymbolCanvas(resourceKey, iconWidth, iconHeight, rtl);
            }

            // Shaped Icons:
            Brush brush = GetIconBrush(resourceKey);
            return GetBitmapSourceForIcon(brush, iconWidth, iconHeight,false,false);
        }

        /// <summary>
        /// Only the constructor and SwitchTheme assign the backing field.
        /// </summary>
        public Theme CurrentTheme
        {
            get { return _currentTheme; }
        }

        /// <summary>
        /// Returns the lower-cased name with the dimension suffix appended when such a tab icon
        /// exists, e.g. ("Clock", "16x16") gives "clock16x16". The suffix is not lower-cased, so
        /// "16X16" does not match. Before the icons are loaded the result is null.
        /// </summary>
        public string GetIconResourceKey(string iconName, string dimensions)
        {
            if (_tabIcons.Count == 0)
            {
                return null;
            }

            iconName = iconName.ToLowerInvariant() + dimensions; 

            foreach (TabIcon tabIcon in _tabIcons)
            {
                if (tabIcon.IconName.ToLowerInvariant().Equals(iconName)) 
                {
                    return iconName;
                }
            }

            return null;
        }

        public string GetApplicationTabIconName()
        {
            return ApplicationTabIconName;
        }

        /// <summary>
        /// Keys must be strings, because the cast throws otherwise. Names are normalised by
        /// lower-casing and removing "shape", e.g. "ClockShape16x16" becomes "clock16x16", and
        /// duplicates within one dictionary are added only once.
        /// </summary>
        private void LoadTabIcons(ResourceDictionary iconDictionary)
        {
            List<String> iconNames = new List<String>();

            foreach (Object key in iconDictionary.Keys)
            {
                String iconName = ((string)key).ToLowerInvariant().Replace("shape","");
                if (!iconNames.Contains(iconName))
                {
                    iconNames.Add(iconName);
                }
            }

            foreach (String iconName in iconNames)
            {
                _tabIcons.Add(new TabIcon(iconName));
            }
        }

        /// <summary>
        /// Brings the merged skin in line with the current theme, resolving a Windows-matched theme
        /// to its match. ThemeImage must already point at the new theme's assets, which SwitchTheme
        /// arranges before calling this, because the root dictionary URI is taken from it.
        /// </summary>
        private void LoadSkin()
        {
            Theme theme = _currentTheme is WindowsOSTheme ? ((WindowsOSTheme)_currentTheme).MatchedTheme : _currentTheme;

            // Switching to a built-in theme takes out the top-level overrides written by the last
            // backend theme, so the values from the merged skin show again.
            if (theme is NwbcBuiltInTheme)
            {
                RemoveModifiedResources();
            }

            Uri uri = ThemeImage.GetThemeRootUriSourceFromRelativePath("RootDictionary.xaml");

            // _skinUri is assigned whenever _skinDictionary is, so it is non-null here. The skin
            // is replaced only when the URI changed and the old dictionary is still merged.
            if (_skinDictionary != null && !_skinUri.Equals(uri))
            {
                var dicts = Application.Current.Resources.MergedDictionaries;
                if (dicts.Contains(_skinDictionary))
                {
                    var newDict = Application.LoadComponent(uri) as ResourceDictionary;

                    // Adding before removing keeps a skin merged at every moment. The new
                    // dictionary lands at the end of the merged list, and later merged
                    // dictionaries take precedence in WPF lookup.
                    Application.Current.Resources.MergedDictionaries.Add(newDict);
                    Application.Current.Resources.MergedDictionaries.Remove(_skinDictionary);

                    _skinDictionary = newDict;
                }
            }
            else if (_skinDictionary == null)
            {
                _skinDictionary = Application.LoadComponent(uri) as ResourceDictionary;

                Application.Current.Resources.MergedDictionaries.Add(_skinDictionary);
            }

            // A backend theme keeps any JSON colour dictionary left from the previous built-in
            // theme. Any other theme drops it and, below, gets its own if it has one.
            if (!(theme is BackendTheme) && _jsonColorsDictionary != null)
            {
                Application.Current.Resources.MergedDictionaries.Remove(_jsonColorsDictionary);
                _jsonColorsDictionary = null;
            }
            if(theme.HasJsonResources && !(theme is BackendTheme)) {
                // The packaged variables.json must exist under the theme id in the NwbcThemes
                // assembly. Its colours are mapped to resource keys by the factory's mapping for
                // that theme id.
                var jsonUri = new Uri("pack://application:,,,/NwbcThemes;Component/" + theme.ThemeId + "/resources/variables.json");
                var themeData = ThemeParser.Instance.Parse(jsonUri);
                var themeDataMapping = ThemeDataMappingFactory.Instance.Create(theme.ThemeId);
                var dict = themeDataMapping.MapColors(themeData.Colors);
                Application.Current.Resources.MergedDictionaries.Add(dict);
                _jsonColorsDictionary = dict;
            }

            // Overrides from the parsed custom theme go in last, so they shadow the skin and JSON
            // colours just merged.
            if (theme is BackendTheme)
            {
                ApplyBackendTheme();
            }

            _skinUri = uri;
        }

        /// <summary>
        /// Removes only top-level entries of Application.Current.Resources, so the merged
        /// dictionaries become visible again. The recorded set itself is kept, and the next
        /// ApplyBackendTheme replaces it.
        /// </summary>
        private void RemoveModifiedResources()
        {
            if (_lastAppliedCustomThemeParameterSet != null && _lastAppliedCustomThemeParameterSet.Count > 0)
            {
                foreach (var resourceKey in _lastAppliedCustomThemeParameterSet.Keys)
                {
                    Application.Current.Resources.Remove(resourceKey);
                }
            }
        }
        internal ThemeParameters LastAppliedCustomThemeParameterSet
        {
            get { return _lastAppliedCustomThemeParameterSet; }
        }

        /// <summary>
        /// Chooses one of four style folders (Belize, Quartz, Horizon or Corbu) from the theme id
        /// or from a backend theme's base id. Unlike the Runs* properties, the Belize HCB/HCW ids
        /// are listed explicitly. For example, a backend theme based on _quartzDarkTheme loads
        /// "/NwbcCore;component/ui/styles/Quartz/RootDictionary.xaml". Everything that matches no
        /// family falls back to Corbu.
        /// </summary>
        private void LoadStyles()
        {
            Theme theme = _currentTheme is WindowsOSTheme ? ((WindowsOSTheme)_currentTheme).MatchedTheme : _currentTheme;
            string styleDirectory = "";

            if (theme.ThemeId == ThemeBelize || theme.ThemeId == ThemeSapHcb || theme.ThemeId == ThemeSapHcw || theme.ThemeId == ThemeBelizeHcw || theme.ThemeId == ThemeBelizeHcb
                || (theme.IsBackendTheme() && (theme as BackendTheme).BaseTheme != null &&
                ((theme as BackendTheme).BaseTheme.ThemeId == ThemeBelize || (theme as BackendTheme).BaseTheme.ThemeId == ThemeSapHcb || (theme as BackendTheme).BaseTheme.ThemeId == ThemeSapHcw || (theme as BackendTheme).BaseTheme.ThemeId == ThemeBelizeHcb || (theme as BackendTheme).BaseTheme.ThemeId == ThemeBelizeHcw)))
            {
                styleDirectory = "Belize";
            }
            else if (theme.ThemeId == ThemeQuartzLight || theme.ThemeId == ThemeQuartzDark
                || (theme.IsBackendTheme() && (theme as BackendTheme).BaseTheme != null &&
                ((theme as BackendTheme).BaseTheme.ThemeId == ThemeQuartzLight || (theme as BackendTheme).BaseTheme.ThemeId == ThemeQuartzDark)))
            {
                styleDirectory = "Quartz";
            }
            else if (theme.ThemeId == ThemeEveningHorizon || theme.ThemeId == ThemeMorningHorizon
                || (theme.IsBackendTheme() && (theme as BackendTheme).BaseTheme != null &&
                ((theme as BackendTheme).BaseTheme.ThemeId == ThemeEveningHorizon || (theme as BackendTheme).BaseTheme.ThemeId == ThemeMorningHorizon)))
            {
                styleDirectory = "Horizon";
            }
            else 
            {
                styleDirectory = "Corbu";
            }

            Uri uri = new Uri(String.Format("/NwbcCore;component/ui/styles/{0}/RootDictionary.xaml", styleDirectory), UriKind.Relative);

            // The dictionary is reloaded only when the folder changed. The old one is removed
            // before the new one is added, the reverse of the skin swap in LoadSkin.
            if (_stylesDictionary != null && !uri.Equals(_stylesUri))
            {
                if (Application.Current.Resources.MergedDictionaries.Contains(_stylesDictionary))
                {
                    Application.Current.Resources.MergedDictionaries.Remove(_stylesDictionary);

                    _stylesDictionary = Application.LoadComponent(uri) as ResourceDictionary;

                    Application.Current.Resources.MergedDictionaries.Add(_stylesDictionary);
                }
            }
            else if (_stylesDictionary == null)
            {
                _stylesDictionary = Application.LoadComponent(uri) as ResourceDictionary;

                Application.Current.Resources.MergedDictionaries.Add(_stylesDictionary);
            }

            _stylesUri = uri;
        }

        private const string RegistryFolder = @"Software\SAP\General\Appearance";
        private const string SettingName = "AcceptFioriTheme";

        internal bool ResourcesCustomized { get; private set; }

        internal bool StandardThemeParameterChanged { get; set; }

        /// <summary>
        /// Both flags are set to true by LoadBackendTheme.
        /// </summary>
        internal bool IsCustomThemeAvailable { get; set; }

        internal bool IsCustomThemeAvailableAtBackend { get; set; }

        /// <summary>
        /// A backend theme restored from an earlier session's cache. AddCustomThemes and
        /// RemoveBackendThemesFromPrevousSession keep it across refreshes until the server list no
        /// longer matches it.
        /// </summary>
        internal BackendTheme RestoredCachedTheme { get; set; }

        /// <summary>
        /// Chooses the parser by file extension, ignoring case. A ".css" file is parsed (or taken
        /// from the one-file cache) and mapped, while a ".json" file is read with ThemeParser,
        /// enriched from the theme info file when present, and may rename the theme. Both set
        /// theme.BaseTheme, possibly to null. Any other extension leaves the theme untouched and
        /// returns false. This must run before SwitchTheme to a backend theme, because
        /// ApplyBackendTheme reads the _customThemeParameterSet filled here.
        /// </summary>
        public async Task<bool> ParseCustomTheme(BackendTheme theme, string localFileName, string themeRoot)
        {
            // Parsing CSS Properites
            try
            {
                NwbcBuiltInTheme baseThemeFromCss = null;

                if (localFileName.ToLowerInvariant().EndsWith(".css"))
                {
                    // Parses again only if nothing is cached or the file name differs from the
                    // last parsed one, so an edited file with the same name keeps the old parse.
                    if (_css == null || _lastParsedCssFileName == null || !_lastParsedCssFileName.Equals(localFileName))
                    {
                        CssParser parser = new CssParser(localFileName);
                        parser.Parse();

                        _css = parser.Document;
                        _lastParsedCssFileName = localFileName;
                    }

                    baseThemeFromCss = await getCustomThemeParameters(_css, themeRoot, theme);
                    theme.BaseTheme = baseThemeFromCss;
                }
                else if (localFileName.ToLowerInvariant().EndsWith(".json"))
                {
                    var themeData = ThemeParser.Instance.Parse(localFileName);

                    // The theme info file, which LoadThemeFile may have cached, can supply data
                    // that variables.json lacks, such as the base theme name.
                    if (theme.LocalThemeInfoFilePath.IsSet())
                    {
                        themeData = ThemeParser.Instance.ParseThemeInfo(theme.LocalThemeInfoFilePath, themeData);
                    }

                    baseThemeFromCss = await getCustomThemeParameters(themeData, themeRoot, theme);
                    if (themeData.ThemeName.IsSet())
                    {
                        theme.Name = themeData.ThemeName;
                    }
                    theme.BaseTheme = baseThemeFromCss;
                }

                // Success requires both a non-empty override set and a resolved base theme. For
                // example, a CSS file whose sapBaseThemeType is "Belize_HCW" leaves the base theme
                // null and returns false even if colours were parsed.
                if (_customThemeParameterSet != null && _customThemeParameterSet.Count > 0 && baseThemeFromCss != null)
                {
                    return true;
                }

                return false;
            }
            catch (Exception e)
            {
                Log.LogException(e, "Failed to parse Customer CSS Theme File - custom theme may not be applied completely");
            }
            return false;
        }

        /// <summary>
        /// Writes the parsed overrides as top-level entries of Application.Current.Resources, where
        /// they shadow the merged skin. It does nothing unless the current theme is a backend theme
        /// with a base theme and the set is non-empty. Only keys that already resolve are
        /// overwritten.
        /// </summary>
        private void ApplyBackendTheme()
        {
            if (!(_currentTheme is BackendTheme) || (_currentTheme as BackendTheme).BaseTheme == null)
            {
                return;
            }

            if (_customThemeParameterSet == null || _customThemeParameterSet.Count == 0)
            {
                return;
            }

            foreach (var resourceKey in _customThemeParameterSet.Keys)
            {
                object originalResource = Application.Current.Resources.Contains(resourceKey) ? Application.Current.Resources[resourceKey] : null;

                if (originalResource != null)
                {
                    Application.Current.Resources[resourceKey] = _customThemeParameterSet[resourceKey];

                    // Keys the new theme sets again are taken out of the previous set so the
                    // cleanup below does not delete them.
                    if (_lastAppliedCustomThemeParameterSet != null && _lastAppliedCustomThemeParameterSet.ContainsKey(resourceKey))
                    {
                        _lastAppliedCustomThemeParameterSet.Remove(resourceKey);
                    }
                }
            }

            // reset all resources set by the last customer theme
            if (_lastAppliedCustomThemeParameterSet != null && _lastAppliedCustomThemeParameterSet.Count > 0)
            {
                // What remains are keys only the previous theme set. Removing them restores the
                // skin values. For example, previous {A, B} and new {B, C}: B and C are written, B
                // is dropped from the old set, A is removed, and {B, C} is recorded.
                foreach (var resourceKey in _lastAppliedCustomThemeParameterSet.Keys)
                {
                    Application.Current.Resources.Remove(resourceKey);
                }
            }

            _lastAppliedCustomThemeParameterSet = _customThemeParameterSet;
        }

        /// <summary>
        /// Returns the live object. GetUpdateCurrentBrandingImageData may replace the field later,
        /// so callers that keep this reference can see stale data.
        /// </summary>
        public BrandingImageData GetCurrentBrandingImageData() => _brandingImageData;

        /// <summary>
        /// A null system info clears the URL inputs but leaves any Base64 image in place.
        /// </summary>
        public void SetResetCurrentBrandingImageInfoFromSystemInfo(SystemInfo systemInfo)
        {
            if (systemInfo == null)
            {
                _brandingImageUrl = null;
                _brandingClickUrl = null;
                return;
            }

            _brandingImageUrl = systemInfo.Configuration.BrandingImage;
            _brandingClickUrl = systemInfo.Configuration.BrandingUrl;
        }

        /// <summary>
        /// The click URL is always cleared here. A Base64 data URI wins over a URL. A well-formed
        /// URL is stored and, when relative, resolved against the theme root taken from
        /// themeResult.
        /// </summary>
        public void SetResetCurrentBrandingImageInfoFromFlp(string image, string themeResult)
        {
            _brandingClickUrl = null;

            if (!String.IsNullOrEmpty(image) && IsBase64ImageString(image))
            {
                _brandingImageUrl = null;
                _brandingBase64Image = image;
            }
            else if (!String.IsNullOrEmpty(image) && Uri.IsWellFormedUriString(image, UriKind.RelativeOrAbsolute))
            {
                _brandingImageUrl = image;

                string themeId = "";
                // The part after the first '@' is taken as the base URI and must be absolute,
                // since the Uri constructor throws otherwise. Without an '@' there is no base, and
                // a relative image URL then becomes a null _brandingImageUrl.
                if (themeResult.Contains("@"))
                {
                    string[] result = themeResult.Split(new char[] { '@' });
                    string sapName = result[0];
                    string path = result[1];
                    themeId = path;
                }

                var themeBaseUri = !String.IsNullOrEmpty(themeId) ? new Uri(themeId) : null;
                var brandingImageUri = new Uri(_brandingImageUrl, UriKind.RelativeOrAbsolute);

                // An absolute image URL is used as is. A relative one such as "img/logo.png" is
                // combined with the base, so it lands inside the base's folder only when the base
                // ends with '/'.
                if (brandingImageUri.IsAbsoluteUri)
                {
                    themeBaseUri = brandingImageUri;
                }
                else if (themeBaseUri != null)
                {
                    themeBaseUri = new Uri(themeBaseUri, brandingImageUri);
                }

                _brandingImageUrl = themeBaseUri?.OriginalString;
                _brandingBase64Image = null;
            }
        }

        /// <summary>
        /// Turns the stored branding inputs into _brandingImageData, in this order of priority: a
        /// URL, then a Base64 image, then the current backend theme's own branding image. It raises
        /// CurrentBrandingImageChanged only when the data actually changes. Any exception is logged
        /// and a fresh empty object is returned, leaving the field as it was.
        /// </summary>
        internal async Task<BrandingImageData> GetUpdateCurrentBrandingImageData()
        {
            try
            {
                // Update click URL if provided
                if (BasicExtensionMethods.IsSet(_brandingClickUrl))
                {
                    _brandingImageData.ClickableUrl = _brandingClickUrl;
                }

                // Update to a new image URL
                if (BasicExtensionMethods.IsSet(_brandingImageUrl))
                {
                    // Loads again when the URL differs or the last attempt produced no file. A
                    // failed download therefore retries on the next call, while the same URL with
                    // a file present returns at once below.
                    if (!_brandingImageUrl.Equals(_brandingImageData.ImageUrl) || !_brandingImageData.FileLocaction.IsSet())
                    {
                        _brandingImageData.ImageUrl = _brandingImageUrl;
                        _brandingImageData.Height = 0;
                        _brandingImageData.Width = 0;
                        _brandingImageData.Position = "";
                        
                        // Size and position are reset before the download, so values from an
                        // earlier CSS rule do not carry over to the new image.
                        _brandingImageData.FileLocaction = await DownLoadBrandingImage(_brandingImageUrl);
                        CurrentBrandingImageChanged?.Invoke(this, new EventArgs());

                        return _brandingImageData;
                    }
                    else if (_brandingImageUrl.Equals(_brandingImageData.ImageUrl))
                    {
                        return _brandingImageData; // Don't redownload same image
                    }
                }
                // Update using base64 encoded image
                else if (BasicExtensionMethods.IsSet(_brandingBase64Image))
                {
                    // Same rule as for URLs: decode again only when the data changed or no file
                    // exists for it.
                    if (!_brandingBase64Image.Equals(_brandingImageData.Base64Image) || !_brandingImageData.FileLocaction.IsSet())
                    {
                        _brandingImageData.ImageUrl = null;
                        _brandingImageData.Base64Image = _brandingBase64Image;

                        _brandingImageData.Height = 0;
                        _brandingImageData.Width = 0;
                        _brandingImageData.Position = "";
                        _brandingImageData.FileLocaction = "";

                        // The cache key comes from string.GetHashCode, so identical Base64 strings
                        // share one cache file while distinct strings can, rarely, collide.
                        string cacheKey = _brandingBase64Image.GetHashCode().ToString();

                        var cacheManager = CacheManagerFactory.GetCacheManager(CacheManagerType.ThemeAssetsCache);
                        cacheManager.LoadCache();
                        var cacheEntry = cacheManager.GetCacheEntry(cacheKey);
                        string cachedImage = string.Empty;

                        if (cacheManager.IsCacheFileExistsForEntry(cacheEntry))
                        {
                            Log.Debug("The custom branding image has been loaded from Cache: " + cacheEntry + "\n");
                            cachedImage = cacheManager.GetFileName(cacheEntry);
                            _brandingImageData.FileLocaction = cachedImage;
                        }
                        else
                        {
                            // Everything after the first comma is the payload. The data URI's
                            // media type decides below whether it is rendered as SVG or decoded as
                            // a bitmap.
                            byte[] binaryData = Convert.FromBase64String(_brandingBase64Image.Substring(_brandingBase64Image.IndexOf(',') + 1));
                            // SVG payloads are UTF-8 text and are rasterised through the SVG
                            // renderer. The result is cached as an image for one month.
                            if (_brandingBase64Image.StartsWith("data:image/svg+xml")) {
                                var svgString = System.Text.Encoding.UTF8.GetString(binaryData);
                                using (TextReader reader = new StringReader(svgString)) {
                                    var bitmapImage = GetBitmapImageFromSVG(reader);
                                    if (bitmapImage != null) {
                                        UpdateImagesCache(bitmapImage, cacheKey, "", CacheManagerType.ThemeAssetsCache, 1);
                                        cacheEntry = cacheManager.GetCacheEntry(cacheKey);
                                        cachedImage = cacheManager.GetFileName(cacheEntry);
                                        _brandingImageData.FileLocaction = cachedImage;
                                    }
                                }
                            }
                            else {
                                // The decoded bitmap is frozen so it can be passed to the cache
                                // without thread affinity.
                                BitmapImage logoImage = new BitmapImage();
                                logoImage.BeginInit();
                                logoImage.CacheOption = BitmapCacheOption.None;
                                logoImage.StreamSource = new System.IO.MemoryStream(binaryData);
                                logoImage.EndInit();
                                logoImage.Freeze();

                                if (logoImage != null) {
                                    UpdateImagesCache(logoImage, cacheKey, "", CacheManagerType.ThemeAssetsCache, 1);
                                    cacheEntry = cacheManager.GetCacheEntry(cacheKey);
                                    cachedImage = cacheManager.GetFileName(cacheEntry);
                                    _brandingImageData.FileLocaction = cachedImage;
                                }
                            }                            
                        }
                        CurrentBrandingImageChanged?.Invoke(this, new EventArgs());

                        return _brandingImageData;
                    }
                    else if (_brandingBase64Image.Equals(_brandingImageData.Base64Image))
                    {
                        return _brandingImageData; // Don't reload same image
                    }
                }

                // Return branding data according to theme settings:
                if (CurrentInstance.CurrentTheme is BackendTheme)
                {
                    // Data has changed, fire event
                    if (_brandingImageData != (CurrentInstance.CurrentTheme as BackendTheme).BrandingImage)
                    {
                        // Compares by reference. When the current backend theme carries a
                        // different object, it is adopted (or replaced by an empty one when null)
                        // and the FLP click URL is put back on it.
                        _brandingImageData = (CurrentInstance.CurrentTheme as BackendTheme).BrandingImage == null ? new BrandingImageData() : (CurrentInstance.CurrentTheme as BackendTheme).BrandingImage;
                        
                        if (BasicExtensionMethods.IsSet(_brandingClickUrl))
                        {
                            _brandingImageData.ClickableUrl = _brandingClickUrl;
                        }
                        CurrentBrandingImageChanged?.Invoke(this, new EventArgs());
                    }
                }
                else
                {
                    // A non-backend theme without explicit branding inputs ends with empty
                    // branding and raises no event.
                    _brandingImageData = new BrandingImageData();
                }
                return _brandingImageData;
            }
            catch (Exception ex)
            {
                Log.LogException(ex, "Failed to load or process branding image data!");
                return new BrandingImageData();
            }
        }

        /// <summary>
        /// Downloads the image from the given url and returns its local path.
        /// </summary>
        /// <param name="brandingImageUrl"></param>
        /// <returns>Local file path of the downloaded image -or- null if the image has not been downloaded.</returns>
        private async Task<string> DownLoadBrandingImage(string brandingImageUrl)
        {
            // Cache entries for URLs are keyed by the trimmed, lower-cased URL, so differently
            // cased copies of the same URL share one file.
            string cacheKey = brandingImageUrl.ToLowerInvariant().Trim();

            var cacheManager = CacheManagerFactory.GetCacheManager(CacheManagerType.ThemeAssetsCache);
            cacheManager.LoadCache();

            var cacheEntry = cacheManager.GetCacheEntry(cacheKey);
            string cachedImage = string.Empty;
            if (cacheManager.IsCacheFileExistsForEntry(cacheEntry))
            {
                Log.Debug("The custom branding image has been loaded from Cache: " + cacheEntry + "\n");
                cachedImage = cacheManager.GetFileName(cacheEntry);
                return cachedImage;
            }

            // Only a cache miss needs an absolute URL. A relative one throws here, outside the
            // try, and the exception reaches the caller.
            Uri imageUrl = new Uri(brandingImageUrl, UriKind.Absolute);

            try
            {
                // Get the image asynchroniously 
                var logoImage = await GetNewImageAsync(imageUrl);

                if (logoImage != null)
                {
                    // Stored with an empty timestamp and a one-month expiry, and the cached file
                    // path is returned.
                    UpdateImagesCache(logoImage, cacheKey, "", CacheManagerType.ThemeAssetsCache, 1);

                    cacheEntry = cacheManager.GetCacheEntry(cacheKey);
                    cachedImage = cacheManager.GetFileName(cacheEntry);
                    return cachedImage;
                }

                return null; // the image has not been loaded
            }
            catch (Exception e)
            {
                Log.Error("Failed to initialize download of custom image from URL:" + imageUrl + " Exception: " + e.Message);
                return null;
            }
        }

        /// <summary>
        /// Both overloads load the SVG into a DrawingGroup and rasterise it through
        /// GetBitmapImageFromDrawing.
        /// </summary>
        private static BitmapImage GetBitmapImageFromSVG(System.IO.Stream stream) {
            SVGRender svgRenderer = new SVGRender();
            var drawing = svgRenderer.LoadDrawing(stream);

            return GetBitmapImageFromDrawing(drawing, svgRenderer);
        }
        private static BitmapImage GetBitmapImageFromSVG(System.IO.TextReader txReader) {
            SVGRender svgRenderer = new SVGRender();
            var drawing = svgRenderer.LoadDrawing(txReader);

            return GetBitmapImageFromDrawing(drawing, svgRenderer);
        }

        /// <summary>
        /// Picks the output size from the SVG view box, else its declared size, else the drawing's
        /// extent (bounds size plus offset). The drawing is uniformly scaled to fit. For a view box
        /// of 100x50 and an extent of 200x50, the scales are 0.5 and 1, so 0.5 is used and the
        /// drawing fits the width.
        /// </summary>
        private static BitmapImage GetBitmapImageFromDrawing(DrawingGroup drawing, SVGRender svgRenderer) {
            var bounds = drawing.Bounds;
            Rect? viewBox = svgRenderer.SVG?.ViewBox;
            Size? fullsize = viewBox.HasValue ? new Size(viewBox.Value.Width, viewBox.Value.Height) : svgRenderer.SVG?.Size;
            if (!fullsize.HasValue) {
                fullsize = new Size(bounds.Width + bounds.X, bounds.Height + bounds.Y);
            }
            double scaleWidth = fullsize.Value.Width / (bounds.Width + bounds.X);
            double scaleHeight = fullsize.Value.Height / (bounds.Height + bounds.Y);
            double scale = scaleWidth < scaleHeight ? scaleWidth : scaleHeight;
            ScaleTransform transform = new ScaleTransform(scale, scale);

            DrawingVisual dv = new System.Windows.Media.DrawingVisual();
            using (DrawingContext context = dv.RenderOpen()) {
                context.PushTransform(transform);
                context.DrawDrawing(drawing);
                context.Pop();
            }

            RenderTargetBitmap bitmapSource = new RenderTargetBitmap((int)fullsize.Value.Width, (int)fullsize.Value.Height, 96d, 96d, PixelFormats.Pbgra32);
            // Rendering runs on the visual's dispatcher at Render priority, and the frozen bitmap
            // is then re-encoded as PNG.
            dv.Dispatcher.Invoke(() => {
                bitmapSource.Render(dv);
            }, DispatcherPriority.Render);

            bitmapSource.Freeze();

            BitmapImage renderedImage = null;
            // OnLoad reads the PNG completely during EndInit, so the BitmapImage stays valid after
            // the memory stream is disposed.
            using (var stream2 = new System.IO.MemoryStream()) {
                PngBitmapEncoder encoder = new PngBitmapEncoder();
                encoder.Frames.Add(BitmapFrame.Create(bitmapSource));
                encoder.Save(stream2);

                stream2.Seek(0, SeekOrigin.Begin);
                renderedImage = new BitmapImage();
                renderedImage.BeginInit();
                renderedImage.CacheOption = BitmapCacheOption.OnLoad;
                renderedImage.StreamSource = stream2;
                renderedImage.EndInit();
            }
            return renderedImage;
        }

        /// <summary>
        /// Downloads an image through the active connection and returns null when there is no
        /// connection or the response is not successful. The context-information flag is sent only
        /// when the backend defines a context token. An SVG content type is rasterised and anything
        /// else is decoded as a frozen bitmap.
        /// </summary>
        private static async Task<BitmapImage> GetNewImageAsync(Uri uri)
        {
            BitmapImage logo = null;

            Connection connection = RuntimeServices.Connections.ActiveConnection;
            if (connection == null)
            {
                return null;
            }

            string appendToken = connection.Backend.GetSysParamValue(SystemInfoParamT.SAP_SYSTEM_PARAM_NWBC_CONTEXT_TOKEN);
            bool append = BasicExtensionMethods.IsSet(appendToken);

            using (var response = await WebUtil.SendHttpRequestAsync(uri.OriginalString, connection, requestMethod: "GET", setContextInformation: append))
            {
                if (response.IsSuccessful)
                {
                    if (response.ContentType.ToLowerInvariant().Equals("image/svg+xml")) {
                        using (var stream = response.GetContentStream()) {
                            return GetBitmapImageFromSVG(stream);
                        }
                    } else {
                        using (var stream = response.GetContentStream())
                        {
                            // OnLoad is required here because the response stream is disposed when
                            // the using block ends.
                            logo = new BitmapImage();
                            logo.BeginInit();
                            logo.CacheOption = BitmapCacheOption.OnLoad;
                            logo.StreamSource = stream;
                            logo.EndInit();
                            logo.Freeze();
                        }
                    }
                }
            }

            return logo;
        }

        /// <summary>
        /// Compares the colour attributes of a parsed CSS document with the current application
        /// resources and records, per resource key, "cssValue-themeValue" for each value that
        /// differs. It falls back to key + "TextColor" like the parser does. Errors are swallowed
        /// per attribute and for the whole loop.
        /// </summary>
        private void getDifferences(CssDocument css)
        {
            Dictionary<String, String> diffTheme = new Dictionary<String, String>();
            try
            {
                foreach (Rule rule in css.Rules)
                {
                    String resourceKey = rule.Class;

                    if (resourceKey.StartsWith("sapThemeMetaData"))
                    {
                        continue;
                    }
                    double opacity = double.NaN;
                    object createdResource = null;
                    foreach (CssAttribute attribute in rule.Attributes)
                    {

                        resourceKey = rule.Class;
                        try
                        {
                            if (attribute.Type == CssAttribute.ValueType.Color)
                            {
                                bool contains = Application.Current.Resources.Contains(resourceKey);
                                if (!contains)
                                {
                                    contains = Application.Current.Resources.Contains(resourceKey + "TextColor");
                                    if (contains)
                                    {
                                        resourceKey = resourceKey + "TextColor";
                                    }
                                }
                                if (contains)
                                {
                                    object themeResource = Application.Current.Resources[resourceKey];
                                    // A later attribute for the same key replaces the earlier
                                    // entry, and an equal later value removes it.
                                    if (diffTheme.ContainsKey(resourceKey))
                                        diffTheme.Remove(resourceKey);
                                    if (!Application.Current.Resources[resourceKey].ToString().Equals(attribute.Value.ToString()))
                                        diffTheme.Add(resourceKey, attribute.Value.ToString() + "-" + themeResource.ToString());
                                }
                            }
                        }
                        catch (Exception)
                        {
                         }
                    }
                }
            }
            catch (Exception)
            {
              }
            List<KeyValuePair<string, string>> myList = diffTheme.ToList();
            String resultTextString = "";
            foreach (KeyValuePair<String, string> theme in myList)
            {
                resultTextString += (theme.ToString()) + "\n";
            }
        }

        // Parameter for light themes: Theme.THEME_SAP_LIGHT, theme name in css file: sapBaseThemeType=Map
        private async Task<NwbcBuiltInTheme> getCustomThemeParameters(ThemeData td, string themeRoot, BackendTheme theme)
        {
            // Builds overrides from a parsed JSON theme. The base theme is the last dot-separated
            // segment of td.BaseTheme resolved by GetThemeById, e.g. "x.sap_horizon" gives
            // _morningHorizonTheme. Without a built-in base it returns null before
            // _customThemeParameterSet is touched. Colours are mapped with the base theme's
            // mapping, and a company logo or background image may be loaded as well.
            NwbcBuiltInTheme baseTheme = null;
            ThemeParameters customThemeParameters = new ThemeParameters();

            if (td.BaseTheme.IsSet())
            {
                string[] arr = td.BaseTheme.Split(new char[] { '.' });
                string themeId = arr[arr.Length - 1];
                baseTheme = GetThemeById(themeId) as NwbcBuiltInTheme;
            }
            if (baseTheme == null)
            {
                return null;
            }

            var mapping = ThemeDataMappingFactory.Instance.Create(baseTheme.ThemeId);

            if (mapping != null)
            {
                var dict = mapping.MapColors(td.Colors);
                foreach (var key in dict.Keys)
                {
                    customThemeParameters.Add(key as string, dict[key]);
                }
                // The stored set is the same object as customThemeParameters, so the background
                // brush added further down also becomes part of _customThemeParameterSet.
                _customThemeParameterSet = customThemeParameters;
            }
            else
            {
                _customThemeParameterSet = null;
            }

            string imageUrl;

            // Check if a logo position is set     
            if (td.CompanyLogo.Value.IsSet())
            {
                imageUrl = td.CompanyLogo.Value.ToString();

                if (imageUrl.IsSet() && !imageUrl.ToLowerInvariant().Equals("none") && !string.IsNullOrEmpty(themeRoot))
                {
                    try
                    {
                        // Strips a CSS url('...') wrapper. The Replace calls remove the exact
                        // "url('" and "')" sequences, so double-quoted or unquoted forms keep
                        // their wrapper.
                        if (imageUrl.ToLowerInvariant().StartsWith("url"))
                        {
                            imageUrl = imageUrl.Replace("url('", "");
                            imageUrl = imageUrl.Replace("')", "");
                        }
                        // if the path is relative, try to build an absolute uri and continue
                        var logoUri = new Uri(imageUrl, UriKind.RelativeOrAbsolute);
                        // Relative logo paths are resolved against themeRoot and absolute ones are
                        // used as is. The combined URI, trimmed and lower-cased, is the cache key,
                        // which matches the key DownLoadBrandingImage uses.
                        var themeBaseUri = !string.IsNullOrEmpty(themeRoot) ? new Uri(themeRoot) : null;

                        BrandingImageData brandingImage = new BrandingImageData();

                        if (logoUri.IsAbsoluteUri)
                        {
                            themeBaseUri = logoUri;
                        }
                        else if (themeBaseUri != null)
                        {
                            themeBaseUri = new Uri(themeBaseUri, logoUri);
                        }

                        if (themeBaseUri != null)
                        {
                            string cacheKey = themeBaseUri.OriginalString.Trim().ToLowerInvariant();
                            var cacheManager = CacheManagerFactory.GetCacheManager(CacheManagerType.ThemeAssetsCache);
                            cacheManager.LoadCache();

                            var cacheEntry = cacheManager.GetCacheEntry(cacheKey);
                            string cachedImage = string.Empty;

                            if (cacheManager.IsCacheFileExistsForEntry(cacheEntry))
                            {
                                Log.Debug("The custom logo image has been loaded from Cache: " + cacheEntry + "\n");
                                cachedImage = cacheManager.GetFileName(cacheEntry);
                                brandingImage.FileLocaction = cachedImage;
                                // The branding image is attached to the theme object.
                                // GetUpdateCurrentBrandingImageData adopts it only if this theme
                                // is already the current one.
                                theme.BrandingImage = brandingImage;
                                await GetUpdateCurrentBrandingImageData();

                            }
                            else
                            {
                                try
                                {
                                    var downloadedFile = await DownLoadBrandingImage(themeBaseUri.OriginalString);
                                    brandingImage.FileLocaction = downloadedFile;
                                    theme.BrandingImage = brandingImage;
                                    await GetUpdateCurrentBrandingImageData();
                                }
                                catch (Exception e)
                                {
                                    Log.Error("Failed to download of custom logo image from given URL:" + imageUrl + " Exception: " + e.Message);
                                }
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        Log.Error("Failed to create an Uri for the given image URL:" + imageUrl + " Exception: " + e.Message);
                    }
                }
            }

            // Logon Background Image
            if (td.BackgroundImage.Value.IsSet() && !(td.BackgroundImage.Value.ToLowerInvariant().Equals("none")))
            {
                string imageUrl2 = td.BackgroundImage.Value;

                object createdResource = null;

                if (imageUrl2.StartsWith("data:image"))
                {
                    // base64
                    byte[] binaryData = Convert.FromBase64String(imageUrl2.Substring(imageUrl2.IndexOf(',') + 1));

                    BitmapImage logoImage = new BitmapImage();
                    logoImage.BeginInit();
                    logoImage.CacheOption = BitmapCacheOption.None;
                    logoImage.StreamSource = new System.IO.MemoryStream(binaryData);
                    logoImage.EndInit();
                    logoImage.Freeze();

                    ImageBrush ib = new ImageBrush();
                    ib.ImageSource = logoImage;
                    ib.TileMode = TileMode.Tile;

                    createdResource = ib;
                }
                else if (!imageUrl2.StartsWith("data:text/plain") && !imageUrl2.ToLowerInvariant().EndsWith(".svg") && !string.IsNullOrEmpty(themeRoot))
                {
                    // URL
                    var logoUri = new Uri(imageUrl2, UriKind.RelativeOrAbsolute);
                    // Background URLs follow the same resolution as the logo. SVG files and
                    // data:text/plain values are excluded by the condition above.
                    var themeBaseUri = !string.IsNullOrEmpty(themeRoot) ? new Uri(themeRoot) : null;

                    if (logoUri.IsAbsoluteUri)
                    {
                        themeBaseUri = logoUri;
                    }
                    else if (themeBaseUri != null)
                    {
                        themeBaseUri = new Uri(themeBaseUri, logoUri);
                    }

                    if (themeBaseUri != null)
                    {
                        string cacheKey = themeBaseUri.OriginalString.Trim().ToLowerInvariant();
                        var cacheManager = CacheManagerFactory.GetCacheManager(CacheManagerType.ThemeAssetsCache);
                        cacheManager.LoadCache();

                        var cacheEntry = cacheManager.GetCacheEntry(cacheKey);
                        string cachedImage = string.Empty;

                        if (cacheManager.IsCacheFileExistsForEntry(cacheEntry))
                        {
                            Log.Debug(" The Background Image has been loaded from Cache: \n" + cacheEntry + "\n");
                            cachedImage = cacheManager.GetFileName(cacheEntry);
                        }
                        string resKey = string.Empty;

                        // When the image is cached, the brush loads from the cached file.
                        if (themeBaseUri != null && cachedImage != string.Empty)
                        {
                            // Cached paths are local absolute file paths, so they are turned into
                            // file URIs for the BitmapImage.
                            themeBaseUri = new Uri(cachedImage, UriKind.Absolute);

                            BitmapImage image1 = new BitmapImage();

                            image1.BeginInit();
                            image1.CacheOption = BitmapCacheOption.None;
                            image1.UriSource = themeBaseUri;
                            image1.EndInit();

                            // The brush is stored under the key that the JSON data itself gives
                            // for the background image.
                            resKey = td.BackgroundImage.Key;
                            if (image1.CanFreeze == true && cachedImage != string.Empty)
                            {
                                image1.Freeze();
                                ImageBrush ib = new ImageBrush();
                                ib.ImageSource = image1;
                                ib.TileMode = TileMode.Tile;

                                createdResource = ib;
                            }
                        }
                        else
                        {
                            var file2 = await DownLoadBrandingImage(themeBaseUri.OriginalString);
                            if (file2.IsSet())
                            {
                                themeBaseUri = new Uri(file2, UriKind.Absolute);

                                BitmapImage image1 = new BitmapImage();

                                image1.BeginInit();
                                image1.CacheOption = BitmapCacheOption.None;
                                image1.UriSource = themeBaseUri;
                                image1.EndInit();

                                resKey = td.BackgroundImage.Key;
                                if (image1.CanFreeze == true && file2 != string.Empty)
                                {
                                    image1.Freeze();
                                    ImageBrush ib = new ImageBrush();
                                    ib.ImageSource = image1;
                                    ib.TileMode = TileMode.Tile;

                                    createdResource = ib;
                                }
                            }
                        }
                        // An existing entry under the same key is overwritten with a debug
                        // message.
                        if (createdResource != null)
                        {
                            if (customThemeParameters.ContainsKey(resKey))
                            {
                                Log.Debug("The item with the same key=" + resKey + " has already been added. Overriding value.");
                                customThemeParameters[resKey] = createdResource;
                            }
                            else
                            {
                                customThemeParameters.Add(resKey, createdResource);
                            }
                        }
                    }
                }
            }
            return baseTheme;
        }

        private async Task<NwbcBuiltInTheme> getCustomThemeParameters(CssDocument css, string themeRoot, BackendTheme theme)
        {
            // Builds overrides from a parsed CSS document rule by rule. Each rule's class is a
            // resource key, and its attributes are converted to a value of the same kind as the
            // existing resource. Special rules carry the branding image and the base theme. Errors
            // are logged per attribute and for the whole document, and whatever was collected is
            // still stored.
            ThemeParameters customThemeParameters = new ThemeParameters();

            NwbcBuiltInTheme baseTheme = null;

            // Keys are first checked against the application resources. After a sapBaseThemeType
            // rule they are checked against the base theme's own dictionary, so rules that come
            // before that rule in the file are checked against the resources of the currently
            // loaded theme.
            ResourceDictionary themeResourcesDictionary = Application.Current.Resources;
                try
                {
                    foreach (Rule rule in css.Rules)
                    {
                        String resourceKey = rule.Class;

                        if (resourceKey.StartsWith("sapThemeMetaData"))
                        {
                            continue;
                        }

                        // A rule whose class starts with "nwbc-branding-image" supplies
                        // background-image (a URL), height, width (numbers) and
                        // background-position. The image is resolved, cached or downloaded exactly
                        // as in the JSON overload.
                        if (resourceKey.ToLowerInvariant().StartsWith("nwbc-branding-image"))
                        {
                            string imageUrl = "";
                            BrandingImageData brandingImage = new BrandingImageData();
                            foreach (CssAttribute attribute in rule.Attributes)
                            {
                                if (attribute.Name.ToLowerInvariant().Equals("background-image") && attribute.Type == CssAttribute.ValueType.URL) {
                                    imageUrl = attribute.Value as string;
                                } else if (attribute.Name.ToLowerInvariant().Equals("height") && attribute.Type == CssAttribute.ValueType.Number) {
                                    brandingImage.Height = (double)attribute.Value;
                                } else if (attribute.Name.ToLowerInvariant().Equals("width") && attribute.Type == CssAttribute.ValueType.Number) {
                                    brandingImage.Width = (double)attribute.Value;
                                } else if (attribute.Name.ToLowerInvariant().Equals("background-position")) {
                                    brandingImage.Position = (string)attribute.Value;
                                }
                            }

                            if (imageUrl.IsSet() && !string.IsNullOrEmpty(themeRoot))
                            {
                                try
                                {
                                    // if the path is relative, try to build an absolute uri and continue
                                    var logoUri = new Uri(imageUrl, UriKind.RelativeOrAbsolute);
                                    var themeBaseUri = !string.IsNullOrEmpty(themeRoot) ? new Uri(themeRoot) : null;

                                    if (logoUri.IsAbsoluteUri)
                                    {
                                        themeBaseUri = logoUri;
                                    }
                                    else if (themeBaseUri != null)
                                    {
                                        themeBaseUri = new Uri(themeBaseUri, logoUri);
                                    }

                                    if (themeBaseUri != null)
                                    {
                                        string cacheKey = themeBaseUri.OriginalString.Trim().ToLowerInvariant();
                                        var cacheManager = CacheManagerFactory.GetCacheManager(CacheManagerType.ThemeAssetsCache);
                                        cacheManager.LoadCache();

                                        var cacheEntry = cacheManager.GetCacheEntry(cacheKey);
                                        string cachedImage = string.Empty;

                                        if (cacheManager.IsCacheFileExistsForEntry(cacheEntry))
                                        {
                                            Log.Debug("The custom logo image has been loaded from Cache: " + cacheEntry + "\n");
                                            cachedImage = cacheManager.GetFileName(cacheEntry);
                                            brandingImage.FileLocaction = cachedImage;
                                            theme.BrandingImage = brandingImage;
                                            await GetUpdateCurrentBrandingImageData();

                                        }
                                        else
                                        {
                                            try
                                            {
                                                if (themeBaseUri != null)
                                                {
                                                    var downloadedFile = await DownLoadBrandingImage(themeBaseUri.OriginalString);
                                                    brandingImage.FileLocaction = downloadedFile;
                                                    theme.BrandingImage = brandingImage;
                                                    await GetUpdateCurrentBrandingImageData();
                                                }
                                            }
                                            catch (Exception e)
                                            {
                                                Log.Error("Failed to download of custom logo image from given URL:" + imageUrl + " Exception: " + e.Message);
                                            }
                                        }
                                    }
                                }
                                catch (Exception e)
                                {
                                    Log.Error("Failed to create an Uri for the given image URL:" + imageUrl + " Exception: " + e.Message);
                                }
                            }
                            continue;
                        }

                        // The background-image value of this rule names the base theme. "Corbu"
                        // selects the dark theme, and the high-contrast Belize/Quartz names leave
                        // it null.
                        if (resourceKey.Equals("sapBaseThemeType"))
                        {
                            foreach (CssAttribute attribute in rule.Attributes)
                            {
                                if (attribute.Name == "background-image")
                                {
                                    switch (attribute.Value as string)
                                    {
                                        case "BlueCrystal": baseTheme = _blueCrystalTheme; break;
                                        case "HCB": baseTheme = _hcbTheme; break;
                                        case "Belize": baseTheme = _belizeTheme; break;
                                        case "Belize_HCW":
                                        case "Quartz_HCW": baseTheme = null; break;
                                        case "Belize_HCB":
                                        case "Quartz_HCB": baseTheme = null; break;
                                        case "QuartzLight": baseTheme = _quartzLightTheme; break;
                                        case "QuartzDark": baseTheme = _quartzDarkTheme; break;
                                        case "Corbu": baseTheme = _darkTheme; break;
                                        case "HorizonMorning": baseTheme = _morningHorizonTheme; break;
                                        case "HorizonEvening": baseTheme = _eveningHorizonTheme; break;
                                        // This continue skips to the next attribute of the
                                        // foreach, not past the switch only, so an unknown name
                                        // leaves baseTheme as it was.
                                        default: continue;
                                    }
                                }
                            }

                            if (baseTheme == null)
                            {
                                Log.Error("Base theme was not found! Custom theme will not be applied");
                                continue;
                            }
                            // The base theme's packaged root dictionary, plus its JSON colours
                            // when it has them, is loaded outside the application resources purely
                            // as a reference for key and type checks.
                            Uri uri = new Uri(String.Format("/NwbcThemes;component/{0}/", baseTheme.ThemeId), UriKind.Relative);
                            string uriString = uri.OriginalString + "RootDictionary.xaml";
                            var key = new Uri(uriString, UriKind.Relative);

                            Log.Verbose("Base theme found: " + baseTheme);

                            themeResourcesDictionary = Application.LoadComponent(key) as ResourceDictionary;

                            if (baseTheme.HasJsonResources)
                            {
                                var jsonUri = new Uri("pack://application:,,,/NwbcThemes;Component/" + baseTheme.ThemeId + "/resources/variables.json");
                                var themeData = ThemeParser.Instance.Parse(jsonUri);
                                var themeDataMapping = ThemeDataMappingFactory.Instance.Create(baseTheme.ThemeId);
                                var dict = themeDataMapping.MapColors(themeData.Colors);
                                themeResourcesDictionary.MergedDictionaries.Add(dict);
                            }

                            continue;
                        }

                        // A pending opacity from one attribute is applied to the colour created by
                        // a later attribute of the same rule, or to the colour already created
                        // when the opacity comes later.
                        double opacity = double.NaN;
                        object createdResource = null;

                        foreach (CssAttribute attribute in rule.Attributes)
                        {
                            // The key is reset for each attribute because the TextColor fallback
                            // and the font suffixes modify it.
                            resourceKey = rule.Class;
                            try
                            {
                                if (attribute.Type == CssAttribute.ValueType.Color)
                                {
                                    // A colour rule targets the class name as a resource key, or
                                    // else class + "TextColor". Unknown keys are only logged.
                                    bool contains = themeResourcesDictionary.Contains(resourceKey);
                                    if (!contains)
                                    {
                                        contains = themeResourcesDictionary.Contains(resourceKey + "TextColor");
                                        if (contains)
                                        {
                                            resourceKey = resourceKey + "TextColor";
                                        }
                                    }
                                    if (contains)
                                    {
                                        object rk = themeResourcesDictionary[resourceKey];
                                        // The type of the existing resource decides what is
                                        // created: a SolidColorBrush resource gets a new brush and
                                        // a Color resource gets a raw Color. A pending opacity is
                                        // folded into the alpha channel and then cleared.
                                        new TypeSwitch().Case<SolidColorBrush>(x =>
                                        {
                                            createdResource = new SolidColorBrush((System.Windows.Media.Color)(attribute.Value));

                                            if (!double.IsNaN(opacity))
                                            {
                                                SolidColorBrush sb = createdResource as SolidColorBrush;
                                                if (sb != null)
                                                {
                                                    Color c = sb.Color;
                                                    // Alpha is opacity * 255 truncated, e.g. 0.5 gives
                                                    // 127.
                                                    byte a = (byte)(opacity * 255);
                                                    c = Color.FromArgb(a, c.R, c.G, c.B);
                                                    sb.Color = c;
                                                }
                                                opacity = double.NaN;
                                            }
                                        })
                                        .Case<Color>(x =>
                                        {
                                            createdResource = (System.Windows.Media.Color)(attribute.Value);
                                            if (!double.IsNaN(opacity))
                                            {
                                                Color c = (Color)createdResource;
                                                byte a = (byte)(opacity * 255);
                                                c = Color.FromArgb(a, c.R, c.G, c.B);
                                                createdResource = c;
                                                opacity = double.NaN;
                                            }
                                        })
                                        .Switch(rk);
                                    }
                                    else
                                    {
                                        Log.Verbose("ThemeCSS Parser: Couldn't find resource key='" + resourceKey + "' in App.Resources");
                                    }
                                }
                                else if (attribute.Type == CssAttribute.ValueType.URL)
                                {
                                    if (attribute.Name.ToLowerInvariant().Equals("background-image"))
                                    {
                                        // Background images from data:image URIs are decoded into
                                        // tiled brushes, and URLs are resolved against themeRoot,
                                        // cached and loaded from the cached file. Without
                                        // themeRoot, a URL produces nothing.
                                        String imageUrl = attribute.Value as string;

                                        if (imageUrl.StartsWith("data:image")) //base64 data:image/png;base64,
                                        {
                                            // base64
                                            byte[] binaryData = Convert.FromBase64String(imageUrl.Substring(imageUrl.IndexOf(',') + 1));

                                            BitmapImage logoImage = new BitmapImage();
                                            logoImage.BeginInit();
                                            logoImage.CacheOption = BitmapCacheOption.None;
                                            logoImage.StreamSource = new System.IO.MemoryStream(binaryData);
                                            logoImage.EndInit();
                                            logoImage.Freeze();

                                            ImageBrush ib = new ImageBrush();
                                            ib.ImageSource = logoImage;
                                            ib.TileMode = TileMode.Tile;

                                            createdResource = ib;
                                        }
                                        else if (imageUrl.StartsWith("data:text/plain") || imageUrl.ToLowerInvariant().EndsWith(".svg")) 
                                        {
                                            // Plain-text data and SVG background images are
                                            // skipped for this attribute.
                                            continue;
                                        }
                                        else
                                        {
                                            if (!string.IsNullOrEmpty(themeRoot))
                                            {
                                                // URL
                                                var imageUri = new Uri(imageUrl, UriKind.RelativeOrAbsolute);
                                                var themeBaseUri = !string.IsNullOrEmpty(themeRoot) ? new Uri(themeRoot) : null;

                                                if (imageUri.IsAbsoluteUri)
                                                {
                                                    themeBaseUri = imageUri;
                                                }
                                                else if (themeBaseUri != null)
                                                {
                                                    themeBaseUri = new Uri(themeBaseUri, imageUri);
                                                }

                                                // The resolved URI, trimmed and lower-cased, is the
                                                // cache key shared with DownLoadBrandingImage.
                                                string cacheKey = themeBaseUri.OriginalString.Trim().ToLowerInvariant();
                                                var cacheManager = CacheManagerFactory.GetCacheManager(CacheManagerType.ThemeAssetsCache);
                                                cacheManager.LoadCache();

                                                var cacheEntry = cacheManager.GetCacheEntry(cacheKey);
                                                string cachedImage = string.Empty;

                                                if (cacheManager.IsCacheFileExistsForEntry(cacheEntry))
                                                {
                                                    Log.Debug(" The Background Image has been loaded from Cache: \n" + cacheEntry + "\n");
                                                    cachedImage = cacheManager.GetFileName(cacheEntry);
                                                }
                                                
                                                if (themeBaseUri != null && cachedImage != string.Empty)
                                                {
                                                    themeBaseUri = new Uri(cachedImage, UriKind.Absolute);

                                                    BitmapImage image1 = new BitmapImage();

                                                    image1.BeginInit();
                                                    image1.CacheOption = BitmapCacheOption.None;
                                                    image1.UriSource = themeBaseUri;
                                                    image1.EndInit();

                                                    if (image1.CanFreeze == true && cachedImage != string.Empty)
                                                    {
                                                        image1.Freeze();
                                                        ImageBrush ib = new ImageBrush();
                                                        ib.ImageSource = image1;
                                                        ib.TileMode = TileMode.Tile;

                                                        createdResource = ib;
                                                    }
                                                }
                                                else if (themeBaseUri != null)
                                                {
                                                    var file2 = await DownLoadBrandingImage(themeBaseUri.OriginalString);
                                                    if (file2.IsSet()) 
                                                    {
                                                        themeBaseUri = new Uri(file2, UriKind.Absolute);

                                                        BitmapImage image1 = new BitmapImage();

                                                        image1.BeginInit();
                                                        image1.CacheOption = BitmapCacheOption.None;
                                                        image1.UriSource = themeBaseUri;
                                                        image1.EndInit();

                                                        if (image1.CanFreeze == true && file2 != string.Empty)
                                                        {
                                                            image1.Freeze();
                                                            ImageBrush ib = new ImageBrush();
                                                            ib.ImageSource = image1;
                                                            ib.TileMode = TileMode.Tile;

                                                            createdResource = ib;
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                                else 
                                {
                                    // Non-colour, non-URL attributes: "opacity" only records a
                                    // pending value, and font-family, -size, -weight and -style
                                    // append a suffix to the class, e.g. class "sapX" with
                                    // font-size targets "sapXFontSize".
                                    string prop = attribute.Name.ToLowerInvariant();
                                    if (prop.Equals("opacity") && attribute.Type == CssAttribute.ValueType.Number)
                                    {
                                        opacity = (double)attribute.Value;
                                    }
                                    if (prop.Equals("font-family"))
                                    {
                                        resourceKey += "FontFamily";
                                    }
                                    else if (prop.Equals("font-size"))
                                    {
                                        resourceKey += "FontSize";
                                    }
                                    else if (prop.Equals("font-weight"))
                                    {
                                        resourceKey += "FontWeight";
                                    }
                                    else if (prop.Equals("font-style"))
                                    {
                                        resourceKey += "FontStyle";
                                    }

                                    // A value is converted only when no opacity is pending and the
                                    // key exists. The existing resource's type (FontWeight,
                                    // double, FontStyle or FontFamily) selects the converter, and
                                    // the result is stored immediately.
                                    if (double.IsNaN(opacity) && themeResourcesDictionary.Contains(resourceKey))
                                    {
                                        object rk = themeResourcesDictionary[resourceKey];
                                        new TypeSwitch().Case<FontWeight>(x =>
                                        {
                                            object o = new FontWeightConverter().ConvertFromInvariantString(attribute.Value.ToString());
                                            if (o != null)
                                            {
                                                createdResource = (FontWeight)o;
                                            }
                                        }).Case<double>(x =>
                                        {
                                            if (attribute.Type == CssAttribute.ValueType.Number)
                                            {
                                                createdResource = (double)attribute.Value;
                                            }
                                        })
                                        .Case<FontStyle>(x =>
                                        {
                                            object o = new FontStyleConverter().ConvertFromInvariantString(attribute.Value.ToString());
                                            if (o != null)
                                            {
                                                createdResource = (FontStyle)o;
                                            }
                                        })
                                        .Case<FontFamily>(x =>
                                        {
                                            createdResource = new FontFamilyConverter().ConvertFromInvariantString(attribute.Value.ToString()) as FontFamily;
                                        }).Switch(rk);
                                        if (createdResource != null)
                                        {
                                            if (customThemeParameters.ContainsKey(resourceKey))
                                            {
                                                Log.Debug("The item with the same key=" + resourceKey + " has already been added. Overriding value.");
                                                customThemeParameters[resourceKey] = createdResource;
                                            }
                                            else
                                            {
                                                customThemeParameters.Add(resourceKey, createdResource);
                                            }
                                        }
                                    }
                                    else if (double.IsNaN(opacity))
                                    {
                                        Log.Verbose("ThemeCSS Parser: Couldn't find resource key='" + resourceKey + "' in App.Resources");
                                    }
                                }
                                // Applies a pending opacity to a colour created earlier in the
                                // rule. For example, ".sapX { color: red; opacity: 0.5 }" first
                                // creates a red brush, and the opacity attribute then replaces it
                                // with an alpha-127 brush that is stored after the loop.
                                if (createdResource != null && !double.IsNaN(opacity))
                                {
                                    if (createdResource is SolidColorBrush)
                                    {
                                        Color c = (createdResource as SolidColorBrush).Color;
                                        byte a = (byte)(opacity * 255);
                                        c = Color.FromArgb(a, c.R, c.G, c.B);
                                        // If a brush for this key is already stored, it is
                                        // replaced in place and createdResource is cleared so the
                                        // final store step does not repeat it.
                                        if (customThemeParameters.ContainsKey(resourceKey))
                                        {
                                            customThemeParameters[resourceKey] = new SolidColorBrush(c);
                                            createdResource = null;
                                        }
                                        else
                                        {
                                            createdResource = new SolidColorBrush(c);
                                        }
                                        opacity = double.NaN;
                                        continue;
                                    }
                                    if (createdResource is Color)
                                    {
                                        Color c = (Color)createdResource;
                                        byte a = (byte)(opacity * 255);
                                        c = Color.FromArgb(a, c.R, c.G, c.B);
                                        if (customThemeParameters.ContainsKey(resourceKey))
                                        {
                                            customThemeParameters[resourceKey] = c;
                                            createdResource = null;
                                        }
                                        else
                                        {
                                            createdResource = c;
                                        }
                                        opacity = double.NaN;
                                    }
                                }
                            }
                            catch (Exception e)
                            {
                                Log.LogException(e, "Failed to Parse parameter with Key:" + resourceKey);
                            }
                        }
                        // Only the last resource created in a rule is stored, under the key as
                        // modified by the rule's last attribute.
                        if (createdResource != null)
                        {
                            if (customThemeParameters.ContainsKey(resourceKey))
                            {
                                Log.Debug("The item with the same key=" + resourceKey + " has already been added. Overriding value.");
                                customThemeParameters[resourceKey] = createdResource;
                            }
                            else
                            {
                                customThemeParameters.Add(resourceKey, createdResource);
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    Log.LogException(e, "Failed to Parse Theme css");
                }
            // Stored even when parsing failed partway, so ApplyBackendTheme can apply a partial
            // set.
            _customThemeParameterSet = customThemeParameters;
            return baseTheme;
        }

        /// <summary>
        /// Matches the parameter against theme display names, not ids, case-sensitively, and takes
        /// the first non-backend match. Otherwise _defaultTheme is used. The task returned by
        /// SwitchTheme is not awaited, so this returns when SwitchTheme reaches its first await.
        /// </summary>
        internal void SwitchToStandardTheme(string themeId)
        {
            foreach (var theme in Themes)
            {
                if (theme.Name.Equals(themeId) && !(theme is BackendTheme))
                {
                    SwitchTheme(theme);
                    return;
                }
            }
            SwitchTheme(_defaultTheme);
        }

        /// <summary>
        /// Writes an image to the given cache type and returns its file name. Null content gives
        /// "". A new entry is created when none exists, its file is missing or the timestamp
        /// differs; otherwise only the type and expiry of the existing entry are refreshed. The
        /// expiry is local time now plus the given months, formatted yyyyMMddHHmmss; from 31
        /// January, one month gives the last day of February.
        /// </summary>
        public string UpdateImagesCache(System.Windows.Media.Imaging.BitmapImage content, string cacheKey, string timeStamp, CacheManagerType type, int month)
        {
            string fileName = "";
            if (content == null)
            {
                return fileName;
            }

            var cacheManager = CacheManagerFactory.GetCacheManager(type, true);
            NWBCCacheEntry cacheEntry = cacheManager.GetCacheEntry(cacheKey);

            DateTime d = DateTime.Now.AddMonths(month);

            if (cacheEntry == null || !cacheManager.IsCacheFileExistsForEntry(cacheEntry) || timeStamp != cacheEntry.serverTimeStamp)
            {
                NWBCCacheEntry entry = new NWBCCacheEntry();
                entry.serverTimeStamp = timeStamp;
                entry.id = cacheKey;
                entry.type = NWBCCacheType.IMAGE;
                entry.expirationDate = d.ToString("yyyyMMddHHmmss");
                fileName = cacheManager.AddContent(entry, "", content, false);
            }
            else
            {
                cacheEntry.type = NWBCCacheType.IMAGE;
                cacheEntry.expirationDate = d.ToString("yyyyMMddHHmmss");
                fileName = cacheEntry.fileName;
            }
            cacheManager.SaveAll();

            return fileName;
        }

        /// <summary>
        /// Drops the restored cached theme from both the list and the id lookup.
        /// </summary>
        internal void RemoveCachedTheme()
        {
            if (RestoredCachedTheme != null)
            {
                _themes.Remove(RestoredCachedTheme);
                _themeToThemeId.Remove(RestoredCachedTheme.ThemeId.ToUpperInvariant());
                RestoredCachedTheme = null;
            }
        }

        /// <summary>
        /// The restored theme survives only if the server list has a theme with the same id and the
        /// same ThemeRootUrl, both compared ignoring case.
        /// </summary>
        internal void RemoveCachedThemeIfChangedOrNotExisting(List<BackendTheme> allThemes)
        {
            if (RestoredCachedTheme != null)
            {
                BackendTheme sameThemeIdTheme = null;

                foreach (var theme in allThemes)
                {
                    if (theme.ThemeId.ToUpperInvariant().Equals(RestoredCachedTheme.ThemeId.ToUpperInvariant()))
                    {
                        sameThemeIdTheme = theme;
                        break;
                    }
                }

                bool removeRestoredCachedTheme = sameThemeIdTheme == null;

                if (sameThemeIdTheme != null && !sameThemeIdTheme.ThemeRootUrl.ToLowerInvariant().Equals(RestoredCachedTheme.ThemeRootUrl.ToLowerInvariant()))
                {
                    removeRestoredCachedTheme = true;
                }

                if (removeRestoredCachedTheme)
                {
                    _themes.Remove(RestoredCachedTheme);
                    _themeToThemeId.Remove(RestoredCachedTheme.ThemeId.ToUpperInvariant());
                    RestoredCachedTheme = null;
                }
            }
        }
/// <summary>
/// Refreshes the backend themes in a fixed order: a stale restored theme is dropped, then every
/// other backend theme, then each theme from the server whose id is not yet registered is added. If
/// an id equals the retained restored theme, the restored object is kept in place of the new one.
/// Additions go to the front in server order, e.g. restored X with server list [X', Y] gives [X, Y,
/// Windows-matched, ...]. Later duplicates of an id, or ids that clash with built-in ones, are
/// skipped.
/// </summary>
public void AddCustomThemes(List<BackendTheme> allThemes)
{
RemoveCachedThemeIfChangedOrNotExisting(allThemes);
RemoveBackendThemesFromPrevousSession();
List<Theme> themesToAdd = new List<Theme>();
foreach (var theme in allThemes)
{
if(_themeToThemeId.ContainsKey(theme.ThemeId.ToUpperInvariant()) == false)
{
_themeToThemeId.Add(theme.ThemeId.ToUpperInvariant(), theme);
themesToAdd.Add(theme);
}
else if(RestoredCachedTheme != null && theme.ThemeId.ToUpperInvariant().Equals(RestoredCachedTheme.ThemeId.ToUpperInvariant()))
{
// The restored theme is taken out of the list so it can be reinserted at the front together with
// the new themes.
_themes.Remove(RestoredCachedTheme);
_themeToThemeId.Remove(RestoredCachedTheme.ThemeId.ToUpperInvariant());
_themeToThemeId.Add(RestoredCachedTheme.ThemeId.ToUpperInvariant(), RestoredCachedTheme);
themesToAdd.Add(RestoredCachedTheme);
}
}
if (themesToAdd.Count > 0)
{
_themes.InsertRange(0, themesToAdd);
}
}

        /// <summary>
        /// Removes every backend theme except the restored one. They are collected first because
        /// removing from a List while enumerating it throws.
        /// </summary>
        public void RemoveBackendThemesFromPrevousSession()
        {
            List<Theme> themesToRemove = new List<Theme>();

            foreach (var theme in _themes)
            {
                if (theme is BackendTheme && theme != RestoredCachedTheme)
                {
                    themesToRemove.Add(theme);
                    _themeToThemeId.Remove(theme.ThemeId.ToUpperInvariant());
                }
            }
            if (themesToRemove.Count > 0)
            {
                foreach (var theme in themesToRemove)
                {
                    _themes.Remove(theme);
                }
            }
        }

        /// <summary>
        /// Like the session cleanup, but it keeps the current theme if that is a backend theme, so
        /// the UI keeps its appearance after log-off. It also resets the theme mode and the default
        /// theme name.
        /// </summary>
        public void RemoveBackendThemesOnLogOff()
        {
            List<Theme> themesToRemove = new List<Theme>();

            foreach (var theme in _themes)
            {
                if (theme is BackendTheme && theme != CurrentTheme)
                {
                    themesToRemove.Add(theme);
                    _themeToThemeId.Remove(theme.ThemeId.ToUpperInvariant());
                }
            }
            if (themesToRemove.Count > 0)
            {
                foreach (var theme in themesToRemove)
                {
                    _themes.Remove(theme);
                }
            }
            UseThemesMode = UseThemes.All;
            DeafultThemeIdFromSystemInfo = String.Empty;
        }

        /// <summary>
        /// Inserts one backend theme at the front. The call is ignored when its id, ignoring case,
        /// is already registered, including clashes with built-in ids.
        /// </summary>
        public void AddCustomTheme(BackendTheme theme)
        {
            if (!_themeToThemeId.ContainsKey(theme.ThemeId.ToUpperInvariant()))
            {
                _themes.Insert(0, theme);
                _themeToThemeId.Add(theme.ThemeId.ToUpperInvariant(), theme);
            }
        }

        public event EventHandler ThemeChanged;
        public event EventHandler CurrentBrandingImageChanged;
        public event EventHandler CurrentBackgroundImageChanged;

        /// <summary>
        /// Makes a theme current. It returns at once when the theme is already current, unless
        /// updateByHook forces a reload. ThemeImage is pointed at the asset id first (the base
        /// theme for backend themes, the match for the Windows theme), because LoadSkin reads its
        /// root URI. A backend theme therefore needs BaseTheme set. Then styles, skin with backend
        /// overrides, icons rendered with the new resources and font, and branding are refreshed
        /// before ThemeChanged is raised.
        /// </summary>
        public async System.Threading.Tasks.Task SwitchTheme(Theme newTheme, bool updateByHook = false)
        {
            using (new Footprint(null, "newTheme=", newTheme))
            {
                if (_currentTheme == newTheme && !updateByHook)
                {
                    return;
                }
            }

            // The field is set before any loading, because LoadStyles, LoadSkin,
            // LoadShapedTabIcons and the Runs* properties all read the current theme.
            _currentTheme = newTheme;

            if (newTheme is BackendTheme)
            {
                ThemeImage.SwitchTheme((newTheme as BackendTheme).BaseTheme.ThemeId);
            }
            else if (newTheme is WindowsOSTheme)
            {
                ThemeImage.SwitchTheme((newTheme as WindowsOSTheme).MatchedTheme.ThemeId);
            }
            else
            {
                ThemeImage.SwitchTheme(newTheme.ThemeId);
            }

            LoadStyles();
            LoadSkin();
             LoadShapedTabIcons();
            var t = await GetUpdateCurrentBrandingImageData();
            // Raised only after the awaited branding update, so handlers see the final resources
            // and branding.
            ThemeChanged?.Invoke(this, new EventArgs());
            UiUtil.FireIsRunningInRemoteAppModeChanged();
        }

        /// <summary>
        /// Marks a custom theme as available through the UI thread, derives missing JSON and CSS
        /// URLs from the theme's "id@root" string, and then loads the theme file, allowing a
        /// download.
        /// </summary>
        internal static async Task<string> LoadBackendTheme(BackendTheme theme)
        {
            UI.Thread.Run(
            (a, b) =>
            {
                CurrentInstance.IsCustomThemeAvailable = true;
                CurrentInstance.IsCustomThemeAvailableAtBackend = CurrentInstance.IsCustomThemeAvailable;
            });

            if (!BasicExtensionMethods.IsSet(theme.CssUrl))
            {
                string themeId1 = null;
                theme.CssUrl = ExtractCssUri(theme.ThemeRootUrl, out themeId1);
            }

            if (!BasicExtensionMethods.IsSet(theme.JsnUrl))
            {
                string themeId2 = null;
                theme.JsnUrl = ExtractJsnUrl(theme.ThemeRootUrl, out themeId2);
            }

            return await LoadThemeFile(theme, false);
        }

        /// <summary>
        /// Looks up the theme cache by the trimmed URL. Unlike the image cache, the URL is not
        /// lower-cased. Returns the cached file path, or null when the URL is not set or no file
        /// exists.
        /// </summary>
        internal static string GetThemeFilePath(string themeUrl)
        {
            if (BasicExtensionMethods.IsSet(themeUrl))
            {
                themeUrl = themeUrl.Trim();

                string cacheKey = themeUrl;
                var cacheManager = CacheManagerFactory.GetCacheManager(CacheManagerType.ThemeCache);
                cacheManager.LoadCache();

                var cacheEntry = cacheManager.GetCacheEntry(cacheKey);
                
                if (cacheManager.IsCacheFileExistsForEntry(cacheEntry))
                {
                    Log.Debug(" The Theme CSS file is loaded from Cache: \n" + cacheEntry + "\n");
                    return cacheManager.GetFileName(cacheEntry);
                }
            }
            return null;
        }
        /// <summary>
        /// Returns a local file path for a backend theme, trying JSON before CSS. Whichever format
        /// succeeds clears the other URL on the theme, which is how ParseCustomTheme later sees a
        /// single file. With useOnlyCache, only cached files are used. Any exception during a
        /// download returns null without trying the other format.
        /// </summary>
        internal static async Task<string> LoadThemeFile(BackendTheme customTheme, bool useOnlyCache)
        {
            string themeUrl;
            string themeInfoUrl;

            themeUrl = customTheme.JsnUrl;
            themeInfoUrl = customTheme.ThemeInfoUrl;
            if (BasicExtensionMethods.IsSet(themeUrl))
            {
                themeUrl = themeUrl.Trim();
                themeInfoUrl = themeInfoUrl.Trim();

                // On a JSON cache hit both cached paths are recorded and the CSS URL is dropped.
                // The info path may be null.
                var localFilePath = GetThemeFilePath(themeUrl);
                var localFilePath2 = GetThemeFilePath(themeInfoUrl);
                customTheme.LocalThemeInfoFilePath = localFilePath2;
                customTheme.LocalThemeFilePath = localFilePath;

                if (localFilePath != null)
                {
                    customTheme.CssUrl = null;
                    return localFilePath;
                }

                if (!useOnlyCache)
                {
                    try
                    {
                       var conn = RuntimeServices.Connections.ActiveConnection;

                        string appendToken = null;
                        string cacheKey = themeUrl;
                        string cacheKey2 = themeInfoUrl;

                        appendToken = conn.Backend.GetSysParamValue(SystemInfoParamT.SAP_SYSTEM_PARAM_NWBC_CONTEXT_TOKEN);
                        // The backend's context token, when present, is appended as the whole
                        // query string, and the context-information flag is sent as well.
                        themeUrl = themeUrl + (BasicExtensionMethods.IsSet(appendToken) ? "?" + appendToken : "");
                        themeInfoUrl = themeInfoUrl + (BasicExtensionMethods.IsSet(appendToken) ? "?" + appendToken : "");

                        Log.Verbose("Trying to load theme file from :" + themeUrl);


                        bool setContext = BasicExtensionMethods.IsSet(appendToken);
                        bool bseThemeCheckPassed = false;

                        Log.Verbose("Trying to load theme variables file from :" + themeUrl);
                        using (var response = await WebUtil.SendHttpRequestAsync(themeUrl, conn, requestMethod: "GET", setContextInformation: setContext))
                        {
                            string variablesResponse = null;
                            if (response.IsSuccessful && BasicExtensionMethods.IsSet(variablesResponse = response.ContentString))
                            {
                                try
                                {
                                    var serializer = new JavaScriptSerializer();
                                    var jsonObject = serializer.DeserializeObject(variablesResponse);
                                    var dict = jsonObject as Dictionary<string, object>;
                                    // Expects a top-level "root" object whose sapSapThemeId names
                                    // the base theme. A document without "root" throws here, and
                                    // the catch below only logs it.
                                    var root = dict != null ? dict["root"] as Dictionary<string, object> : null;
                                    object sapThemeIdObj = null;

                                    if (root != null && root.TryGetValue("sapSapThemeId", out sapThemeIdObj))
                                    {
                                        var sapThemeId = sapThemeIdObj as string;
                                        if (BasicExtensionMethods.IsSet(sapThemeId))
                                        {
                                            var baseTheme = CurrentInstance.GetThemeById(sapThemeId) as NwbcBuiltInTheme;
                                            if (baseTheme != null)
                                            {
                                                // A JSON theme is accepted only when it is based on
                                                // a Horizon theme or one of the two SAP
                                                // high-contrast themes. The theme info file is then
                                                // not needed.
                                                if (IsHorizonTheme(baseTheme) || baseTheme.ThemeId.Equals(ThemeSapHcw) || baseTheme.ThemeId.Equals(ThemeSapHcb))
                                                {
                                                    bseThemeCheckPassed = true;
                                                    customTheme.LocalThemeInfoFilePath = null;
                                                }
                                            }
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    Log.Verbose("Could not inspect sapSapThemeId in variables.json: " + ex.Message);
                                }
                            }

                            // Falls back to the theme info file: the last dot-separated segment of
                            // its oExtends value names the base theme, e.g. "x.sap_horizon_dark"
                            // gives the evening Horizon theme. The same base-family rule applies,
                            // and on success the info file is cached.
                            if (!bseThemeCheckPassed && BasicExtensionMethods.IsSet(themeInfoUrl))
                            {
                                Log.Verbose("sapSapThemeId not found, falling back to base theme info file: " + themeInfoUrl);
                                using (var infoResponse = await WebUtil.SendHttpRequestAsync(themeInfoUrl, conn, requestMethod: "GET", setContextInformation: setContext))
                                {
                                    string infoResponseContent = null;
                                    if (infoResponse.IsSuccessful && BasicExtensionMethods.IsSet(infoResponseContent = infoResponse.ContentString))
                                    {
                                        var infoSerializer = new JavaScriptSerializer();
                                        var infoJsonObject = infoSerializer.DeserializeObject(infoResponseContent);
                                        var infoDict = infoJsonObject as Dictionary<string, object>;
                                        string oExendsValueString = infoDict["oExtends"] as string;

                                        var oExtendsValue = oExendsValueString.ToString() as string;
                                        if (BasicExtensionMethods.IsSet(oExtendsValue))
                                        {
                                            string[] oExtendsValueSplitted = oExtendsValue.Split(new char[] { '.' });
                                            string themeOextendsId = oExtendsValueSplitted[oExtendsValueSplitted.Length - 1];

                                            var baseTheme = CurrentInstance.GetThemeById(themeOextendsId) as NwbcBuiltInTheme;
                                            if (baseTheme != null)
                                            {
                                                if (IsHorizonTheme(baseTheme) || baseTheme.ThemeId.Equals(ThemeSapHcw) || baseTheme.ThemeId.Equals(ThemeSapHcb))
                                                {
                                                    bseThemeCheckPassed = true;
                                                    CacheManagerType cacheType = CacheManagerType.ThemeCache;
                                                    var resultInfoFile = WebServiceUtil.UpdateCache(infoResponseContent, cacheKey2, "", cacheType, 1, NWBCCacheType.MAIN, conn);
                                                     customTheme.LocalThemeInfoFilePath = resultInfoFile;
                                                }
                                            }

                                        }
                                    }
                                }
                            }
                            string localFile = null;
                            // backend could send 200 OK, but with "status: interrupted", which should not be considered as success
                            if (bseThemeCheckPassed == true && response.IsSuccessful && BasicExtensionMethods.IsSet(variablesResponse))
                            {
                                // Only a JSON theme that passed the base check is cached and
                                // returned. Otherwise control falls through to the CSS path below.
                                CacheManagerType cacheType = CacheManagerType.ThemeCache;
                                
                                localFile = WebServiceUtil.UpdateCache(variablesResponse, cacheKey, "", cacheType, 1,NWBCCacheType.MAIN, conn);
                                customTheme.LocalThemeFilePath = localFile;
                                if (BasicExtensionMethods.IsSet(localFile))
                                {
                                    customTheme.CssUrl = null;
                                    return localFile;
                                }
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        Log.Error("Not possible to read json theme document: " + e);
                        return null;
                    }
                }
            }


            // CSS path: a cached file wins, otherwise the file is downloaded with the same token
            // handling and cached with the THEME entry type.
            themeUrl = customTheme.CssUrl;
            if (BasicExtensionMethods.IsSet(themeUrl))
            {
                themeUrl = themeUrl.Trim();
                var localFilePath = GetThemeFilePath(themeUrl);
                customTheme.LocalThemeFilePath = localFilePath;


                if (localFilePath != null)
                {
                    customTheme.JsnUrl = null;
                    return localFilePath;
                }


                if (!useOnlyCache)
                {
                    try
                    {
                        var conn = RuntimeServices.Connections.ActiveConnection;

                        string appendToken = null;
                        string cacheKey = themeUrl;

                        appendToken = conn.Backend.GetSysParamValue(SystemInfoParamT.SAP_SYSTEM_PARAM_NWBC_CONTEXT_TOKEN);
                        themeUrl = themeUrl + (BasicExtensionMethods.IsSet(appendToken) ? "?" + appendToken : "");

                        Log.Verbose("Trying to load ccs theme file from :" + themeUrl);

                        using (var response = await WebUtil.SendHttpRequestAsync(themeUrl, conn, requestMethod: "GET", setContextInformation: BasicExtensionMethods.IsSet(appendToken)))
                        {
                            string variablesResponse = null;
                            // backend could send 200 OK, but with "status: interrupted", which should not be considered as success

                            if (response.IsSuccessful && BasicExtensionMethods.IsSet(variablesResponse = response.ContentString))
                            {
                                CacheManagerType cacheType = CacheManagerType.ThemeCache;

                                // After caching, the variable holds the cache file path, not the
                                // content, and that path is returned. A failed request or an empty
                                // path ends with null.
                                variablesResponse = WebServiceUtil.UpdateCache(variablesResponse, cacheKey, "", cacheType, 1, NWBCCacheType.THEME, conn);
                                customTheme.LocalThemeFilePath = variablesResponse;
                            }

                            if (BasicExtensionMethods.IsSet(variablesResponse))
                            {
                                customTheme.JsnUrl = null;
                                return variablesResponse;
                            }
                        }
                    }
                    catch (Exception e)
                    {
                         Log.Error("Not possible to read css theme document: " + e);
                        return null;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// No-op when the id is unknown. The list entry is removed by reference and the lookup
        /// entry by upper-cased id.
        /// </summary>
        public void RemoveCustomTheme(BackendTheme theme)
        {
            if (_themeToThemeId.ContainsKey(theme.ThemeId.ToUpperInvariant()))
            {
                _themes.Remove(theme);
                _themeToThemeId.Remove(theme.ThemeId.ToUpperInvariant());
            }
        }

        /// <summary>
        /// Splits "id@root" at the first '@' and builds root + "/NWBC/baseLib/" + id +
        /// "/shellDesktop.css", e.g. "t1@R" gives "R/NWBC/baseLib/t1/shellDesktop.css". The out id
        /// is set even when the resulting URL is not a well-formed absolute URI and null is
        /// returned.
        /// </summary>
        public static string ExtractCssUri(string themeRootUrl, out string themeId)
        {
            themeId = null;
            if (string.IsNullOrEmpty(themeRootUrl) || !themeRootUrl.Contains("@"))
            {
                return null;
            }

            var index = themeRootUrl.IndexOf('@');
            themeId = themeRootUrl.Substring(0, index);
            var rootUrl = themeRootUrl.Substring(index + 1);
            var cssUrl = rootUrl + "/NWBC/baseLib/" + themeId + "/shellDesktop.css";

            if (!Uri.IsWellFormedUriString(cssUrl, UriKind.Absolute))
            {
                Log.Warn("System Configuration: the theme URL is not well formed: " + themeRootUrl);
                return null;
            }

            return cssUrl;
        }

        /// <summary>
        /// Same split as ExtractCssUri, with the JSON path
        /// "/Base/baseLib/&lt;id&gt;/variables.json".
        /// </summary>
        public static string ExtractJsnUrl(string themeRootUrl, out string themeId)
        {
            themeId = null;
            if (string.IsNullOrEmpty(themeRootUrl) || !themeRootUrl.Contains("@"))
            {
                return null;
            }

            var index = themeRootUrl.IndexOf('@');
            themeId = themeRootUrl.Substring(0, index);
            var rootUrl = themeRootUrl.Substring(index + 1);
            var cssUrl = rootUrl + "/Base/baseLib/" + themeId + "/variables.json";

            if (!Uri.IsWellFormedUriString(cssUrl, UriKind.Absolute))
            {
                Log.Warn("System Configuration: the theme URL is not well formed: " + themeRootUrl);
                return null;
            }

            return cssUrl;
        }

        /// <summary>
        /// Inverse of the two Extract methods. A URL containing "variables.json" is treated as
        /// JSON. The known suffix is removed and "id@" is put in front, e.g.
        /// "R/NWBC/baseLib/t1/shellDesktop.css" with id "t1" gives "t1@R".
        /// </summary>
        public static string GetThemeRootUrl(string themeUrl, string themeId)
        {
            if (themeUrl.Contains("variables.json"))
            {
                themeUrl = themeUrl.Replace("/Base/baseLib/" + themeId + "/variables.json", "");
                themeUrl = themeId + "@" + themeUrl;
                return themeUrl;
            }
            themeUrl = themeUrl.Replace("/NWBC/baseLib/" + themeId + "/shellDesktop.css", "");
            themeUrl = themeId + "@" + themeUrl;
            return themeUrl;
        }

        /// <summary>
        /// Builds the CSS base folder "root/NWBC/baseLib/id/" from "id@root". The trailing slash
        /// makes relative names combined with new Uri(base, relative) resolve inside that folder
        /// rather than replacing its last segment.
        /// </summary>
        public static string GetThemeRoot(string themeRootUrl)
        {
            string themeRoot = themeRootUrl;
            if (string.IsNullOrEmpty(themeRoot) || !themeRoot.Contains("@"))
            {
                return null;
            }

            var index = themeRoot.IndexOf('@');
            var themeId = themeRoot.Substring(0, index);
            var rootUrl = themeRoot.Substring(index + 1);
            var cssRootUrl = rootUrl + "/NWBC/baseLib/" + themeId + "/";

            if (!Uri.IsWellFormedUriString(cssRootUrl, UriKind.Absolute))
            {
                Log.Warn("System Configuration: the theme URL is not well formed: " + themeRoot);
                return null;
            }

            return cssRootUrl;
        }

        /// <summary>
        /// Empty string when the active connection is not an NwbcConnection, and null when its
        /// theme URL parameter is missing or malformed.
        /// </summary>
        public static string GetThemeRoot()
        {
            var conn = RuntimeServices.Connections.ActiveConnection as NwbcConnection;
            if (conn != null)
            {
                var theme = conn.Backend.GetSysParamValue(SystemInfoParamT.SAP_SYSTEM_PARAM_NWBC_THEME_URL);
                return GetThemeRoot(theme);
            }
            return string.Empty;
        }

        /// <summary>
        /// Adds theme, colour, RTL and accessibility URL parameters for embedded content. Only URLs
        /// starting with "http" (which includes https) or "res:" are changed, and all others come
        /// back untouched.
        /// </summary>
        public static string PrepareUrlForAcc(string url, CanvasAppType apptype, Connection connection, bool IsIndexOrNewTabPage = false)
        {
            if (url.ToLowerInvariant().StartsWith("http") || url.ToLowerInvariant().StartsWith("res:"))
            {
                // The backend's theme URL parameter decides whether built-in themes send the
                // system default theme name.
                var NWBCThemeUrl = connection.Backend.GetSysParamValue(SystemInfoParamT.SAP_SYSTEM_PARAM_NWBC_THEME_URL);

                // Only append sap-theme if there is a value in SAP_SYSTEM_PARAM_NWBC_THEME_URL | SAP_SYSTEM_PARAM_NWBC_RUN_MODE all theme systems are expected to be in paralell mode
                if ((apptype == CanvasAppType.SAP_NWBC_TAB_TYPE_FLP 
                    || url.IndexOf("/bc/webdynpro/") >= 0
                    || apptype == CanvasAppType.SAP_NWBC_TAB_TYPE_NEWTABPAGE
                    || apptype == CanvasAppType.SAP_NWBC_TAB_TYPE_INDEXPAGE
                    || apptype == CanvasAppType.SAP_NWBC_TAB_TYPE_APPLICATION
                    || apptype == CanvasAppType.SAP_NWBC_TAB_TYPE_INTEGRATED ) | IsIndexOrNewTabPage 
                    || (apptype == CanvasAppType.SAP_NWBC_TAB_TYPE_APPLICATION && url.ToLowerInvariant().StartsWith("res:") && !url.Contains("sap-theme")))
                {
                    // By operator precedence, this is (value set and backend theme) or high
                    // contrast. Backend and high-contrast themes send their own value. Otherwise
                    // built-in themes send DeafultThemeIdFromSystemInfo when the backend defines a
                    // theme URL (except on index or new-tab pages), index or new-tab pages without
                    // it and all res: URLs send the current value, and in every other case an
                    // existing sap-theme is removed.
                    if (BasicExtensionMethods.IsSet(CurrentInstance.CurrentTheme.SapThemeUrlParameterValue) && CurrentInstance.CurrentTheme is BackendTheme || CurrentInstance.CurrentTheme.IsHighContrast())
                    {
                        BaseUrlUtil.AddOrReplaceUrlParameter(ref url, "sap-theme", ConvertUtils.UrlEncode(ThemeManager.CurrentInstance.CurrentTheme.SapThemeUrlParameterValue)); //backend/policy provided Theme URL parameter value
                    }
                    else if (CurrentInstance.CurrentTheme is NwbcBuiltInTheme && NWBCThemeUrl.IsSet() && !IsIndexOrNewTabPage)
                    {
                        BaseUrlUtil.AddOrReplaceUrlParameter(ref url, "sap-theme", ConvertUtils.UrlEncode(CurrentInstance.DeafultThemeIdFromSystemInfo)); //NWBC_THEME_URL provided Theme parameter of sap-theme->themeid
                    }
                    else if ((CurrentInstance.CurrentTheme is NwbcBuiltInTheme && !NWBCThemeUrl.IsSet()) && IsIndexOrNewTabPage || url.ToLowerInvariant().StartsWith("res:")) // native theme from ui5 resource library
                    {
                        BaseUrlUtil.AddOrReplaceUrlParameter(ref url, "sap-theme", ConvertUtils.UrlEncode(CurrentInstance.CurrentTheme.SapThemeUrlParameterValue)); //UI5 resource provided sap-theme URL parameter value
                    }
                    else if (url.Contains("sap-theme"))
                    {
                        UrlTools.RemoveURLParamater(ref url, "sap-theme");
                    }

                    if (url.ToLowerInvariant().StartsWith("res:"))
                    {
                        var windowBgColorBrush = Application.Current.TryFindResource("sapShellWindowBackgroundColor") as SolidColorBrush;
                        if (windowBgColorBrush != null)
                        {
                            // The window background colour is passed as six hex digits without
                            // '#', e.g. R=255, G=128, B=0 gives "FF8000".
                            string bgColorString = windowBgColorBrush.Color.R.ToString("X2") + windowBgColorBrush.Color.G.ToString("X2") + windowBgColorBrush.Color.B.ToString("X2");
                            BaseUrlUtil.AddOrReplaceUrlParameter(ref url, "sap-nwbc-color", bgColorString);
                        }
                    }
                }

                // WebGUI only parameter is sap-theme, sap-theme is only used if current theme is a backend theme
                if (apptype == CanvasAppType.SAP_NWBC_TAB_TYPE_SAPGUI_TRANSACTION && CurrentInstance.CurrentTheme.SapThemeUrlParameterValue.IsSet())
                {
                       // Transaction tabs get sap-theme from the current theme whenever it has a
                       // value, independent of the block above.
                       BaseUrlUtil.AddOrReplaceUrlParameter(ref url, "sap-theme", ConvertUtils.UrlEncode(CurrentInstance.CurrentTheme.SapThemeUrlParameterValue)); //backend/policy provided Theme URL parameter value 
                }

                // WebDynPro Only - to turn on accessibility, and control DIR, we need to add sap-accessibility and sap-rtl params.
                var isWebDynPro = ((apptype == CanvasAppType.SAP_NWBC_TAB_TYPE_FLP || url.IndexOf("/bc/webdynpro/") >= 0 || apptype == CanvasAppType.SAP_NWBC_TAB_TYPE_ITS));

                // Enable RTL after a session is started if a language with RTL which forces a phyiscal re-login
                if (Settings.Instance.AccSettings.IsRtl && isWebDynPro)
                {
                    // The two groups of tab types use different RTL values: "X" for FLP, ITS and
                    // URLs containing "/bc/webdynpro/", and "true" for transaction and vista
                    // types.
                    BaseUrlUtil.AddOrReplaceUrlParameter(ref url, "sap-rtl", "X");
                }

                // Enable RTL after a session is started if a language with RTL which forces a phyiscal re-login
                var lpd = (apptype == CanvasAppType.SAP_NWBC_TAB_TYPE_SAPGUI_TRANSACTION || apptype == CanvasAppType.SAP_NWBC_TAB_TYPE_VISTA_TRANSACTION || apptype == CanvasAppType.SAP_NWBC_TAB_TYPE_VISTA_WORKSET);
                if (Settings.Instance.AccSettings.IsRtl && lpd)
                {
                    BaseUrlUtil.AddOrReplaceUrlParameter(ref url, "sap-rtl", "true");
                }

                // Accessibility mode adds sap-accessibility=X for both groups. When the mode is
                // off, an existing parameter is removed from those URLs.
                if (Settings.Instance.AccSettings.IsAccMode && (isWebDynPro || lpd))
                {
                    BaseUrlUtil.AddOrReplaceUrlParameter(ref url, "sap-accessibility", "X");
                }
                else if (!Settings.Instance.AccSettings.IsAccMode && url.Contains("sap-accessibility") && (isWebDynPro || lpd))
                {
                    BrowserHelper.RemoveUrlParameter(ref url, "sap-accessibility");
                }
            }

            return url;
        }

        /// <summary>
        /// Null-safe version of RemoveCustomTheme.
        /// </summary>
        public void RemoveBackendTheme(BackendTheme theme)
        {
            if (theme == null)
            {
                return;
            }
            if (_themeToThemeId.ContainsKey(theme.ThemeId.ToUpperInvariant()))
            {
                _themes.Remove(theme);
                _themeToThemeId.Remove(theme.ThemeId.ToUpperInvariant());
            }
        }
        /// <summary>
        /// Requires the prefix "data:image" (ignoring case) and the marker ";base64,". A data URI
        /// that is not Base64-encoded, such as a URL-encoded SVG, gives false.
        /// </summary>
        internal static bool IsBase64ImageString(string imageUrl)
        {
            if (string.IsNullOrEmpty(imageUrl))
            {
                return false;
            }

            return imageUrl.StartsWith("data:image", StringComparison.OrdinalIgnoreCase) && imageUrl.Contains(";base64,");
        }

        // Convenient loosely coupled access funcs
        public Theme GetDarkHighContrastTheme() => _sapHcbTheme;

        /// <summary>
        /// The four accessors return the fixed built-in objects that GetWindowsMatchedTheme chooses
        /// among.
        /// </summary>
        public Theme GetLightHighContrastTheme() => _sapHcwTheme;

        public Theme GetLightModeTheme() => _morningHorizonTheme;

        public Theme GetDarkModeTheme() => _eveningHorizonTheme;

        /// <summary>
        /// Evaluated at call time. In high-contrast mode a dark scheme gives the black
        /// high-contrast theme and a light one gives white. Otherwise the OS app light/dark setting
        /// chooses between the morning and evening Horizon themes.
        /// </summary>
        public Theme GetWindowsMatchedTheme() {
            if (SystemParameters.HighContrast) {
                var isDark = CfgUtil.IsHighContrastDark();
                if (isDark) {
                    return GetDarkHighContrastTheme();
                }
                return GetLightHighContrastTheme();
            }

            var isLight = CfgUtil.AppsInLightMode();
            if (isLight) {
                return GetLightModeTheme();
            }
            return GetDarkModeTheme();
        }
    }
}
