/*
 * Wraps a browser history entry for display in a tab's history list. Its title, URL and favicon
 * data are read through to the wrapped entry on every access. The constructor builds one navigate
 * command and activates it straight away. That command's description is a translated label
 * followed by the entry's title. The tabbed view model passed in goes to the command, which asks
 * it to navigate to this entry. DeactivateCommands and ActivateCommands toggle that command and
 * depend on the constructor having created it first.
 */
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.core.implementation.MVVM;
using System.Runtime.CompilerServices;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing
{
    /// <summary>A single entry in the navigation history of a browser tab.</summary>
    public class HistoryEntryModel : DataModel
    {
        #region Private Members

        private IHistoryEntry _historyEntry;

        private TabbedViewModel _tabbedViewModel;

        #endregion

        #region Commands

        private NavigateInHistoryItemCommand _navigateCommand;

        public NavigateInHistoryItemCommand NavigateCommand
        {
            get { return _navigateCommand; }
        }

        #endregion

        #region Constructor

        public HistoryEntryModel(IHistoryEntry historyEntry, TabbedViewModel tabbedViewModel)
        {
            _historyEntry = historyEntry;
            _tabbedViewModel = tabbedViewModel;
            InitCommands();
        }

        #endregion

        #region Properties

        internal IHistoryEntry HistoryEntry
        {
            get
            {
                return _historyEntry;
            }
        }

        #endregion

        #region Commands Initialize and Deactivate

        /// <summary>
        /// Init all Commands for this history entry 
        /// </summary>
        private void InitCommands()
        {
            // Title is read here, so _historyEntry must already be assigned before InitCommands
            // runs, which the constructor's order guarantees. The description is fixed at creation
            // and does not follow later changes to the entry's title.
            _navigateCommand = new NavigateInHistoryItemCommand(this, Translation.Get(NwbcTextID.SH_NAVIGATE_HISTORY_ITEM) + " " + Title, _tabbedViewModel);
            ActivateCommands();
        }

        /// <summary>
        /// Deactivate all <see cref="CommandModel"/>s 
        /// </summary>
        internal void DeactivateCommands()
        {
            _navigateCommand.Deactivate();
        }

        /// <summary>
        /// Activate all <see cref="CommandModel"/>s 
        /// </summary>
        internal void ActivateCommands()
        {
            _navigateCommand.Activate();
        }

        #endregion

        #region IHistoryEntry Members

        /// <summary>
        /// <see cref="IHistoryEntry"/>
        /// </summary>
        public string Title
        {
            // No value is cached; each read goes to the wrapped entry, so these properties always
            // reflect its current state.
            get { return _historyEntry.Title; }
        }

        /// <summary>
        /// <see cref="IHistoryEntry.Url"/>
        /// </summary>
        public string Url
        {
            get { return _historyEntry.Url; }
        }
        public string FavIconBase64
        {
            get { return _historyEntry.FavIconBase64; }
        }

        public string FavIconPath
        {
            get { return _historyEntry.FavIconPath; }
        }

        #endregion

    }
}
