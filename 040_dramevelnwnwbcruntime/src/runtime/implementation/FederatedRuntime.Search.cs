using System.Collections.Generic;
using System.Linq;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.httpruntime.navigation.portal;
using dramevel.nw.nwbc.httpruntime.services;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.settings;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.runtime.implementation
{
    /// <summary>
    /// The searches of the speed bar. They are the search providers of the landscape; the search provider settings page
    /// stores for the logged-on connection whether each is on ("SP_IsEnabled_name_GUID") and its place ("SP_SortPrio_name_GUID").
    /// The built-in searches (favourites and recents, navigation, transactions, desktop) are known by their texts; one the
    /// landscape has no provider for follows its configuration flag.
    /// </summary>
    public partial class FederatedRuntime
    {
        private List<SingleSearchService> _searchServices;
        private Connection _searchServicesConnection;

        private static List<LandscapeServiceSearchProvider> SearchProviders => Landscape.Instance.GetServices<LandscapeServiceSearchProvider>();

        /// <summary>Whether the search of that name is on: the user's setting for the landscape's provider of that name, else the default.</summary>
        public bool IsSearchProviderEnabled(string name, bool defaultValue)
        {
            LandscapeServiceSearchProvider provider = SearchProviders.FirstOrDefault(p => p.Name == name);
            return provider == null ? defaultValue : Settings.INSTANCE.FetchBoolean("SP_IsEnabled_" + name + "_" + provider.GUID, defaultValue, ActivePrimaryConnection?.Name);
        }

        /// <summary>Whether the built-in search of that text is on (its flag in the configuration unless the user switched it).</summary>
        public bool IsSearchProviderEnabled(NwbcTextID name, CfgEnums flag) =>
            IsSearchProviderEnabled(Translation.Get(name), NwbcConfiguration.Instance.GetSinglePropertyValue<bool>(flag));

        /// <summary>
        /// The searches the speed bar offers, in the user's order: a result page (by its URL template) for each search provider
        /// of the landscape that is on, and the desktop search while it is on; then the search the page of the session
        /// announced, once its description was read. Built again after <see cref="ResetSearchProviders"/> or another logon.
        /// </summary>
        public IList<SingleSearchService> GetSearchServices(Session session)
        {
            if (_searchServices == null || _searchServicesConnection != ActivePrimaryConnection)
            {
                _searchServicesConnection = ActivePrimaryConnection;
                _searchServices = BuildSearchServices();
            }

            var services = _searchServices.ToList();
            if (session?.DynamicSearchProvider is OpenSearchProvider page && page.IsResolved)
            {
                services.Add(new ClassicCanvasSearchService(page.Connection, page.DisplayName, page.UrlTemplate));
            }

            return services;
        }

        private List<SingleSearchService> BuildSearchServices()
        {
            string desktopSearch = Translation.Get(NwbcTextID.SH_SEARCH_DESKTOP);
            var services = new List<KeyValuePair<int, SingleSearchService>>();
            foreach (LandscapeServiceSearchProvider provider in SearchProviders)
            {
                string template = provider.GetPropertyById(CfgEnums.SERVICE_ACTION_SERVICE).Value as string;
                if (template.IsSet() && provider.Name != desktopSearch && IsSearchProviderEnabled(provider.Name, CfgProperty.ConvertTo<bool?>(provider.GetPropertyById(CfgEnums.SERVICE_ACTION_IS_ENABLED).Value) ?? true))
                {
                    services.Add(new KeyValuePair<int, SingleSearchService>(PlaceOf(provider), new ClassicCanvasSearchService(ActivePrimaryConnection, provider.Name, template)));
                }
            }

            if (IsSearchProviderEnabled(NwbcTextID.SH_SEARCH_DESKTOP, CfgEnums.FRONTEND_SEARCH_ENABLED))
            {
                var desktop = new StandaloneSearchService(ActivePrimaryConnection, desktopSearch);
                desktop.SearchTriggered += (service, text) => (_uiCallback as IShellUiCallback)?.StartDesktopSearch(text);
                services.Add(new KeyValuePair<int, SingleSearchService>(PlaceOf(SearchProviders.FirstOrDefault(p => p.Name == desktopSearch)), desktop));
            }

            return services.OrderBy(s => s.Key).Select(s => s.Value).ToList();
        }

        /// <summary>The place the user gave the provider (lower first); last when none was stored.</summary>
        private int PlaceOf(LandscapeServiceSearchProvider provider) =>
            provider == null ? int.MaxValue : Settings.INSTANCE.FetchInteger("SP_SortPrio_" + provider.Name + "_" + provider.GUID, int.MaxValue, ActivePrimaryConnection?.Name);
    }
}
