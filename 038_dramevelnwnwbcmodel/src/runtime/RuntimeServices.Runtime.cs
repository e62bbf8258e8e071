using System.Collections.Generic;

namespace dramevel.nw.nwbc.model.runtime
{
    /// <summary>The content the runtime layer keeps for the start pages: the recently opened entries.</summary>
    public interface IRuntimeContentService
    {
        /// <summary>The most recently used entries, newest first.</summary>
        IList<object> GetRecentsLru();

        /// <summary>The most frequently used entries, most used first.</summary>
        IList<object> GetRecentsMfu();
    }

    public static partial class RuntimeServices
    {
        public static IRuntimeContentService RuntimeContent { get; set; }
    }
}
