using System.Collections.Generic;

namespace dramevel.nw.nwbc.model.api.runtime
{
    public partial class SapGuiTagData
    {
        /// <summary>The tags of the fields of one GUI screen.</summary>
        public class ScreenFields : List<SapGuiTagData>
        {
            /// <summary>Keeps the first tag of each field (same tag id and script id) when the back end returned one twice.</summary>
            public void RemoveDuplicateTags()
            {
                var seen = new HashSet<string>();
                RemoveAll(tag => !seen.Add(tag.TagId + "\n" + tag.ScriptId));
            }
        }
    }
}
