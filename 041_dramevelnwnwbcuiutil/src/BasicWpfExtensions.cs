using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace dramevel.nw.nwbc.uiutil.BasicWpfExtensions
{
    /// <summary>Extensions of WPF-bound collections.</summary>
    public static class BasicWpfExtensions
    {
        /// <summary>Sorts the collection in place by the items' own order, moving items so bound views follow.</summary>
        public static void Sort<T>(this ObservableCollection<T> collection)
        {
            var sorted = new List<T>(collection);
            sorted.Sort(Comparer<T>.Default);
            for (int i = 0; i < sorted.Count; i++)
            {
                int current = collection.IndexOf(sorted[i]);
                if (current != i)
                {
                    collection.Move(current, i);
                }
            }
        }
    }
}
