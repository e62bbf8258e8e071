/*
 * Backs the new-tab page with four item lists (recently used, most frequently used, work centers,
 * and index/easy-access entries), translated section titles and the theme's branding image. The
 * constructor subscribes to history, translation and theme events, fills the texts, and then
 * starts three independent background loads. Each load builds its item list on a thread-pool
 * thread and swaps it into the bound collection in a single dispatcher call. History changes
 * reload the two recents lists, translation refills rebuild the titles and the index entries, and
 * theme events refresh the branding image. UnloadViewModel removes every subscription and clears
 * and drops the collections. Clicking an item reaches NavigateItemCommand, which hands the item's
 * context to the navigation controller.
 */
namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
{
    using dramevel.nw.nwbc.browser.external;
    using dramevel.nw.nwbc.core.implementation.util;
    using dramevel.nw.nwbc.model.api.runtime;
    using dramevel.nw.nwbc.model.runtime;
    using dramevel.nw.nwbc.nwbcruntime.util;
    using dramevel.nw.nwbc.runtime.implementation;
    using dramevel.nw.nwbc.runtime.implementation.history;
    using dramevel.nw.nwbc.settings;
    using dramevel.nw.nwbc.translation.api;
    using dramevel.nw.nwbc.uiutil.api;
    using dramevel.nw.nwbc.uiutil.implementation;
    using dramevel.nw.nwbc.util;
    using dramevel.nw.nwbc.util.sqlite.Internals;
    using dramevel.nw.nwbc.util.trace;
    using NwbcThemes;
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Threading.Tasks;
    using System.Windows.Threading;
    using TabbedBrowsing.Models;
    using Task = System.Threading.Tasks.Task;

    public class NewTabPageViewModel : CanvasViewModel
    {
        private NavigateBrandingUrlCommandModel _navigateBrandingBrandingUrlCommand;
        private string _welcomeMessage;
        private string _frequentlyUsedTitle;
        private string _lastOpendTitle;
        private string _indexTitle;
        private string _workCentersTitle;
        /// <summary>
        /// The lists filled by the background loads use RangeObservableCollection so that each
        /// reload can add the whole list with AddRange after Clear. The index list is rebuilt item
        /// by item inside TranslateTexts.
        /// </summary>
        private LogonPad.ViewModels.RangeObservableCollection<NavigateItemModel> _workcenters = new LogonPad.ViewModels.RangeObservableCollection<NavigateItemModel>();
        private ObservableCollection<NavigateItemModel> _indexPagesNodes = new ObservableCollection<NavigateItemModel>();
        private LogonPad.ViewModels.RangeObservableCollection<NavigateItemModel> _recentsLRU = new LogonPad.ViewModels.RangeObservableCollection<NavigateItemModel>();
        private LogonPad.ViewModels.RangeObservableCollection<NavigateItemModel> _recentsMFU = new LogonPad.ViewModels.RangeObservableCollection<NavigateItemModel>();
        /// <summary>
        /// Starts as an empty instance so the first InitBrandingImageData has a FileLocaction value
        /// to compare against.
        /// </summary>
        private BrandingImageData _currentBrandingImage = new BrandingImageData();

        public NewTabPageViewModel()
        {
            // These handlers are removed again in UnloadViewModel and nowhere else.
            HistoryManager.HistoryChanged += OnHistoryChanged;
            Translation.Refilled += TranslateTexts;
            ThemeManager.CurrentInstance.ThemeChanged += ThemeManager_ThemeChanged;
            ThemeManager.CurrentInstance.CurrentBrandingImageChanged += this.ThemeManagerOnCurrentBrandingImageChanged;

            // init texts
            TranslateTexts();

            // load data
            Task.Run(async () => await LoadLRUs());
            // The three loads are not awaited and may finish in any order; each one writes only
            // its own collection, so they do not depend on each other.
            Task.Run(async () => await LoadMFUs());
            Task.Run(async () => await LoadWCs());


            InitBrandingImageData();

            // Created after TranslateTexts so that the caption text is looked up through
            // Translation.
            this._navigateBrandingBrandingUrlCommand = new NavigateBrandingUrlCommandModel(this, Translation.Get(NwbcTextID.SH_SPEEDBAR_NAVIGATE_TO_WEB));
        }

        /// <summary>
        /// The stored image is replaced and BrandingImage is notified only when the file location
        /// changed or the new location is null. A null result from the theme manager leaves the
        /// current image in place. Example: two theme events with the same location produce a
        /// single notification.
        /// </summary>
        private void InitBrandingImageData()
        {
            var brandingImageData = ThemeManager.CurrentInstance.GetCurrentBrandingImageData();
            if (brandingImageData != null)
            {
                if (this._currentBrandingImage.FileLocaction != brandingImageData.FileLocaction || brandingImageData.FileLocaction == null)
                {
                    this._currentBrandingImage = brandingImageData;
                    SendPropertyChanged(nameof(this.BrandingImage));
                }
            }
        }

        private void ThemeManagerOnCurrentBrandingImageChanged(object sender, EventArgs e)
        {
            this.InitBrandingImageData();
        }

        private void ThemeManager_ThemeChanged(object sender, EventArgs e)
        {
            this.InitBrandingImageData();

            // needed, because come theme updating happens after tab creation
            SendPropertyChanged(nameof(WelcomeMessage));
        }

        /// <summary>
        /// Read-only for the view; it is changed only through InitBrandingImageData.
        /// </summary>
        public BrandingImageData BrandingImage
        {
            get { return this._currentBrandingImage; }
        }

        public NavigateBrandingUrlCommandModel NavigateBrandingBrandingUrlCommand
        {
            get { return this._navigateBrandingBrandingUrlCommand; }
            set { this._navigateBrandingBrandingUrlCommand = value; }
        }

        public string WelcomeMessage
        {
            get
            {
                return this._welcomeMessage;
            }
            set { _welcomeMessage = value; SendPropertyChanged(nameof(WelcomeMessage)); }
        }

        public string FrequentlyUsedTitle
        {
            get
            {
                return _frequentlyUsedTitle;
            }
            set
            {
                _frequentlyUsedTitle = value;
                SendPropertyChanged(nameof(FrequentlyUsedTitle));
            }
        }

        public string LastOpendTitle
        {
            get
            {
                return _lastOpendTitle;
            }
            set
            {
                _lastOpendTitle = value;
                SendPropertyChanged(nameof(LastOpendTitle));
            }
        }

        public string IndexTitle
        {
            get
            {
                return _indexTitle;
            }
            set
            {
                _indexTitle = value;
                SendPropertyChanged(nameof(IndexTitle));
            }
        }

        public string WorkCentersTitle
        {
            get
            {
                return _workCentersTitle;
            }
            set
            {
                _workCentersTitle = value;
                SendPropertyChanged(nameof(WorkCentersTitle));
            }
        }

        public LogonPad.ViewModels.RangeObservableCollection<NavigateItemModel> RecentsMFU
        {
            get => _recentsMFU;
        }

        public LogonPad.ViewModels.RangeObservableCollection<NavigateItemModel> RecentsLRU
        {
            get => _recentsLRU;
        }

        public ObservableCollection<NavigateItemModel> IndexPagesNodes
        {
            get => _indexPagesNodes;
        }

        public LogonPad.ViewModels.RangeObservableCollection<NavigateItemModel> Workcenters
        {
            get => _workcenters;
        }

        /// <summary>
        /// These icon keys are constants, so no change notification is ever raised for them.
        /// </summary>
        public string RecentsGroupIconName
        {
            get
            {
                return "arrows48x48";
            }
        }
        public string WCGroupIconName
        {
            get
            {
                return "workcenter48x48";
            }
        }
        public string IndexIconName
        {
            get
            {
                return "index48x48";
            }
        }

        /// <summary>
        /// Fetches the LRU recents, awaits CreateNode for each entry in turn, and wraps each node
        /// in a Replace-mode NavigationContext that carries the entry's post body. Both of the
        /// entry's icon values are copied so that the item's getters can pick one later. The
        /// finished list then replaces RecentsLRU.
        /// </summary>
        private async Task LoadLRUs()
        {
            List<NavigateItemModel> recentsList;
            try
            {
                var result = RuntimeServices.RuntimeContent.GetRecentsLru();
                recentsList = new List<NavigateItemModel>();
                foreach (var entry in result)
                {
                    // As in LoadMFUs, an entry whose node cannot be created is skipped.
                    Node node = await (entry as Recent).CreateNode();
                    if (node == null)
                    {
                        continue;
                    }
                    var navCtx = new NavigationContext(node);
                    navCtx.NavigationMode = LsapiNavMode.Replace;
                    // The recent's stored post body goes with the context so that reopening the
                    // entry resends the same request body.
                    navCtx.Postbody = new Postbody((entry as Recent).Postbody);
                    var itemModel = new NavigateItemModel(navCtx, this);
                    itemModel.FavIconBase64 = (entry as Recent).FavIconBase64;
                    itemModel.FavIconPath = (entry as Recent).FavIconPath;

                    recentsList.Add(itemModel);
                }

                // The method runs under Task.Run, so the bound collection is only changed through
                // the application dispatcher. Clear and AddRange run inside one Invoke, which
                // means the view never sees the half-filled list.
                System.Windows.Application.Current.Dispatcher.Invoke(new System.Action(() =>
                {
                    this.RecentsLRU.Clear();
                    this.RecentsLRU.AddRange(recentsList);
                }));
            }
            catch (Exception ex)
            {
                // Any exception during fetching, node creation or wrapping ends up here. The
                // dispatcher call is then skipped, so the previously shown list stays unchanged.
                Log.Error("NwbcRuntime.getRecentsLRU fails: ", ex.Message);
            }
        }

        /// <summary>
        /// Same as LoadLRUs; entries whose node cannot be created are dropped instead of added.
        /// </summary>
        private async Task LoadMFUs()
        {
            List<NavigateItemModel> recentsList;
            try
            {
                // Same pipeline as LoadLRUs, only with the MFU source and the RecentsMFU target.
                var result = RuntimeServices.RuntimeContent.GetRecentsMfu();
                recentsList = new List<NavigateItemModel>();
                foreach (var entry in result)
                {
                    var node = await (entry as Recent).CreateNode();
                    if (node != null)
                    {
                        var navCtx = new NavigationContext(node);
                        navCtx.NavigationMode = LsapiNavMode.Replace;
                        navCtx.Postbody = new Postbody((entry as Recent).Postbody);
                        var itemModel = new NavigateItemModel(navCtx, this);
                        itemModel.FavIconBase64 = (entry as Recent).FavIconBase64;
                        itemModel.FavIconPath = (entry as Recent).FavIconPath;

                        recentsList.Add(itemModel);
                    }
                }

                System.Windows.Application.Current.Dispatcher.Invoke(new System.Action(() =>
                {
                    this.RecentsMFU.Clear();
                    this.RecentsMFU.AddRange(recentsList);
                }));

            }
            catch (Exception ex)
            {
                Log.Error("NwbcRuntime.getRecentsMFU failed: ", ex.Message);

            }
        }

        /// <summary>
        /// Takes the filtered children of the federated virtual root as work centers. The method
        /// contains no await, so it runs to completion on the Task.Run thread before the dispatcher
        /// swap.
        /// </summary>
        private async Task LoadWCs()
        {
            List<NavigateItemModel> recentsList;
            try
            {
                var rootNode = RuntimeServices.Nodes.FederatedVirtualRoot;
                recentsList = new List<NavigateItemModel>();
                // The three filter flags are combined bitwise into one argument for
                // FilterChildren.
                var result = rootNode.FilterChildren(FilterFlags.NODE_ON_END | FilterFlags.NODE_ON_WORK_CENTERS | FilterFlags.NODE_ON_DEF_MENU);
                foreach (var entry in result)
                {
                    var navCtx = new NavigationContext(entry);
                    navCtx.NavigationMode = LsapiNavMode.Replace;

                    // Passing true makes FavIconPath fall back to "workcenter16x16" when the node
                    // has no usable icon URL.
                    var navItem = new NavigateItemModel(navCtx, this, true);
                    navItem.FavIconPath = entry.IconUris.BestValidIconUrl;
                    recentsList.Add(navItem);
                }

                System.Windows.Application.Current.Dispatcher.Invoke(new System.Action(() =>
                {
                    this.Workcenters.Clear();
                    this.Workcenters.AddRange(recentsList);
                }));

            }
            catch (Exception ex)
            {
                Log.Error("NwbcRuntime.getRecentsMFU failed: ", ex.Message);

            }
        }

        /// <summary>
        /// Everything runs as one block through UI.Thread.RunOrBeginRun. On each
        /// Translation.Refilled event it resets the five text properties and rebuilds both index
        /// entries from the runtime's index-page and easy-access nodes, writing translated names
        /// and descriptions onto those nodes.
        /// </summary>
        private void TranslateTexts()
        {
            UI.Thread.RunOrBeginRun((state, data) =>
            {
                FrequentlyUsedTitle = Translation.Get(NwbcTextID.HTM_NEWTAB_MFU);
                LastOpendTitle = Translation.Get(NwbcTextID.HTM_NEWTAB_LRU);
                IndexTitle = Translation.Get(NwbcTextID.HTM_NEWTAB_INDEX);
                WorkCentersTitle = Translation.Get(NwbcTextID.HTM_NEWTAB_WC);

                WelcomeMessage = Translation.Get(NwbcTextID.HTM_NEWTAB_HEADER1);

                // Clearing first keeps repeated refills from adding the two entries again, so the
                // list always holds exactly these two items afterwards.
                this._indexPagesNodes.Clear();

                MutableNode node;
                node = RuntimeServices.Nodes.IndexPageNode as MutableNode;
                ((IMutableNode2)node).DisplayName = Translation.Get(NwbcTextID.HTM_NEWTAB_OPEN_INDEX_PAGE);
                ((IMutableNode2)node).Description = Translation.Get(NwbcTextID.HTM_NEWTAB_OPEN_INDEX_DESCRIPTION);
                SetIcon(node, TabType.Start);

                var navCtx = new NavigationContext(node);
                navCtx.NavigationMode = LsapiNavMode.Replace;
                var itemModel = new NavigateItemModel(navCtx, this);
                // Read after SetIcon, so any icon URIs that SetIcon added are candidates for
                // BestValidIconUrl.
                itemModel.FavIconPath = ((Node)node).IconUris.BestValidIconUrl;

                _indexPagesNodes.Add(itemModel);


                node = RuntimeServices.Nodes.EasyAccessPageNode as MutableNode;
                // Here SetIcon runs before the texts are set, while for the index node it runs
                // after them. SetIcon reads only the node's Url and IconUris, so this order does
                // not change the outcome.
                SetIcon(node, TabType.Start);
                ((IMutableNode2)node).DisplayName = Translation.Get(NwbcTextID.HTM_NEWTAB_OPEN_EASY_ACCESS);
                ((IMutableNode2)node).Description = Translation.Get(NwbcTextID.HTM_NEWTAB_OPEN_EA_DESCRIPTION);

                navCtx = new NavigationContext(node);
                navCtx.NavigationMode = LsapiNavMode.Replace;

                itemModel = new NavigateItemModel(navCtx, this);
                itemModel.FavIconPath = ((Node)node).IconUris.BestValidIconUrl;

                _indexPagesNodes.Add(itemModel);
            });
        }

        /// <summary>
        /// Normalizes the node URL (lowercase, dynamic parameters removed, trimmed, lowercased
        /// again) and uses it as a settings key in the active connection's scope. A configured icon
        /// is stored as the ONLINE icon, and a LOCAL default icon for the given TabType is added
        /// when it is missing. The method is static and is also used by ServiceMapViewModel with
        /// TabType.None.
        /// </summary>
        internal static void SetIcon(Node node, TabType type = TabType.Unknown)
        {
            var url = node.Url.ToLowerInvariant();
            if (url.IsSet())
            {
                UrlTools.RemoveDynamicParams(ref url);
                UrlTools.TrimUrl(ref url);
                url = url.ToLowerInvariant();
            }

            // check if there is an icon in our settings…
            string icon = App.SETTINGS.Fetch(url, string.Empty, RuntimeServices.Connections.ActiveConnectionSettingsScope);
            // …and whether the node already has it
            bool alreadySet = node.IconUris.ContainsIconUrisThisUrl(
                NodeIconType.ONLINE, icon);

            // The checks short-circuit: the local key lookup runs only for a non-empty setting and
            // may rewrite icon by reference. alreadySet was computed from the value before that
            // rewrite.
            if (icon.IsSet()
                && NwbcRuntimeUtil.TryToGetCorrespondingIconKeyLocally(ref icon)
                && !alreadySet)
            {
                node.IconUris.AddOrReplaceIconUri(new NodeIconUri(icon, NodeIconType.ONLINE));
            }
            // add a default icon based on the TabType, unless it is already there
            string defaultIcon = CoreUiUtil.GetDefaultIconName(type);
            // An empty default name (for example when the TabType maps to no icon) adds nothing.
            // So does a LOCAL entry that already holds this name.
            if (defaultIcon.IsSet() && !node.IconUris.ContainsIconUrisThisUrl(NodeIconType.LOCAL, defaultIcon))
            {
                ((Dictionary<NodeIconType, NodeIconUri>)node.IconUris).Add(NodeIconType.LOCAL, new NodeIconUri(defaultIcon, NodeIconType.LOCAL));
            }
        }

        /// <summary>
        /// Only the two recents lists depend on history; the work centers and the index entries are
        /// not reloaded here.
        /// </summary>
        private void OnHistoryChanged(TransactionType obj)
        {
            Task.Run(async () => await LoadLRUs());
            Task.Run(async () => await LoadMFUs());
        }

        /// <summary>
        /// Unsubscribes from every event the constructor registered before clearing the
        /// collections, so later events do not reach this instance. After this call the four
        /// collection properties return null.
        /// </summary>
        internal override void UnloadViewModel()
        {
            base.UnloadViewModel();
            this.Deactivate();
            Translation.Refilled -= TranslateTexts;
            HistoryManager.HistoryChanged -= OnHistoryChanged;
            ThemeManager.CurrentInstance.ThemeChanged -= this.ThemeManager_ThemeChanged;
            ThemeManager.CurrentInstance.CurrentBrandingImageChanged -= this.ThemeManagerOnCurrentBrandingImageChanged;


            _workcenters.Clear();
            _workcenters = null;

            _indexPagesNodes.Clear();
            _indexPagesNodes = null;           

            _recentsLRU.Clear();
            _recentsLRU = null;

            _recentsMFU.Clear();
            _recentsMFU = null;
        }

        /// <summary>
        /// Only the branding command belongs to this view model. Each NavigateItemModel activates
        /// its own item command.
        /// </summary>
        internal override void DeactivateCommands()
        {
            this._navigateBrandingBrandingUrlCommand.Deactivate();

        }

        internal override void ActivateCommands()
        {
            this._navigateBrandingBrandingUrlCommand.Activate();

        }
        
        /// <summary>
        /// Items whose node id matches the index-page id are not navigated with their stored
        /// context: a new Replace-mode context is built for the runtime's current index-page node,
        /// with its icon refreshed and KeepAlive set. Every other item navigates with its stored
        /// context unchanged. The Footprint stays open until the awaited navigation finishes.
        /// </summary>
        public async Task NavigateItemCommand(NavigateItemModel itemModel)
        {
            using (new Footprint())
            {
                if (itemModel.NavigationContext.Node.Id.Equals(ContentNodeEnum.GetString(ContentNode.INDEX_PAGE)))
                {
                    var node = RuntimeServices.Nodes.IndexPageNode as MutableNode;
                    SetIcon(node, TabType.Start);
                    var navCtx = new NavigationContext(node);
                    navCtx.NavigationMode = LsapiNavMode.Replace;
                    navCtx.KeepAlive = true;

                    await App.Current.NavigationController.Navigate(navCtx);
                    return;
                }
                await App.Current.NavigationController.Navigate(itemModel.NavigationContext);
            }

        }

    }
}
