/*
 * Turns values into the text forms used in XML messages. Strings and secure strings are escaped by
 * ConvertUtils, booleans become "1" or "0", and numbers, handles, HResults and enums use their own
 * ToString.
 */
using dramevel.nw.nwbc.util;
using static dramevel.nw.nwbc.util.win32.Native;
using System.Security;

namespace dramevel.nw.nwbc.desktopagent.utils
{
    public abstract class EncodingTools
    {
        public static string EncodeForXml(string s)
        {
            return ConvertUtils.EncodeForXml(s);
        }

        public static string EncodeForXml(SecureString s)
        {
            return ConvertUtils.EncodeForXml(s);
        }

        public static string EncodeForXml(HResult val)
        {
            return val.ToString();
        }

        public static string EncodeForXml(long val)
        {
            return val.ToString();
        }

        /// <summary>
        /// true gives "1" and false gives "0", not the "True"/"False" that ToString would give.
        /// </summary>
        public static string EncodeForXml(bool val)
        {
            return val ? "1" : "0";
        }

        public static string EncodeForXml(double val)
        {
            return val.ToString();
        }

        public static string EncodeForXml(nint val)
        {
            return val.ToString();
        }

        /// <summary>
        /// Other enums (data types, states, configuration ids, trace levels) travel by member name.
        /// </summary>
        public static string EncodeForXml(System.Enum val)
        {
            return val.ToString();
        }

        /// <summary>
        /// A configuration value of any type: booleans as 1/0, anything else as its invariant text.
        /// </summary>
        public static string EncodeConfigValueForXml(object value)
        {
            // A non-bool value is first turned into invariant-culture text, so 2.5 gives "2.5"
            // under any locale, and then goes through the string overload for escaping; a boxed
            // true gives "1".
            return value is bool ? EncodeForXml((bool)value) : EncodeForXml(System.Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
        }

        public static string DecodeUrl(string url)
        {
            return ConvertUtils.UrlDecode(url);
        }

        public static string EncodeUrl(string url)
        {
            return ConvertUtils.UrlEncode(url);
        }
    }
}
