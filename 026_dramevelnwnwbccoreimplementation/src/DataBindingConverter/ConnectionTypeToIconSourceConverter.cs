/*
 * Maps a bound NwbcConnectionTypeID to a 16x16 icon from the ShellIcons folder, using a pack URI
 * built by UiUtil.MakePackUri. It is for display only, since ConvertBack throws.
 */
using System;
using System.Windows.Media.Imaging;
using System.Windows.Data;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.uiutil.implementation;
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    /// <summary>
    /// This class is a IValue converter to convert values of ConnectionType to 
    /// corresponding IconSource
    /// </summary>
    public class ConnectionTypeToIconSourceConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Null and unset inputs skip the switch and return null, which leaves the bound image
            // empty.
            if (value != null && value != DependencyProperty.UnsetValue)
            {
                // Each matching case creates a new BitmapImage on every call. IDs without a case
                // fall through to null.
                switch ((NwbcConnectionTypeID)value)
                {
                    // The system alias and desktop connection IDs share one icon file.
                    case NwbcConnectionTypeID.NwbcSystemAlias:
                        return new BitmapImage(UiUtil.MakePackUri("NwbcThemes", "ShellIcons/nwbc16x16.png"));

                    case NwbcConnectionTypeID.NwbcDesktopConnection:
                        return new BitmapImage(UiUtil.MakePackUri("NwbcThemes", "ShellIcons/nwbc16x16.png"));

                    // NwbcConnection below reuses this same file.
                    case NwbcConnectionTypeID.NwbcSapLogon:
                        return new BitmapImage(UiUtil.MakePackUri("NwbcThemes", "ShellIcons/saplogon16x16.png"));

                    case NwbcConnectionTypeID.NwbcSapGuiShortcut:
                        return new BitmapImage(UiUtil.MakePackUri("NwbcThemes", "ShellIcons/sapguishortcut3_16x16.png"));

                    case NwbcConnectionTypeID.NwbcConnection:
                        return new BitmapImage(UiUtil.MakePackUri("NwbcThemes", "ShellIcons/saplogon16x16.png"));

                    // The iView connection ID is the only one mapped to this file.
                    case NwbcConnectionTypeID.NwbcIviewConnection:
                        return new BitmapImage(UiUtil.MakePackUri("NwbcThemes", "ShellIcons/flp16x16.png"));
                }
            }

            return null;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
