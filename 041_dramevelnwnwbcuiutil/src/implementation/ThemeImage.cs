using System;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using dramevel.nw.nwbc.config;

namespace dramevel.nw.nwbc.uiutil.implementation
{
    /// <summary>
    /// An image of the current theme. Theme files are resources of NwbcThemes in a folder per theme id
    /// ("/NwbcThemes;component/THEME_ID_MORNING_HORIZON/ShellElements/SAPLogo.png"); the theme manager switches the folder.
    /// </summary>
    public class ThemeImage : Image
    {
        private static string _themeId = NwbcThemeID.THEME_ID_MORNING_HORIZON.ToString();

        public static string CurrentThemeId
        {
            get { return _themeId; }
        }

        /// <summary>Makes the files of the given theme the ones found from now on.</summary>
        public static void SwitchTheme(string themeId)
        {
            if (!string.IsNullOrEmpty(themeId))
            {
                _themeId = themeId;
            }
        }

        private string _relativeSource;

        /// <summary>The path of the image within the theme folder; the image shows that file of the current theme.</summary>
        public string RelativeSource
        {
            get { return _relativeSource; }
            set
            {
                _relativeSource = value;
                Source = string.IsNullOrEmpty(value) ? null : GetSourceFromRelativePath(value);
            }
        }

        /// <summary>The (relative) URI of a file of the current theme.</summary>
        public static Uri GetThemeRootUriSourceFromRelativePath(string relativePath)
        {
            return new Uri("/NwbcThemes;component/" + _themeId + "/" + relativePath.TrimStart('/'), UriKind.Relative);
        }

        /// <summary>The image of the current theme at the given path.</summary>
        public static BitmapImage GetSourceFromRelativePath(string relativePath)
        {
            return new BitmapImage(UiUtil.MakePackUri("NwbcThemes", _themeId + "/" + relativePath.TrimStart('/')));
        }
    }
}
