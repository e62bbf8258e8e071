/*
 * Maps a connection type to the 16x16 icon shown in the connection list, loading the image from a
 * pack URI in the NwbcThemes assembly. It is one-way: ConvertBack always throws.
 */
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.uiutil.implementation;
using System;
using System.Windows.Data;
using System.Windows.Media.Imaging;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.Models
{
    /// <summary>
    /// Converts connection types into the matching icon images
    /// </summary>
    class ConnectionTypeToIconSourceConverter : IValueConverter
    {
        /// <summary>
        /// Converts a connection type into the icon image that represents it
        /// </summary>
        /// <param name="value">Must contain a connection type at runtime</param>
        /// <param name="parameter">Not used</param>
        /// <returns>Icon image, or null for unknown types</returns>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Null and DependencyProperty.UnsetValue, which a binding passes before a value
            // exists, give no icon. Any other value must be an NwbcConnectionTypeID, or the cast
            // throws.
            if ((value != null) && (value != System.Windows.DependencyProperty.UnsetValue))
            {
                switch ((NwbcConnectionTypeID)value)
                {
                    // NWBC and ABL logons share the same icon.
                    case NwbcConnectionTypeID.NWBC_LOGON:
                        return new BitmapImage(UiUtil.MakePackUri("NwbcThemes", "ShellIcons/nwbc16x16.png"));
                    case NwbcConnectionTypeID.ABL_LOGON:
                        return new BitmapImage(UiUtil.MakePackUri("NwbcThemes", "ShellIcons/nwbc16x16.png"));
                    // Direct SAP GUI connections and GUI_SPL_LOGON share the SAP Logon icon, while
                    // shortcuts get their own.
                    case NwbcConnectionTypeID.GUI_NO_SNC_DIRECT:
                        return new BitmapImage(UiUtil.MakePackUri("NwbcThemes", "ShellIcons/saplogon16x16.png"));
                    case NwbcConnectionTypeID.GUI_SNC_SHORTCUT:
                        return new BitmapImage(UiUtil.MakePackUri("NwbcThemes", "ShellIcons/sapguishortcut3_16x16.png"));
                    case NwbcConnectionTypeID.GUI_SPL_LOGON:
                        return new BitmapImage(UiUtil.MakePackUri("NwbcThemes", "ShellIcons/saplogon16x16.png"));
                    case NwbcConnectionTypeID.FIORI_LOGON:
                        return new BitmapImage(UiUtil.MakePackUri("NwbcThemes", "ShellIcons/flp16x16.png"));
                }
            }
            // Types without a case here, and null input, show no image.
            return null;
        }


        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The binding is one-way; converting an icon back to a type is not supported.
            throw new NotSupportedException();
        }
    }
}
