using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.tag
{
    /// <summary>
    /// SAPGUI Tag repository and parser
    /// 
    /// Data consists of a list of repository entries with all tagging requests from the current screen
    /// </summary>
    internal class SAPGUITagServiceEntry
    {
        internal List<SapGuiTagData> _Tags { get; set; }

        public static SAPGUITagServiceEntry Parse(string xml)
        {
            // Holds the fields of the current item; it is cleared at each item start and handed to
            // the parser at each item end.
            Dictionary<string, string> data = new Dictionary<string, string>();
            string currentElement = null;
            SAPGUITagServiceEntry tagServiceEntry = new SAPGUITagServiceEntry();
            // _Tags is never null after Parse, even when the XML is empty or malformed.
            tagServiceEntry._Tags = new List<SapGuiTagData>();
            try
            {
                using (var reader = new XmlTextReader(new StringReader(xml)))
                {
                    reader.XmlResolver = null;
                    while (reader.Read())
                    {

                        switch (reader.NodeType)
                        {
                            case XmlNodeType.Element: // The node is an element.
                                currentElement = reader.Name;
                                if ("item".Equals(currentElement))
                                {
                                    // item tag is parent of each tagging data item, so clear the map for each item
                                    data.Clear();
                                    // Prevents whitespace text directly inside item from being
                                    // recorded under the key "item".
                                    currentElement = null;
                                }
                                break;

                            case XmlNodeType.EndElement: //Display the end of the element.
                                if ("item".Equals(reader.Name))
                                {
                                    // once we get to </item> then parse what's in the data that was just gathered
                                    // and add to the result output list.
                                    tagServiceEntry._Tags.Add(SAPGUITagParser.ParseSAPGUITag(data));
                                }
                                break;

                            case XmlNodeType.Text: //Display the text in each element.
                                if (currentElement != null)
                                {
                                    // Empty elements are not recorded, unlike the conversion
                                    // parser, so their keys are absent and the parser defaults
                                    // apply. A repeated element within one item throws
                                    // ArgumentException, which is not caught here.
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
                // Tags read before the parse error stay in the entry that is returned.
                Log.LogException(xmle, "Failed to parse XML! Server provides the following Tag 'XML' data:[[[" + "\r\n" + xml + "\r\n" + "]]]");
            }
            return tagServiceEntry;
        }

        public override string ToString()
        {
            return ToString(null).ToString();
        }

        private StringBuilder ToString(StringBuilder output)
        {
            if (output == null)
            {
                // 1024 is only the starting capacity; the builder grows as needed.
                output = new StringBuilder(1024);
            }
            if (_Tags == null)
            {
                output.AppendLine("SAPGUI Tag is NULL");
                return output;
            }
            output.AppendLine("SAPGUI Tag [" + _Tags.Count + "] {");
            foreach (SapGuiTagData tag in _Tags)
            {
                output.Append(tag);
                output.AppendLine(); // format in separate row to make it readable in log
            }
            output.Append('}'); // format at the beginning of the row to make it readable in log
            return output;
        }

        // ----- HELPER METHODS -----
        /// <summary>
        /// Get tags that match specific screen </br>
        /// E.g. one entry is ABC* and *DEF => will match also ABCDEF e.g. ABC_DEF => match!
        /// </summary>
        /// <param name="screenNumber"> </param>
        /// <returns> </returns>
        /// <seealso cref="TaggingDataMatchingHelper.Match"/>
        internal List<SapGuiTagData> Tags(string screenNumber)
        {
            if (_Tags == null)
            {
                // A fresh list is returned so the caller may add to it without touching the cache.
                return new List<SapGuiTagData>();
            }
            List<SapGuiTagData> result = new List<SapGuiTagData>();

            foreach (SapGuiTagData data in _Tags)
            {
                // for requested screen number
                string _screenNumber = data.ScreenNumber;
                // The requested number is passed first and the stored value second, so the stored
                // value may hold the pattern, as in the "*" rows of the test data; tags without a
                // screen number are never returned.
                if (_screenNumber != null && TaggingDataMatchingHelper.Match(screenNumber, _screenNumber))
                {
                    result.Add(data);
                }
            }
            return result;
        }
    } // SAPGUITagServiceEntry
}
