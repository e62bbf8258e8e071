using System.Collections.Generic;

namespace dramevel.nw.nwbc.translation.api
{
    /// <summary>
    /// This is the master class defining all possible text IDs.
    /// </summary>
    public class NwbcTextID
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="codeId">the key in the language file to be used to translate this text id.</param>
        public NwbcTextID(string codeId)
        {
            // Ids are registered by their key, so the same key used a second time replaces the
            // earlier instance in AllInstances.
            _codeId = codeId;
            // This registration is what lets Translation.Refill_F load the text for this id.
            AllInstances[codeId] = this;
        }

        /// <summary>
        /// Define an id for dummy translation.
        /// </summary>
        public static NwbcTextID SH_TODO_DUMMY_ID;


        /// <summary>
        /// A mapping of language file keys to ID instances.
        /// </summary>
        public static readonly Dictionary<string, NwbcTextID> AllInstances = new Dictionary<string, NwbcTextID>();
                
        /// <summary>
        /// The value is used for retrieving translated texts from the language files.
        /// </summary>
        public readonly string _codeId;
    }
}
