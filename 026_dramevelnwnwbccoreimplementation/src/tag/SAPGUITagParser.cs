using System;
using System.Collections.Generic;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.tag
{
    /// <summary>
    /// Helper methods for the SAPGUI Tag
    /// </summary>
    internal static class SAPGUITagParser
    {
        /// <summary>
        /// Parse data with the fields PROGRAM_NAME, SCREEN_NUMBER, TAG_ID, GUI_SCRIPT_ID, IS_SAP_TAG, LIFETIME, DATA_ELEMENT
        /// </summary>
        /// <param name="data"> the field to parse and to write the results to </param>
        internal static SapGuiTagData ParseSAPGUITag(Dictionary<string, string> data)
        {
            // Each key present in the reply overwrites one field; keys absent from the item leave
            // the default value of SapGuiTagData untouched.
            SapGuiTagData result = new SapGuiTagData(); 
            // A blank IS_SAP_TAG comes as an element without text, so as no key: such a tag is the
            // customer's, as with any value other than "X" below.
            result.CustomerTag = true;

            foreach (KeyValuePair<string, string> e in data)
            {
                string value = e.Value;

                switch (e.Key)
                {
                    case "PROGRAM_NAME":
                        result.ProgramName = value;
                        break;

                    case "SCREEN_NUMBER":
                        result.ScreenNumber = ParseScreenNo(value);
                        break;

                    case "TAG_ID":
                        result.TagId = value;
                        break;

                    case "GUI_SCRIPT_ID":
                        result.ScriptId = value;
                        break;

                    case "IS_SAP_TAG":
                        // CustomerTag is set false only when the value is exactly "X"; an empty or
                        // any other value gives true.
                        result.CustomerTag = !"X".Equals(value);
                        break;

                    case "LIFETIME":
                        // An empty or missing-text lifetime counts as TEMPORARY, the same as "T".
                        if (String.IsNullOrEmpty(value))
                        {
                            result.Lifetime = SapGuiTagData.LifetimeT.TEMPORARY;
                        }
                        else if (value == "T")
                        {
                            result.Lifetime = SapGuiTagData.LifetimeT.TEMPORARY;
                        }
                        else if (value == "S")
                        {
                            result.Lifetime = SapGuiTagData.LifetimeT.STATIC;
                        }
                        else
                        {
                            // An unknown lifetime code is only logged; Lifetime keeps whatever
                            // value it had before this key.
                            Log.Warn("ParseSAPGUITag: Unknown lifetime value='" + value + "'");
                        }
                        break;

                    case "DATA_ELEMENT":
                        result.DataElement = value;
                        break;

                    default:
                        // Unknown keys are logged and skipped so that a newer backend adding
                        // fields does not break parsing.
                        Log.Warn("HttpRuntime: Tag Service -> Unknown Tag data key='" + e.Key + "' with value='" + value + "'");
                        break;
                }
            }
            return result;
        }

        /// <summary>
        /// remove the leading zeros - trim() checks SPACE only 
        /// </summary>
        /// <param name="value"> the value with leading zeros </param>
        /// <returns>
        /// the value without leading zeros; example: "0123" will be converted to "123"
        /// </returns>
        private static string ParseScreenNo(string value)
        {
            // Strips only leading '0' characters, e.g. "0100" gives "100"; an all-zero value such
            // as "0000" gives the empty string. A null value throws here.
            int i = 0;
            for (; i < value.Length; i++)
            {
                if (value[i] != '0')
                {
                    break;
                }
            }
            // Substring is taken only when at least one zero was found, otherwise the original
            // string is returned.
            return i > 0 ? value.Substring(i) : value;
        }
    } // SAPGUITagParser 
}
