using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.core.implementation.ApplicationCommands;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.fioriruntime.core;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.runtime;
using dramevel.nw.nwbc.nwbcruntime.core;
using dramevel.nw.nwbc.sapguiruntime.core;
using dramevel.nw.nwbc.settings;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.util;
using System;
using System.Collections.Generic;

namespace dramevel.nw.nwbc.core.implementation.ApplicationCommands
{
    /// <summary>
    /// Class maintaining the static <see cref="UrlQuickAccess"/> links used to handle the internal URL scheme (sapbc://).
    /// </summary>
    public static partial class UrlQuickAccess
    {
        public static string UrlAccessProtocol = "sapbc://";

        /// <summary>
        /// Path keys that follow the scheme. The table compares keys ignoring case, so "Settings"
        /// and "settings" reach the same list.
        /// </summary>
        public static string sIndexPage = "index";
        public static string sNewTabPage = "newtab";
        public static string sHistory = "history";
        public static string sExtensions = "edgeextensions";
        public static string sSettings = "settings";
        public static string sSqliteViewer = "sqliteviewer";

        // Caching the last connection type used, so whenever the connection-type changes all the entries have to be updated again.
        private static ConnectionType _currentActiveConnectionType = ConnectionType.None;
        /// <summary>
        /// One key can hold several entries. For example, "newtab" holds an NWBC variant and a
        /// Fiori variant, and their Condition picks between them. Adds and lookups lock on this
        /// instance.
        /// </summary>
        private static Dictionary<string, List<UrlQuickAccessEntry>> _urlQuickAccessEntries =
            new Dictionary<string, List<UrlQuickAccessEntry>>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Builds the table before first use and records the connection type active at that moment.
        /// </summary>
        static UrlQuickAccess()
        {
            Initialize();
        }

