using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using dramevel.nw.nwbc.core; 
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.httpruntime.util;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util.cache;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.tag
{
    /// <summary>
    /// Call backend system and get SAP UI tagging information.
    /// The backend function module returns an XML structure containing screen and field information.
    ///  
    /// method to get the fields on screenNo
    /// @return map containing field name and SAPGUITag object for screen screenNo
    ///
    /// Another method gets data from the specified fields.
    /// </summary>
    public static partial class SAPGUITagService
    {
        /// <summary>
        /// Created lazily on the first tag request; it is only assigned here and not read by this
        /// class.
        /// </summary>
        private static CacheManager _cacheManager = null;

        /// <summary>
        /// Keyed by program name only; one entry holds the tags of all screens of that program and
        /// is filtered by screen on each call. A null value marks a program for which the backend
        /// returned nothing. GetTags locks the dictionary; AddTags and DeleteCacheForTag do not, so
        /// callers must not use those from several threads at once.
        /// </summary>
        private static readonly Dictionary<string, SAPGUITagServiceEntry> _tagRepository = new Dictionary<string, SAPGUITagServiceEntry>();

        public delegate void ExtractDynproFieldsDelegate(SapGuiTagData.ScreenFields data);

        /// <summary>
        /// The main method to return tagging data for SAPGUI screens.
        /// Check cache first - on miss request from backend and fill cache [new UI can send tagging requests in parallel as well, but within the threshold of configurable time] ..
        /// if no data was found then return data with flag nothing found => backend does not need to find.
        /// Extract only the tagging data for the current screen  [if needed we could restrict this to the the tagging data for one screen only]
        /// For all returned fields which need a value then the tagging service needs the field value. [dependent values] 
        /// (currently custom source could be defined UPPER_DYNPRO, ...)
        /// </summary>
        /// <param name="programmName"> current program running inside the GUI </param>
        /// <param name="screenNumber"> current screen number (screen number)
        ///                    danger: should be normalized - means always 4 digits: 999 => 0999  (!ignore) @since NW 1.6d !!</param>
        /// <param name="connection"> Connection to be used </param>
        /// <param name="result"> object containing map: "field name" to SAPGUITag object </param>
        public static void GetTags(string programmName, int screenNumber, Connection connection, SapGuiTagData.ScreenFields result)
        {
            using (new Footprint())
            {
                // The int screen number is passed as plain decimal text with no zero padding, e.g.
                // 999 becomes "999", which matches screen numbers that ParseScreenNo has stripped
                // of leading zeros.
                List<SapGuiTagData> _result = GetTags(programmName, Convert.ToString(screenNumber), connection);

                if (_result != null)
                {
                    // A null list, from invalid arguments, is skipped; the screen fields still get
                    // deduplicated below.
                    result.AddRange(_result);
                }
                result.RemoveDuplicateTags(); // special case where e.g. SAPMV45A + 4011 tag is returned double
            }
        }

        public static List<ConvertedFieldData> ConvertFields(string queryString, string fieldsXml, Connection connection)
        {
            using (new Footprint("Convert fields; Query Sting: " + queryString))
            {
                List<ConvertedFieldData> result = null;
                // Wraps the caller's item fragments in the ABAP XML envelope that the conversion
                // request expects, so fieldsXml must hold only the items without any root element.
                fieldsXml = "<?xml version=\"1.0\" encoding=\"utf-8\"?><asx:abap xmlns:asx=\"http://www.sap.com/abapxml\" version=\"1.0\"><asx:values>\n" +
                        "<ITAB>\n" + fieldsXml + "</ITAB> </asx:values> </asx:abap>\n";
                if (connection is HttpConnection)
                {
                    // The conversion can only be requested over an HttpConnection; any other
                    // connection type yields null.
                    string response = (connection as HttpConnection).RequestExtIntConversion(queryString, fieldsXml);
                    if (response != null)
                    {
                        result = XmlResponseParser.ParseConversionResponse(response);
                    }
                }
                else
                {
                    Log.Warn("Connection info is not available, RequestExtIntConversion not possible for the query string =[" + queryString + "].");
                }
                // Null means no request or no response; an empty list means the response held no
                // item with CONVERSION_STATE "I".
                return result;
            }
        }
        /// <summary>
        /// First check cache, on miss send backend request.
        /// </summary>
        /// <param name="programmName"> the dynpro program name like SAPMV45A </param>
        /// <param name="screenNumber"> the dynpro program screen number (e.g. 100) </param>
        /// <param name="connection"> Connection to be used </param>
        /// <returns> the list of tags registered for this program and screen number combination </returns>
        private static List<SapGuiTagData> GetTags(string programmName, string screenNumber, Connection connection)
        {
            using (new Footprint())
            {
                if (programmName == null || screenNumber == null)
                {
                    Log.Error("SAPGUI Tag service: The Program name =[" + (programmName ?? "NULL") + "] and/or Screen Number =[" + (screenNumber ?? "NULL") + "] are invalid.");
                    return null;
                }
                // The cache key leaves out the screen number, so a later call for another screen
                // of the same program is answered from the cached entry and never reaches the
                // backend again.
                string key = programmName;
                if (_cacheManager == null)
                {
                    _cacheManager = CacheManagerFactory.GetCacheManager(CacheManagerType.TAGGING, true);
                }

                // ContainsKey is checked rather than the value because a null entry is a valid
                // cached "nothing found".
                SAPGUITagServiceEntry cachedEntry;
                bool containsKey;
                lock (_tagRepository)
                {
                    containsKey = _tagRepository.TryGetValue(key, out cachedEntry);
                }

                if (containsKey)
                {
                    SAPGUITagServiceEntry entry = cachedEntry;
                    // A cached null entry gives null here, while an uncached miss below gives an
                    // empty list.
                    return entry != null ? entry.Tags(screenNumber) : null;
                }
                string tags = null;

                if (connection is HttpConnection)
                {
                    // Only an HttpConnection can fetch tags; for other connections tags stays null
                    // and the empty result is cached below.
                    tags = (connection as HttpConnection).RequestTagInfo(programmName, screenNumber);
                }

                if (tags != null)
                {
                    // backend found data
                    SAPGUITagServiceEntry entry = SAPGUITagServiceEntry.Parse(tags);
                    // A parallel request may have stored the key meanwhile, so the entry is set
                    // rather than added.
                    lock (_tagRepository)
                    {
                        _tagRepository[key] = entry;
                    }
                    return entry.Tags(screenNumber);
                }
                else
                {
                    // cache empty result too => to avoid always go to backend.
                    lock (_tagRepository)
                    {
                        _tagRepository[key] = null;
                    }
                }
                return new List<SapGuiTagData>();
            }
        }

        /// <summary>
        /// Method allows to manually <i>add</i> tagging data for a given program.<br>
        /// This allows you to overwrite existing tags for this program!
        /// </summary>
        /// <param name="programmName"> the program</param>
        /// <param name="entry"> the entry</param>
        internal static void AddTags(string programmName, SAPGUITagServiceEntry entry)
        {
            // The indexer replaces any existing entry, including a cached null "nothing found"
            // marker.
            _tagRepository[programmName] = entry;
        }

        /// <summary>
        /// Deletes cache entry for tag for provided program along with attached child item data
        /// </summary>
        /// <param name="currentProgram"> String current program</param>
        public static void DeleteCacheForTag(string currentProgram)
        {
            // After removal, the next request for this program goes to the backend again.
            if (_tagRepository.ContainsKey(currentProgram))
            {
                _tagRepository.Remove(currentProgram);
            }
        }
    }
}
