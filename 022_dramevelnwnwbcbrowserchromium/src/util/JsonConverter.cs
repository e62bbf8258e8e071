using System.Web.Script.Serialization;

namespace dramevel.nw.nwbc.browser.chromium.util
{
    internal static class JsonConverter
    {
        /// <summary>The value as a JavaScript literal (JSON): strings quoted and escaped, null as null.</summary>
        public static string ConvertObjectToJson(object value)
        {
            return new JavaScriptSerializer().Serialize(value);
        }
    }
}
