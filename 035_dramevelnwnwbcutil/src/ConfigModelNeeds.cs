namespace dramevel.nw.nwbc.util
{
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>Collection helpers the runtimes (029) and the shell use on lists of landscape services and nodes.</summary>
    public static class CollectionExtensions
    {
        /// <summary>True when the sequence is not null and has at least one element.</summary>
        public static bool IsAny<T>(this IEnumerable<T> items) => items != null && items.Any();
    }
}
