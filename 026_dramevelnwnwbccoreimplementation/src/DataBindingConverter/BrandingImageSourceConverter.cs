/*
 * Turns branding image data into a frozen bitmap. A set file location is parsed as a URI and
 * loaded, and a load failure is logged and yields null. An unset location falls back to a logo
 * image resolved through ThemeImage.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Media.Imaging;
using NwbcThemes;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    public class BrandingImageSourceConverter : ValueConverter<NwbcThemes.BrandingImageData, BitmapSource>
    {
        protected override BitmapSource Convert(BrandingImageData brandingImageData, object parameter, CultureInfo culture)
        {
            if (BasicExtensionMethods.IsSet(brandingImageData.FileLocaction))
            {
                // The URI is built before the try block, so exceptions from parsing it are not
                // handled by the catch below.
                var source = new Uri(brandingImageData.FileLocaction);

                try
                {
                    var bitmapImage = new BitmapImage();
   
                    // BitmapImage.UriSource must be in a BeginInit/EndInit block.
                    bitmapImage.BeginInit();     
                    bitmapImage.UriSource = source;
                    bitmapImage.EndInit();

                    // Freezing makes the bitmap immutable and usable from threads other than the
                    // one that created it.
                    bitmapImage.Freeze();
                    return bitmapImage;
                }
                catch (Exception x)
                {
                    Log.LogException(x, "Failed to load image from resources: " + source?.ToString());
                    return null;
                }
            }
            else
            {
                var sapLogoImageSource = ThemeImage.GetSourceFromRelativePath("ShellElements/SAPLogo.png");
                sapLogoImageSource.Freeze();
                return sapLogoImageSource;
            }
        }
    }
}
