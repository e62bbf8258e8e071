/*
 * Wraps one browsing-history entry for the history list. HistoryItemModel exposes the entry's
 * title, URL, icon, timestamp and a display string to bindings. It builds a delete command and a
 * navigate command, and both call back into the HistoryViewModel it was given. The view model is
 * also consulted while the entry is shown: Date asks whether search is active, and setting
 * Selected asks it to requery selection state. Command labels and the mark-for-delete label are
 * reloaded on Translation.Refilled until DeactivateCommands unsubscribes.
 */
using System;
using System.Windows;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.sapgui_com.api;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Models
{
    public class HistoryItemModel : dramevel.nw.nwbc.core.implementation.MVVM.DataModel
    {
        private DeleteSingleHistoryItemCommand _deleteSingleHistoryItemCommand;
        private NavigateHistoryItemCommand _navigateHistoryItemCommand;
        private dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels.HistoryViewModel _historyViewModel;
        /// <summary>
        /// Internal so DeleteSingleHistoryItemCommand can pass the raw entry to the view model.
        /// </summary>
        internal HistoryItem _historyItem;
        /// <summary>
        /// Stays null when the two-argument constructor is used.
        /// </summary>
        private string _groupHeader = null;
        private bool _isVisible = false;
        private bool _selected = false;
        private string _markForDelete = null;

        public DeleteSingleHistoryItemCommand DeleteSingleHistoryItemCommand
        {
            get
            {
                return _deleteSingleHistoryItemCommand;
            }
        }
        public NavigateHistoryItemCommand NavigateHistoryItemCommand
        {
            get
            {
                return _navigateHistoryItemCommand;
            }
        }

        /**
         * NWBC.HistoryItemModel constructor.
         *
         * @constructor
         * @class
         *
         * @param {Object} historyItem The original history item meta-data
         * @param {String} [groupHeader] The header of the group the item belongs to. __Can be undefined.__
         */
        public HistoryItemModel(dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels.HistoryViewModel historyViewModel, HistoryItem historyItem, String gropuHeader)
        {
            this._groupHeader = gropuHeader;
            _historyViewModel = historyViewModel;
            _historyItem = historyItem;
            InitCommands();
        }

        public HistoryItemModel(dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels.HistoryViewModel historyViewModel, HistoryItem historyItem)
        {
            _historyViewModel = historyViewModel;
            _historyItem = historyItem;
            InitCommands();

        }
        private void InitCommands()
        {
            // The subscription is removed only in DeactivateCommands. The labels below are read
            // once here and refreshed by TranslateTexts.
            Translation.Refilled += TranslateTexts;
            _deleteSingleHistoryItemCommand = new DeleteSingleHistoryItemCommand(_historyViewModel, Translation.Get(NwbcTextID.SH_DELETE_HISTORY_ITEM), this);
            _navigateHistoryItemCommand = new NavigateHistoryItemCommand(_historyViewModel, Translation.Get(NwbcTextID.SH_NAVIGATE_HISTORY_ITEM), this);
            // Set through the property so bindings receive a change notification.
            MarkForDeleteLabel = Translation.Get(NwbcTextID.SH_MARK_ITEM_FOR_DELETION);
            ActivateCommands();
        }
        private void TranslateTexts()
        {
            // Changes the Description of the existing command objects instead of creating new
            // ones.
            _deleteSingleHistoryItemCommand.Description = Translation.Get(NwbcTextID.SH_DELETE_HISTORY_ITEM);
            _navigateHistoryItemCommand.Description = Translation.Get(NwbcTextID.SH_NAVIGATE_HISTORY_ITEM);

            MarkForDeleteLabel = Translation.Get(NwbcTextID.SH_MARK_ITEM_FOR_DELETION); ;

        }
        public string Title
        {
            get
            {
                return _historyItem.Title;
            }
        }

        public string MarkForDeleteLabel
        {
            get
            {
                return this._markForDelete;
            }
            set {
                this._markForDelete = value;
                SendPropertyChanged("MarkForDeleteLabel");
            }

        }

        /// <summary>
        /// Display text for the entry: the URL, or, for SAPGUI entries, the transaction text built
        /// by UrlOrTransactionInfo.
        /// </summary>
        public string FavoriteInfo
        {
            get
            {
                
                return UrlOrTransactionInfo(_historyItem);
            }
        }

        public string Url
        {
            get
            {
                return _historyItem.Url;
            }
        }

        public string GroupHeader
        {
            get
            {
                return _groupHeader;
            }
        }

        /// <summary>
        /// SearchActive is read on every get, so the format follows the view model's current mode.
        /// Both forms use the current culture's date and time patterns.
        /// </summary>
        public string Date
        {
            get
            {
                // for normal history shows 12:42:03 PM
                // for search history shows 03/14/2019 12:42 PM
                if (_historyViewModel.SearchActive == false)
                {
                    return _historyItem.Timestamp.ToLongTimeString();
                }
                else
                {
                    return _historyItem.Timestamp.ToShortDateString() + " " + _historyItem.Timestamp.ToShortTimeString() ;
                }

            }
        }
        /// <summary>
        /// FavIconBase64 and FavIconPath split one choice between two bindings. A set FavIconPath
        /// wins and blanks the base64 value; otherwise set base64 data blanks the path. With
        /// neither set, the path falls back to clock16x16 and base64 stays empty. For example, an
        /// entry with only base64 data yields an empty FavIconPath and FavIconBase64 carrying the
        /// data.
        /// </summary>
        public string FavIconBase64
        {
            get
            {
                if (_historyItem.FavIconPath.IsSet())
                {
                    return "";
                }
                if (_historyItem.FavIconBase64.IsSet())
                {
                    return _historyItem.FavIconBase64;
                }
                return "";
            }
        }
        public string FavIconPath
        {
            get
            {
                if (_historyItem.FavIconPath.IsSet())
                {
                    return _historyItem.FavIconPath;
                }
                if (_historyItem.FavIconBase64.IsSet())
                {
                    return "";
                }
                return "clock16x16";
            }
        }
        public bool IsVisible
        {
            get
            {
                return _isVisible;
            }
            set
            {
                // Notifies only when the value actually changes.
                if (this._isVisible != value)
                {
                    this._isVisible = value;
                    SendPropertyChanged("IsVisible");
                }
            }
        }
        public bool Selected
        {
            get
            {
                return _selected;
            }
            set
            {
                if (value != this._selected)
                {
                    this._selected = value;
                    // The view model is told before PropertyChanged is raised, so its selection
                    // state is recomputed from the new value. Setting the same value again does
                    // neither.
                    this._historyViewModel.RequerySelectionState();
                    SendPropertyChanged("Selected");
                }
            }
        }
        public CanvasAppType Type
        {
            get
            {
                return _historyItem.Type;
            }
        }

        public override string ToString()
        {
            // Strips underscores from the title and joins it to the URL. For example, Title
            // My_Page and Url u give "MyPage u". If either is null the result is empty.
            String content = "";
            if(Title != null && Url != null)
            {
                content = Title.Replace("_", "") + " " + Url;
            }
            return content;
        }

        internal void DeactivateCommands()
        {
            // Undoes the Refilled subscription made in InitCommands.
            Translation.Refilled -= TranslateTexts;
            this.DeleteSingleHistoryItemCommand.Deactivate();
            this.NavigateHistoryItemCommand.Deactivate();
        }
        internal void ActivateCommands()
        {
            this.DeleteSingleHistoryItemCommand.Activate();
            this.NavigateHistoryItemCommand.Activate();
        }

        /// <summary>
        /// Starts from the item's URL and rewrites it only for SAPGUI entries whose URL parses into
        /// a SapguiUrl with a transaction. Type reads this model's own entry, which is the item
        /// FavoriteInfo passes in.
        /// </summary>
        private string UrlOrTransactionInfo(HistoryItem item)
        {
            string info = item.Url;
            if(Type == CanvasAppType.SAPGUI)
            {
                try
                {
                    SapguiUrl sapgui = new SapguiUrl(item.Url);
                    if (sapgui != null && sapgui.Transaction.IsSet())
                    {
                        // The transaction text is extended with the system id and client taken
                        // from the parsed URL, not from SystemInfo. That happens when SystemInfo
                        // splits on commas into exactly two parts: one comma gives two parts and
                        // appends, two commas give three and append nothing. Without SystemInfo,
                        // both parsed values must be set.
                        info = Translation.Get(NwbcTextID.SH_HISTORY_TR_ITEM, sapgui.Transaction);
                        if (item.SystemInfo.IsSet())
                        {
                            string[] systemInfo = item.SystemInfo.Split(',');
                            if (systemInfo.Length == 2)
                            {
                                info += Translation.Get(NwbcTextID.SH_HISTORY_TR_ITEM_SID_CLT, sapgui.SystemId, sapgui.Client);
                            }
                        }
                        else if( sapgui.SystemId.IsSet() && sapgui.Client.IsSet())
                        {
                            info += Translation.Get(NwbcTextID.SH_HISTORY_TR_ITEM_SID_CLT, sapgui.SystemId, sapgui.Client);
                        }
                        
                    }
                }catch (Exception ex)
                {
                    // Any parsing or translation exception is logged and the plain URL is
                    // returned, so the entry still shows text.
                    Log.LogException(ex, "Could not create SapguiUrl by url: " + item.Url);
                }
            }
            return info;
        }
    }

}
