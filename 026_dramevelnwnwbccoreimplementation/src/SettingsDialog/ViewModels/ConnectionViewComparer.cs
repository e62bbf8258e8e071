using System;
using System.Collections.Generic;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels
{
    /// <summary>Orders the entries of a connections page by their name (ignoring case).</summary>
    internal class ConnectionViewComparer : IComparer<ConnectionEntryView>
    {
        public int Compare(ConnectionEntryView x, ConnectionEntryView y) =>
            string.Compare(NameOf(x), NameOf(y), StringComparison.CurrentCultureIgnoreCase);

        internal static string NameOf(ConnectionEntryView entry) => entry?.Name?.ValueWrapper?.Value as string ?? "";
    }

    /// <summary>Orders search providers by the priority the user gave them, then by name.</summary>
    internal class SearchProviderViewComparer : IComparer<ConnectionEntryView>
    {
        public int Compare(ConnectionEntryView x, ConnectionEntryView y)
        {
            int priorityX = (x as SearchConnectionView)?.SortPriority ?? int.MaxValue;
            int priorityY = (y as SearchConnectionView)?.SortPriority ?? int.MaxValue;
            return priorityX != priorityY ? priorityX.CompareTo(priorityY) : new ConnectionViewComparer().Compare(x, y);
        }
    }
}
