using System.Windows;
using System.Windows.Controls;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    public class ShellMenuItemWithFavIcon: ShellMenuItem
    {
        private string _favIconBase64;
        private string _favIconPath;

        /// <summary>
        /// Gets and sets the Fav Icon Base64
        /// </summary>
        public string FavIconBase64
        {
            get { return _favIconBase64; }
            set { _favIconBase64 = value; }
        }

        /// <summary>
        /// Returns if the FavIconBase64 is not null, undefined or empty
        /// </summary>
        public bool FavIconBase64HasValue
        {
            get
            {
                return _favIconBase64.IsSet();
            }
        }

        /// <summary>
        /// Gets and sets the Fav Icon Path
        /// FavIconPath returns empty string if FavIconBase64 is set
        /// FavIconPath Returns _favIconPath if FavIconBase64 is not set .
        /// If _favIconPath is not set it defaults to "application16x16" bitmapicon.
        /// </summary>
        public string FavIconPath
        {
            get
            {
                // An embedded Base64 icon takes priority, and the path is then empty so that only
                // one icon source is used.
                if (FavIconBase64.IsSet())
                {
                    return "";
                }
                else if (_favIconPath.IsSet())
                {
                    return _favIconPath;
                }
                else
                {
                    // With neither source set, the default bitmap icon name is returned. The path
                    // is therefore empty only when a Base64 icon is present.
                    return ("application16x16");
                }
            }
            // The stored path is kept while a Base64 icon hides it, and it is returned again once
            // the Base64 value is cleared.
            set { _favIconPath = value; }
        }
    }
}
