using System.IO;
using System.Xml;
using System.Collections.Generic;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.core.implementation.tag
{
    /// <summary>
    /// Parser for XML Tag requests
    /// </summary>
    internal abstract class XmlResponseParser
    {
        /// <summary>
        /// Parse xml sent from backend, processing each item and putting the result in
        /// the output list, which is also returned from this method.
        /// Items whose conversion state is not "I" are skipped.
        /// </summary>
        /// <param name="xml"> </param>
        /// <returns> list of converted fields with their internal values. </returns>
        public static List<ConvertedFieldData> ParseConversionResponse(string xml)
        {
            // The data of one item is gathered here between item and /item and cleared at each new
            // item.
            Dictionary<string, string> data = new Dictionary<string, string>();
            string currentElement = null;
            List<ConvertedFieldData> result = new List<ConvertedFieldData>();
            try
            {
                using (var reader = new XmlTextReader(new StringReader(xml)))
                {
                    // Disables resolution of external entities and DTDs in the server reply.
                    reader.XmlResolver = null;
                    while (reader.Read())
                    {

                        switch (reader.NodeType)
                        {
                            case XmlNodeType.Element: // The node is an element.
                                currentElement = reader.Name;
                                if ("item".Equals(currentElement))
                                {
                                    // item tag is parent of each data item, so clear for each data item
                                    data.Clear();
                                    // Resetting currentElement keeps whitespace text directly
                                    // under item from being stored under the name "item".
                                    currentElement = null;
                                }
                                else if (reader.IsEmptyElement && currentElement != null)
                                {
                                    // add empty element without value
                                    data.Add(currentElement, "");
                                }
                                break;

                            case XmlNodeType.EndElement: //Display the end of the element.
                                if ("item".Equals(reader.Name))
                                {
                                    // once we get to </item> then parse what's in the data that was just gathered
                                    // and add to the result output list.
                                    ConvertedFieldData field = ParseConvertedField(data);
                                    if (field != null)
                                    {
                                        result.Add(field);
                                    }
                                }
                                break;

                            case XmlNodeType.Text: //Display the text in each element.
                                if (currentElement != null)
                                {
                                    // Dictionary.Add throws ArgumentException when one item holds
                                    // the same element twice, or text split into several Text
                                    // nodes; only XmlException is caught below, so that error
                                    // reaches the caller.
                                    data.Add(currentElement, reader.Value);
                                }
                                break;

                            case XmlNodeType.Document: // if the node type is a document, nothing to do
                                break;

                            default: // No other supported types of nodes
                                break;
                        }
                    }
                }
            }
            catch (XmlException xmle)
            {
                // On malformed XML the items parsed before the error are still returned.
                Log.LogException(xmle, "Failed to parse XML! Server provides the following Tag 'XML' data:[[[" + "\r\n" + xml + "\r\n" + "]]]");
            }
            return result;
        }

        private static ConvertedFieldData ParseConvertedField(IDictionary<string, string> data)
        {
            ConvertedFieldData result = new ConvertedFieldData();
            string value;
            // Only items the backend reports as converted, state "I", are used; a missing state is
            // treated the same as a failed one.
            if (!data.TryGetValue("CONVERSION_STATE", out value) || value != "I")
            {
                data.TryGetValue("DATA_ELEMENT", out string dataElement);
                data.TryGetValue("FIELD_NAME", out string fieldName);
                Log.Warn("ATTENTION backend returned not CONVERSION_STATE=I but:", value, " for field ", fieldName, " (data-element '", dataElement, "')");
                return null;
            }
            // Missing FIELD_VALUE or FIELD_NAME leaves the matching property at its default
            // instead of rejecting the item.
            if (data.TryGetValue("FIELD_VALUE", out value))
            {
                result.InternalValue = value;
            }
            if (data.TryGetValue("FIELD_NAME", out value))
            {
                result.TagId = value;
            }
            return result;

        }
    }
}
