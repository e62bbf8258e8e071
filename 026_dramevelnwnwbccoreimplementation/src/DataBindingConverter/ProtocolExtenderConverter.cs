using System;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    /// <summary>
    /// Passes values to the target unchanged and adjusts only typed input on the way back.
    /// </summary>
    class ProtocolExtenderConverter : IValueConverter
    {
        /// <summary>
        /// Converter that automatically extends the protocol, if entered input does not match the standard
        /// protocols, using <see cref="string.StartsWith(string)"/>. Use ONLY for editable controls.
        /// </summary>
        /// <param name="strUrl">the url</param>
        /// <returns>the extended url (if the protocol has been changed)</returns>
        private string ExtentWithProtocol(string strUrl)
        {
            if ((!String.IsNullOrEmpty(strUrl)) 
                &&
                (!strUrl.ToLower().StartsWith("http://")) 
                &&
                (!strUrl.ToLower().StartsWith("https://")))
            {
                strUrl = "http://" + strUrl;
            }
            return strUrl;
        }

        private static string TrimValue(object value)
        {
            if (value == null)
            {
                return String.Empty;
            }
            string s = (string)value;
            return s.Trim();
        }

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return value;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            string url = value as string;
            // Non-string values go back untouched.
            if (url == null) return value;
            return ExtentWithProtocol(TrimValue(url));
        }
    }
}
