/*
 * Picks a width or height for a branding image binding. values[0] is the branding data, values[1]
 * the loaded bitmap, and the parameter string "Width" or "Height" chooses the dimension. A size
 * configured in the branding data wins when a file location is set and that size is non-zero.
 * Otherwise the bitmap's pixel size is used. Null or unset inputs, or any other parameter, give
 * NaN, which WPF layout treats as automatic size.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media.Imaging;
using dramevel.nw.nwbc.util;
 
namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    public class BrandingImageDimensionConverter : System.Windows.Data.IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            if (values[0] != DependencyProperty.UnsetValue && values[1] != DependencyProperty.UnsetValue && values[0] != null && values[1] != null)
            {
                var brandImgData = (NwbcThemes.BrandingImageData)values[0];
                var image = (BitmapSource)values[1];
                if(BasicExtensionMethods.IsSet(brandImgData.FileLocaction) && brandImgData.Width != 0 
                && (parameter as string).Equals("Width"))
                {
                    return brandImgData.Width;
                }
                else if (BasicExtensionMethods.IsSet(brandImgData.FileLocaction) && brandImgData.Height != 0 
                && (parameter as string).Equals("Height"))
                {
                    return brandImgData.Height;
                }
                else if((parameter as string).Equals("Width"))
                {
                    return (double)image.PixelWidth;
                }
                else if((parameter as string).Equals("Height"))
                {
                    return (double)image.PixelHeight;
                }
                else
                {
                    return double.NaN;
                }
            }
            else
            {
                return double.NaN;
            }
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
