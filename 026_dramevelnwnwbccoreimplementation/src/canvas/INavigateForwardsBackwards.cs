using System.Collections.Generic;

namespace dramevel.nw.nwbc.core.implementation.canvas
{
    /// <summary>
    /// Describes controls that used this interface allow to navigate forwards and backwards in its content.
    /// </summary>
    public interface INavigateForwardsBackwards
    {
        /// <summary>
        /// Returns true if it is possible to navigate backwards.
        /// </summary>
        bool CanGoBack { get; }

        /// <summary>
        /// Returns true if it is possible to navigate forwards.
        /// </summary>
        bool CanGoForward { get; }

        /// <summary>
        /// Trigger navigate backwards.
        /// </summary>
        void GoBack();

        /// <summary>
        /// Trigger navigate forwards.
        /// </summary>
        void GoForward();

        /// <summary>
        /// To access the backwards history list.
        /// </summary>
        List<nwbc.browser.IHistoryEntry> BackwardsHistoryList { get; }

        /// <summary>
        /// To access the forwards history list.
        /// </summary>
        List<nwbc.browser.IHistoryEntry> ForwardsHistoryList { get; }

        /// <summary>
        /// To access the CurrentEntry
        /// </summary>
        nwbc.browser.IHistoryEntry CurrentHistoryEntry { get; }
    }
}
