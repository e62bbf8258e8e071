/*
 * Turns a base64 string from a binding into a WPF image. It returns null when the value is not a
 * string or IsSet rejects it, so the view shows no image instead of failing. Only the forward
 * direction is supported.
 */
using System;
using System.Windows.Data;
using System.Windows.Media.Imaging;
using System.Windows;
using System.Windows.Threading;
using dramevel.nw.nwbc.util;
using System.IO;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Models
{
    public class Base64ImageConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (!(value is String base64String))
            {
                return null;
            }
            if (!base64String.IsSet())
            {
                return null;
            }
            byte[] binaryData = System.Convert.FromBase64String(base64String);

            using (MemoryStream stream = new MemoryStream(binaryData))
            {
                // OnLoad decodes the whole image at once, so the frame stays usable after the
                // using block disposes the memory stream.
                BitmapFrame image = BitmapFrame.Create(stream, BitmapCreateOptions.None, BitmapCacheOption.OnLoad);

                return image;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }

}