        public static UrlQuickAccessEntry FindAndValidateQlQuery(string query)
        {
            if (!query.IsSet())
            {
                return null;
            }

            string queryLower = query.ToLowerInvariant();
            string urlPathQuery = "";
            if (queryLower.StartsWith("sapbc://"))
            {
                urlPathQuery = queryLower.Replace("sapbc://", "");
            }

            if (urlPathQuery.IsSet())
            {
                // Only refetch values if the connection-type has changed
                if (_currentActiveConnectionType != (RuntimeServices.Connections.ActiveConnection?.Type ?? ConnectionType.None))
                {
                    Initialize();
                }

                lock (_urlQuickAccessEntries)
                {
                    if (_urlQuickAccessEntries.TryGetValue(urlPathQuery, out List<UrlQuickAccessEntry> entryList))
                    {
                        // Candidates are tried in the order they were added. With a
                        // FioriConnection active, the NWBC "newtab" entry fails its check and the
                        // Fiori one, added after it, is returned.
                        foreach (var entry in entryList)
                        {
                            // Return the first one that satisfies the Condition()
                            if (entry.Condition())
                            {
                                return entry;
                            }
                        }
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Discards all entries and registers them again. The connection type is recorded first so
        /// that the next lookup compares against this build. Within a key, registration order sets
        /// priority, so moving a block changes which candidate wins.
        /// </summary>
        internal static void Initialize()
        {
            _urlQuickAccessEntries.Clear();
            var icon = "application16x16";
            _currentActiveConnectionType = RuntimeServices.Connections.ActiveConnection?.Type ?? ConnectionType.None;

            // Initialize : sapbc://index
            var IndexPageNode = RuntimeServices.Nodes.IndexPageNode;
            // The index entry exists only when the node service provides an index page node. Even
            // then, it matches only while an NwbcConnection is active.
            if (IndexPageNode != null)
            {
                var navObjectIndexPage = new NavigationContext(IndexPageNode)
                {
                    PutToHistory = false,
                    NavigationMode = LsapiNavMode.asnCreateInPlace
                };

                // Looks up a stored icon under the node URL and falls back to the canvas default.
                icon = GetIconPath(IndexPageNode.Url, TabType.TT_CANVAS);
                UrlQuickAccessEntry indexPageEntry = new UrlQuickAccessEntry(sIndexPage, IndexPageNode.DisplayName, icon, IndexPageNode.Url, navObjectIndexPage)
                {
                    Condition = () => RuntimeServices.Connections.ActiveConnection is NwbcConnection
                };
                AddUrlQuickAccessEntry(sIndexPage, indexPageEntry);
            }

            // Initialize : sapbc://newtab
            // New Tab Page
            var NewTabPageNode = RuntimeServices.Nodes.NewTabPageNode;
            if (NewTabPageNode != null)
            {
                var navObjectNewTab = new NavigationContext(NewTabPageNode)
                {
                    PutToHistory = false,
                    NavigationMode = LsapiNavMode.asnCreateInPlace
                };

                icon = GetIconPath(NewTabPageNode.Url, TabType.TT_START_PAGE);
                UrlQuickAccessEntry newTabPageEntry = new UrlQuickAccessEntry(sNewTabPage, NewTabPageNode.DisplayName, icon, NewTabPageNode.Url, navObjectNewTab)
                {
                    Condition = () => RuntimeServices.Connections.ActiveConnection is NwbcConnection
                };
                AddUrlQuickAccessEntry(sNewTabPage, newTabPageEntry);
            }

            // New Fiori Tab Page
            var NewFioriPageNode = RuntimeServices.Nodes.NewFioriPageNode;
            if (NewFioriPageNode != null)
            {
                var navObjectNewTab = new NavigationContext(NewFioriPageNode)
                {
                    PutToHistory = false,
                    NavigationMode = LsapiNavMode.asnCreateInPlace
                };

                icon = GetIconPath(NewFioriPageNode.Url, TabType.TT_START_PAGE);
                // Uses the same key as the NWBC new-tab entry, so both land in one list and are
                // told apart by connection type.
                UrlQuickAccessEntry newTabPageEntry = new UrlQuickAccessEntry(sNewTabPage, NewFioriPageNode.DisplayName, icon, NewFioriPageNode.Url, navObjectNewTab)
                {
                    Condition = () => RuntimeServices.Connections.ActiveConnection is FioriConnection
                };
                AddUrlQuickAccessEntry(sNewTabPage, newTabPageEntry);
            }

            // Initialize : sapbc://history
            RoutedNwbcUiCommand historyCommand = NWBCCommands.OpenHistoryCommand;
            // Command-backed entries carry the command as their navigation object. The view
            // model's full type name serves as both the NodeUrl and the key for the icon setting.
            // This entry has no Condition, so it always matches.
            Type cmdHandlerTypeHistory = typeof(HistoryViewModel);
            icon = GetIconPath(cmdHandlerTypeHistory.FullName, TabType.TT_TOOL);
            UrlQuickAccessEntry historyEntry = new UrlQuickAccessEntry(sHistory,
                                                                       historyCommand.Text,
                                                                       icon,
                                                                       cmdHandlerTypeHistory.FullName,
                                                                       historyCommand);
            AddUrlQuickAccessEntry(sHistory, historyEntry);

            // Initialize : sapbc://edgeextensions
            RoutedNwbcUiCommand edgeExtensionsCommand = NWBCCommands.ManageEdgeExtensionsCommand;
            Type cmdHandlerTypeExtensions = typeof(ManageEdgeExtensionsViewModel);
            icon = GetIconPath(cmdHandlerTypeExtensions.FullName, TabType.TT_TOOL);
            UrlQuickAccessEntry edgeExtensionsEntry = new UrlQuickAccessEntry(sExtensions,
                                                                              edgeExtensionsCommand.Text,
                                                                              icon,
                                                                              cmdHandlerTypeExtensions.FullName,
                                                                              edgeExtensionsCommand)
            {
                Condition = () => NwbcConfiguration.Instance.GetEdgeSettingsValue<bool>(CfgEnums.useWebExtensions) && !(RuntimeServices.Connections.ActiveConnection is SapGuiConnection)
            };
            AddUrlQuickAccessEntry(sExtensions, edgeExtensionsEntry);

            // Initialize : sapbc://settings
            Type cmdHandlerTypeSettings = typeof(PersonalizePageViewModel);
            var title = Translation.Get(NwbcTextID.SH_CONFIG_PERSONALIZE_TAB);

            // The settings node is created from whatever connection is active during the build,
            // and it is captured in the entry until the next rebuild.
            MutableNode node = new MutableNode(RuntimeServices.Connections.ActiveConnection, title, "WPF:Settings_Dialog", cmdHandlerTypeSettings.FullName, CanvasAppType.None);
            NavigationContext navSettings = new NavigationContext(node)
            {
                NavigationMode = LsapiNavMode.asnCreateInPlace,
                PutToHistory = false
            };
            icon = GetIconPath(node.Url, TabType.TT_TOOL);
            UrlQuickAccessEntry settingsEntry = new UrlQuickAccessEntry(sSettings,
                                                                        title,
                                                                        icon,
                                                                        node.Url,
                                                                        navSettings);
            AddUrlQuickAccessEntry(sSettings, settingsEntry);

            // Initialize : sapbc://sqliteviewer
            RoutedNwbcUiCommand databaseSupportViewCommand = NWBCCommands.DatabaseSupportViewCommand;
            Type cmdHandlerTypeSqliteViewer = typeof(DatabaseSupportViewModel);
            icon = GetIconPath(cmdHandlerTypeSqliteViewer.FullName, TabType.TT_TOOL);
            UrlQuickAccessEntry sqliteViewerEntry = new UrlQuickAccessEntry(sSqliteViewer,
                                                                            databaseSupportViewCommand.Text,
                                                                            icon,
                                                                            cmdHandlerTypeSqliteViewer.FullName,
                                                                            databaseSupportViewCommand);
            // The SQLite viewer entry has no Condition and is registered for every connection
            // type.
            AddUrlQuickAccessEntry(sSqliteViewer, sqliteViewerEntry);
        }

        /// <summary>
        /// Skips an unset key or a null entry. Otherwise it creates the list the first time a key
        /// appears and appends to it, so duplicates are kept and earlier entries stay first.
        /// </summary>
        private static void AddUrlQuickAccessEntry(string key, UrlQuickAccessEntry accessEntry)
        {
            if (key.IsSet() && accessEntry != null)
            {
                lock (_urlQuickAccessEntries)
                {
                    if (!_urlQuickAccessEntries.ContainsKey(key))
                    {
                        _urlQuickAccessEntries[key] = new List<UrlQuickAccessEntry>();
                    }
                    _urlQuickAccessEntries[key].Add(accessEntry);
                }
            }
        }

        /// <summary>
        /// Reads a stored icon name keyed by the given string in the active connection's settings
        /// scope, defaulting to an empty string. An unset result falls back to the default icon for
        /// the tab type.
        /// </summary>
        private static string GetIconPath(string url, TabType tabType = TabType.TT_TOOL)
        {
            string iconName = Settings.INSTANCE.Fetch(url, "", RuntimeServices.Connections.ActiveConnectionSettingsScope);
            if (!iconName.IsSet())
            {
                iconName = CoreUiUtil.GetDefaultIconName(tabType);
            }

            return iconName;
        }
    }

    /// <summary>
    /// Encapsulates a single <see cref="UrlQuickAccess"/> link. It includes a condition that can be used to validate whether the invocation of this exact link triggers this action.
    /// A differentiation can be made based on the active connection type or any other app control flow.
    /// </summary>
    public class UrlQuickAccessEntry
    {
        public string QuickAccessKey { get; set; }
        public string Title { get; set; }
        public string IconPath { get; set; }
        public string NodeUrl { get; set; }

        /// <summary>
        /// Supports two different types of objects: RoutedNwbcUiCommand & NavigationContext.
        /// <para/>
        /// If a <see cref="RoutedNwbcUiCommand"/> is provided, the command is executed and it's url redirected accordingly.
        /// <para/>
        /// If a <see cref="NavigationContext"/> is provided, it will be navigated to like any regular URL.
        /// </summary>
        public object NavigationObject { get; set; }

        /// <summary>
        /// Can be used to determine whether this entry should be executed or not. By default the condition always evaluates to true.
        /// <para/>
        /// Use cases:
        /// <para/>
        /// E.g. change the invocation of this URL based on the app control flow or on the active connection type.
        /// </summary>
        public Func<bool> Condition { get; set; } = () => true;
        /// <summary>
        /// Leaves every property null except Condition, which still defaults to always true.
        /// </summary>
        public UrlQuickAccessEntry()
        {
        }

        /// <summary>
        /// Does not touch Condition. Callers set it through an object initializer, which runs after
        /// this constructor.
        /// </summary>
        public UrlQuickAccessEntry(string key, string title, string iconPath, string nodeUrl, object navigationObject)
        {
            QuickAccessKey = key;
            Title = title;
            IconPath = iconPath;
            NodeUrl = nodeUrl;
            NavigationObject = navigationObject;
        }
    }
}
