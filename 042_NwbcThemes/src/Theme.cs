using System.Collections.Generic;
using System.Windows.Media;
using dramevel.nw.nwbc.translation.api;

namespace NwbcThemes
{
    /// <summary>
    /// A theme of the shell: its id (the folder of its resources in this assembly), the canvas style and the values
    /// passed on to web pages and the GUI as URL parameters. Two themes are equal when their ids are.
    /// </summary>
    public abstract partial class Theme
    {
        private readonly NwbcTextID _displayNameId;
        private readonly Dictionary<string, string> _values = new Dictionary<string, string>();
        private object _fontIconFontFamily;

        protected Theme(NwbcTextID displayNameId, string themeId, string canvasThemeStyle, string name)
        {
            _displayNameId = displayNameId;
            ThemeId = themeId;
            CanvasThemeStyle = canvasThemeStyle;
            Name = name;
        }

        public string ThemeId { get; protected set; }

        public string Name { get; set; }

        /// <summary>The translated name when the theme has a text id, else its name.</summary>
        public string DisplayName
        {
            get { return _displayNameId != null ? Translation.Get(_displayNameId) : Name; }
        }

        public string CanvasThemeStyle { get; set; }

        public bool HasJsonResources { get; set; }

        /// <summary>The font the theme draws its icons from (kept untyped in the field, so the class loads without WPF).</summary>
        public FontFamily FontIconFontFamily
        {
            get { return (FontFamily)_fontIconFontFamily; }
            set { _fontIconFontFamily = value; }
        }

        /// <summary>True for the high contrast black styles.</summary>
        public virtual bool IsHCB
        {
            get { return CanvasThemeStyle == "HCB" || CanvasThemeStyle == "SAP_HCB" || CanvasThemeStyle == "BELIZE_HCB"; }
        }

        public string SapThemeUrlParameterValue
        {
            get { return GetValue("SapThemeUrlParameterValue"); }
            set { _values["SapThemeUrlParameterValue"] = value; }
        }

        public string WUIManglingParameterValue
        {
            get { return GetValue("WUIManglingParameterValue"); }
            set { _values["WUIManglingParameterValue"] = value; }
        }

        public string SapGuiUrlParameterValue
        {
            get { return GetValue("SapGuiUrlParameterValue"); }
            set { _values["SapGuiUrlParameterValue"] = value; }
        }

        /// <summary>The theme for Web Dynpro pages: the sap-theme value unless a backend gave its own.</summary>
        public string WdaUrlParameterValue
        {
            get { return GetValue("WdaUrlParameterValue") ?? SapThemeUrlParameterValue; }
            set { _values["WdaUrlParameterValue"] = value; }
        }

        /// <summary>The theme for the browser service map: the sap-theme value unless a backend gave its own.</summary>
        public string BrowserServiceMapUrlParameterValue
        {
            get { return GetValue("BrowserServiceMapUrlParameterValue") ?? SapThemeUrlParameterValue; }
            set { _values["BrowserServiceMapUrlParameterValue"] = value; }
        }

        /// <summary>Drops the value set for the named parameter property, so it gives its initial value again.</summary>
        public void RestoreInitialValue(string propertyName)
        {
            _values.Remove(propertyName);
        }

        protected virtual string GetValue(string propertyName)
        {
            string value;
            return _values.TryGetValue(propertyName, out value) ? value : null;
        }

        public override bool Equals(object obj)
        {
            var other = obj as Theme;
            return other != null && GetType() == other.GetType() && string.Equals(ThemeId, other.ThemeId);
        }

        public override int GetHashCode()
        {
            return ThemeId == null ? 0 : ThemeId.GetHashCode();
        }

        public override string ToString()
        {
            return Name + " (" + ThemeId + ")";
        }
    }

    /// <summary>A theme shipped with the shell; its resources are in the folder named by its id.</summary>
    public class NwbcBuiltInTheme : Theme
    {
        public NwbcBuiltInTheme(NwbcTextID displayNameId, string themeId, string canvasThemeStyle, string name)
            : base(displayNameId, themeId, canvasThemeStyle, name)
        {
        }
    }

    /// <summary>
    /// "Use the Windows setting": stands for the built-in theme that matches the Windows colour mode and contrast,
    /// as the theme manager finds it; its URL parameters are that theme's unless set here.
    /// </summary>
    public class WindowsOSTheme : Theme
    {
        public WindowsOSTheme(NwbcTextID displayNameId, string themeId, string canvasThemeStyle, string name)
            : base(displayNameId, themeId, canvasThemeStyle, name)
        {
        }

        public Theme MatchedTheme
        {
            get { return ThemeManagerFacade.Implementor != null ? ThemeManagerFacade.Implementor.GetWindowsMatchedTheme() : null; }
        }

        public override bool IsHCB
        {
            get { return MatchedTheme != null && MatchedTheme.IsHCB; }
        }

        protected override string GetValue(string propertyName)
        {
            string value = base.GetValue(propertyName);
            Theme matched = MatchedTheme;
            if (value == null && matched != null)
            {
                value = (string)typeof(Theme).GetProperty(propertyName).GetValue(matched, null);
            }
            return value;
        }
    }

    /// <summary>
    /// A theme served by a backend (theme root URL with its CSS or JSON variables), drawn on top of the built-in base theme
    /// it names.
    /// </summary>
    public partial class BackendTheme : Theme
    {
        public BackendTheme(string themeId, string name, string themeRootUrl)
            : base(null, themeId, null, name)
        {
            ThemeRootUrl = themeRootUrl;
        }

        public new NwbcBuiltInTheme BaseTheme { get; set; }

        public BrandingImageData BrandingImage { get; set; }

        public string ThemeRootUrl { get; set; }

        public string CssUrl { get; set; }

        public string JsnUrl { get; set; }

        public string ThemeInfoUrl { get; set; }

        public string LocalThemeFilePath { get; set; }

        public string LocalThemeInfoFilePath { get; set; }

        public override bool IsHCB
        {
            get { return BaseTheme != null && BaseTheme.IsHCB; }
        }
    }

    /// <summary>The branding image of a theme or system: where it comes from, where it is cached and how it is placed.</summary>
    public class BrandingImageData
    {
        public string ImageUrl { get; set; }

        public string ClickableUrl { get; set; }

        public string Base64Image { get; set; }

        public string FileLocaction { get; set; }

        public double Height { get; set; }

        public double Width { get; set; }

        public string Position { get; set; }
    }
}
