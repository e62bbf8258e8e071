using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.httpruntime.navigation.portal;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.api.runtime.search;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.runtime.implementation.favorites;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.ui.controls.speedbar
{
    /// <summary>
    /// Fills the drop-down of the speed bar for the text typed: the page of a sapbc:// quick URL; the favourites, recents
    /// and navigation nodes whose names contain the text (each search while it is on), sorted; then the search used last
    /// and a submenu with the searches the runtime offers. A click on an entry goes to the speed bar's menu item handler.
    /// </summary>
    internal class SpeedbarPopulation
    {
        /// <summary>The most node hits listed; more are told by a disabled last entry.</summary>
        private const int MaxHits = 20;

        private readonly SpeedBar _speedBar;
        internal SingleSearchService _lastUsedStaticSearchService;
        private string _populatedText;

        public SpeedbarPopulation(SpeedBar speedBar)
        {
            _speedBar = speedBar;
        }

        internal SingleSearchService LastUsedStaticSearchService
        {
            get => _lastUsedStaticSearchService;
            set => _lastUsedStaticSearchService = value;
        }

        /// <summary>Rebuilds the entries when the text changed (or when forced) and opens the drop-down if there are any.</summary>
        internal void PopulateResults(TextBox textBox, bool forceNewPopulation)
        {
            string text = textBox.Text?.Trim() ?? "";
            MenuItem menu = _speedBar._speedMenuItem;
            if (!forceNewPopulation && text == _populatedText)
            {
                return;
            }

            _populatedText = text;
            menu.Items.Clear();
            // A sapbc:// quick URL (index, new tab, history ...) is offered as the page it names.
            ApplicationCommands.UrlQuickAccessEntry quickAccess = ApplicationCommands.UrlQuickAccess.FindAndValidateQlQuery(text);
            if (quickAccess != null)
            {
                var quickEntry = new SpeedMenuItem { Header = quickAccess.Title, Tag = quickAccess.NavigationObject };
                quickEntry.Click += _speedBar.OnGenericMenuItemClicked;
                menu.Items.Add(quickEntry);
            }
            if (text.Length > 0)
            {
                AddNodeHits(menu, text);
                AddSearches(menu, text);
            }

            menu.IsSubmenuOpen = menu.Items.Count > 0 && textBox.IsKeyboardFocusWithin;
        }

        /// <summary>
        /// The hits among the favourites and recents (first) and the nodes of the runtime's menus; a transaction of the
        /// menus is an entry that starts the transaction and is listed while the transactions search is on.
        /// </summary>
        private void AddNodeHits(MenuItem menu, string text)
        {
            FederatedRuntime runtime = FederatedRuntime.INSTANCE;
            var hits = new List<Match>();
            if (runtime.IsSearchProviderEnabled(NwbcTextID.SH_FAVORITES_AND_RECENTS, CfgEnums.FRONTEND_FAVORITES_RECENTS_SEARCH_ENABLED))
            {
                IEnumerable<Node> recents = App.Current.RecentsManager.GetRecentsMfu().Select(r => r.CreateNode().Result);
                hits.AddRange(Match.FindAll(recents.Concat(Favorites(App.Current.FavoritesManager.RootFavFolder)), text, 0));
            }
            bool navigation = runtime.IsSearchProviderEnabled(NwbcTextID.SH_STANDARD_NAVIGATION_ITEMS, CfgEnums.STANDARD_NAVIGATION_SEARCH_ENABLED);
            bool transactions = runtime.IsSearchProviderEnabled(NwbcTextID.SH_TRANSACTIONS_APPLICATIONS, CfgEnums.TRANSACTION_CODE_SEARCH_ENABLED);
            if (navigation || transactions)
            {
                List<Match> menuHits = Match.FindAll(new[] { FederatedRuntime.VIRTUAL_ROOT, runtime.MenuTree }, text, 1)
                    .Where(m => (IsTransaction(m.NavigationNodeOrLink) ? transactions : navigation) &&
                                !hits.Any(h => h.NavigationNodeOrLink.Equals(m.NavigationNodeOrLink)))
                    .ToList();
                hits.AddRange(menuHits);
            }

            List<ComparableTextblock> lines = hits.Select(m => new ComparableTextblock(m, IsTransaction(m.NavigationNodeOrLink))).ToList();
            lines.Sort((a, b) => a.CompareTo(b));
            foreach (ComparableTextblock line in lines.Take(MaxHits))
            {
                Node node = ((Match)line.Tag).NavigationNodeOrLink;
                SpeedMenuItem entry = IsTransaction(node) ? new TxMenuItem() : new SpeedMenuItem();
                entry.Header = line;
                entry.Tag = new NavigationContext(node) { NavigationMode = LsapiNavMode.DEFAULT_WINDOW };
                entry.Click += _speedBar.OnGenericMenuItemClicked;
                menu.Items.Add(entry);
            }
            if (lines.Count > MaxHits)
            {
                menu.Items.Add(new SpeedMenuItem { Header = Translation.Get(NwbcTextID.SH_SPEEDBAR_MORE_ITEMS), IsEnabled = false });
            }
        }

        /// <summary>The search used last as its own entry, and a submenu with every search the runtime offers for the window's session.</summary>
        private void AddSearches(MenuItem menu, string text)
        {
            Session session = _speedBar.ParentWindow?.CanvasContainer?.SessionInfo?.Session;
            IList<SingleSearchService> services = FederatedRuntime.INSTANCE.GetSearchServices(session);
            if (services.Count == 0 && _lastUsedStaticSearchService == null)
            {
                return;
            }

            if (menu.Items.Count > 0)
            {
                menu.Items.Add(new Separator());
            }
            if (_lastUsedStaticSearchService != null)
            {
                menu.Items.Add(SearchEntry(_lastUsedStaticSearchService, _lastUsedStaticSearchService.Name + ": " + text, text));
            }
            if (services.Count > 0)
            {
                var searchMenu = new SpeedMenuItem { Header = Translation.Get(NwbcTextID.SH_SPEEDBAR_SEARCH_WITH) };
                searchMenu.MouseLeave += _speedBar.OnSearchSubMenuMouseLeave;
                searchMenu.PreviewMouseLeftButtonUp += _speedBar.OnSearchSubMenuPreviewMouseLeftButtonUp;
                searchMenu.KeyDown += _speedBar.OnSearchSubMenuKeyDown;
                foreach (SingleSearchService service in services)
                {
                    searchMenu.Items.Add(SearchEntry(service, service.Name, text));
                }
                menu.Items.Add(searchMenu);
            }
        }

        private SpeedMenuItem SearchEntry(SingleSearchService service, string header, string text)
        {
            var entry = new SpeedMenuItem { Header = header, Tag = new Tuple<SingleSearchService, string>(service, text) };
            entry.Click += _speedBar.OnGenericMenuItemClicked;
            return entry;
        }

        private static bool IsTransaction(Node node) => node.CanvAppType == CanvasAppType.SAPGUI;

        private static IEnumerable<Node> Favorites(IFolder folder) =>
            folder == null ? Enumerable.Empty<Node>() :
            folder.Items.SelectMany(i => i is IFolder sub ? Favorites(sub) : new[] { FavoritesManager.GetNode(((IFolderItem)i).FavoriteId) });
    }
}
