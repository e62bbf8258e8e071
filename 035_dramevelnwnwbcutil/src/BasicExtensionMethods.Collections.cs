namespace dramevel.nw.nwbc
{
    using System.Collections.Generic;
    using System.Linq;

    public static class CollectionExtensionMethods
    {
        /// <summary>True when the collection is there and holds at least one item.</summary>
        public static bool IsAny<T>(this IEnumerable<T> items)
        {
            return items != null && items.Any();
        }
    }
}
