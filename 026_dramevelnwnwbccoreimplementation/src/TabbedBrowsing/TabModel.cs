/*
 * Holds the state of one browser tab: what it shows, its titles and icons, its pin state, the
 * backend system info and the links related to its node. Setting NavigationContext drives most of
 * the work. It derives the tab type, icon and workcenter node, then fills LinkCollections from a
 * background search, from the node's own links or from nothing. It then sets the title, raises
 * change events, writes the changes to the tab manager's ITab and refreshes the taskbar.
 * UpdateRuntime copies single properties into that ITab; between SuspendUpdate and ResumeUpdate
 * the writes collect in a private Tab and are sent once. A static dictionary, shared by all tabs,
 * caches each tab's canvas container.
 */
using System;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using System.Collections.ObjectModel;
using System.Collections.Generic;
using System.Linq;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.Sidepanel;
using dramevel.nw.nwbc.core.implementation.Taskbar;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.sapgui_com.api;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.httpruntime.services;
using dramevel.nw.nwbc.httpruntime.util;
using dramevel.nw.nwbc.httpruntime.navigation.core;
using HttpRuntimeConnection = dramevel.nw.nwbc.httpruntime.core.HttpConnection;
using NavigationNode = dramevel.nw.nwbc.httpruntime.navigation.core.NavigationNode;


using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing
{
    /// <summary>
    /// Model for a tab in browser area
    /// </summary>
    public partial class TabModel : DataModel, ISortIndex
    {
        #region Cache

        /// <summary>
        /// Static map shared by every tab; an entry stays, and keeps its container referenced,
        /// until RemoveCachedContainer takes it out.
        /// </summary>
        private static Dictionary<TabModel, MainCanvasContainer> _containersForTabs = new Dictionary<TabModel, MainCanvasContainer>();

        /// <summary>
        /// Returns null when the tab has no cached container, so callers must handle null.
        /// </summary>
        internal static MainCanvasContainer GetCachedContainer(TabModel tabModel)
        {
            if (TabModel._containersForTabs.ContainsKey(tabModel))
            {
                return TabModel._containersForTabs[tabModel];
            }
            return null;
        }

        /// <summary>
        /// Overwrites an existing entry instead of calling Add, because Dictionary.Add throws
        /// ArgumentException on a duplicate key; caching twice for the same tab therefore keeps
        /// only the newer container.
        /// </summary>
        internal static void CacheContainer(TabModel tabModel, MainCanvasContainer canvasContainer)
        {
            lock (TabModel._containersForTabs)
            {
                if (TabModel._containersForTabs.ContainsKey(tabModel))
                {
                    TabModel._containersForTabs[tabModel] = canvasContainer;
                    return;
                }
                TabModel._containersForTabs.Add(tabModel, canvasContainer);
            }
        }

        /// <summary>
        /// Does nothing when the tab has no entry.
        /// </summary>
        internal static void RemoveCachedContainer(TabModel tabModel)
        {
            if (TabModel._containersForTabs.ContainsKey(tabModel))
            {
                TabModel._containersForTabs.Remove(tabModel);
            }
        }

        #endregion Cache

        /// <summary>
        /// Attached bool flag that can be set on any DependencyObject; it is registered without
        /// metadata, so GetIsNavigatedNode returns false where it was never set.
        /// </summary>
        public static readonly DependencyProperty IsNavigatedNodeProperty = DependencyProperty.RegisterAttached("IsNavigatedNode", typeof(bool), typeof(TabModel));
        public static bool GetIsNavigatedNode(DependencyObject depObj)
        {
            return (bool)depObj.GetValue(IsNavigatedNodeProperty);
        }

        public static void SetIsNavigatedNode(DependencyObject depObj, bool isNavigated)
        {
            depObj.SetValue(IsNavigatedNodeProperty, isNavigated);
        }

        /// <summary>
        /// Starts with a context around Nodes.EMPTY instead of null; UpdateRuntime skips writing
        /// node data while the node is still Nodes.EMPTY.
        /// </summary>
        private NavigationContext _navigationContext = new NavigationContext(Nodes.EMPTY);
        private string _tabId = String.Empty;
        private string _customTitle = "";
        private string _title;
        /// <summary>
        /// A new tab counts as busy until someone sets IsBusyOrLoading to false.
        /// </summary>
        private bool _isBusyOrLoading = true;
        private TabType _tabType = TabType.Undefined;
        private bool _pinned = false;
        private int _sortIndex = 0;
        /// <summary>
        /// While _suspendUpdate is true, UpdateRuntime writes into _suspendTab instead of the tab
        /// manager's tab and does not send anything; ResumeUpdate sends the buffer.
        /// </summary>
        private bool _suspendUpdate;
        private ITab _suspendTab;
        private bool _isCustomTitle;
        private bool _isTitleInEditMode = false;
        private bool _showSystemInfoOnTabs = false;
        private bool _isDisposing = false;
        private bool _keepAlive = false;
        private WindowId _windowId;
        private SessionId _sessionId;
        private Brush _iconBrush;
        private BitmapSource _iconSourceFromBrush;
        private readonly ObservableCollection<NavigateTreeViewItemViewModel> _linkCollections = new ObservableCollection<NavigateTreeViewItemViewModel>();
        /// <summary>
        /// Nodes from the workcenter root down to the current node, root first; GetWorkcenterNode
        /// rebuilds it and ExpandTreeDownAndSelect walks it.
        /// </summary>
        private readonly List<Node> _pathFromRoot = new List<Node>();
        /// <summary>
        /// When set, WcNode returns this node instead of computing the root from the current node;
        /// the NavigationContext setter and ModifyWcNode overwrite it.
        /// </summary>
        private Node _wcNode = null;
        /// <summary>
        /// Task of the most recent associated-links search; a newer navigation marks it interrupted
        /// before starting its own search.
        /// </summary>
        private TaskState _lastBackgroundStateForLinkCollectionsService = null;
        private TaskState _lastBackgroundStateForSearchService = null;
        private TabState _tabState;
        private bool _sidePanelCollapsedByUser;
        private bool _isInDragDropState;
        private SystemInfoData _systemInfo;
        private bool _isSncEnabled;
        private SidePanelVisualState _sidePanelState = SidePanelVisualState.Closed;
        private GridLength _sidepanelWidth = new System.Windows.GridLength(0);
        private GridLength _mainCanvasWidth = new System.Windows.GridLength(0);

        /// <summary>
        /// Constructor
        /// </summary>
        public TabModel()
        {
            _suspendTab = null;
            _suspendUpdate = false;
            // Each tab gets a fresh GUID. The field is set directly, so no change event or runtime
            // update fires during construction.
            _tabId = Guid.NewGuid().ToString();
        }

        /// <summary>
        /// The custom title. This can be a custom title added by the user or if IsCustomTitle is
        /// false it will return the application title. 
        /// </summary>
		public string CustomTitle
		{
			// With custom mode off this returns Title, which in that case is the original title
			// (with the system info prefix when that is shown). The edit field bound to it
			// therefore starts from the visible text.
			get
			{
				// title may be used also for the name of the application the tab is currently showing so just return the title if we are not in custom title mode
				return IsCustomTitle ?  _customTitle : Title;
			}
			set
			{
                // Compares against the stored field, not the getter, and raises only the
                // CustomTitle event; the value reaches the tab manager only when IsTitleInEditMode
                // is switched off on a pinned tab.
                if (value != _customTitle)
				{
					_customTitle = value;
					SendPropertyChanged("CustomTitle");
				}
			}
		}

        /// <summary>
        /// Flag if the title is custom
        /// </summary>
        public bool IsCustomTitle
        {
            get
            {
                return _isCustomTitle;
            }

            set
            {
                // Title is raised as well because the Title getter returns the custom text only
                // while this flag is set.
                if (value != _isCustomTitle)
                {
                    _isCustomTitle = value;
                    SendPropertyChanged("IsCustomTitle");
                    SendPropertyChanged("Title");
                }
            }
        }

        /// <summary>
        /// Flag if title is being edited
        /// </summary>
        public bool IsTitleInEditMode
        {
          get { return _isTitleInEditMode; }
          // Entering edit mode always turns custom mode on. Leaving it on a pinned tab whose text
          // differs from the original title writes the custom title to the runtime and refreshes
          // the taskbar; unpinned tabs are not written here. The change event is raised even when
          // the value did not change.
          set
          {
            _isTitleInEditMode = value;
            if (value)
            {
                IsCustomTitle = true;
            }

            // Example: the tab is pinned, the original title is "Orders" and the user clears the
            // text. "" differs from "Orders", so CustomTitle becomes "Orders", custom mode goes
            // off, and UpdateRuntime then writes IsCustomTitle false with an empty custom title.
            if (IsPinned && !value && IsCustomTitle && CustomTitle != GetAppropriateOriginalTitle())
            {
                if (string.IsNullOrEmpty(CustomTitle))
                {
                    CustomTitle = GetAppropriateOriginalTitle();
                    IsCustomTitle = false;
                }
                UpdateRuntime("CustomTitle", true);
                Log.Verbose("Call Update Taskbar from TabModel.Title.Set");
                NwbcTaskbar.Instance.Update(this);
            }
            SendPropertyChanged("IsTitleInEditMode");
          }
        }

        /// <summary>
        /// Flag if tab title should display system info
        /// </summary>
        internal bool ShowSystemInfoOnTabs
        {
            get
            {
                return _showSystemInfoOnTabs;
            }
            // Title is raised because GetAppropriateOriginalTitle adds or drops the system info
            // prefix according to this flag.
            set
            {
                if (_showSystemInfoOnTabs != value)
                {
                    _showSystemInfoOnTabs = value;

                    SendPropertyChanged("Title");
                    SendPropertyChanged("ShowSystemInfoOnTabs");
                }

            }
        }

        /// <summary>
        /// Builds one of several system info texts from SystemInfo. It returns null when SystemInfo
        /// is null, and an empty string for a type no case handles. Parts that are not set are left
        /// out together with their separators.
        /// </summary>
        internal string GetSystemInfoString(HttpRuntimeUtil.SystemInfoString sysInfoType)
        {
            string resultString = string.Empty;
            if (SystemInfo != null)
            {
                // A language set on the navigation context's RFC destination takes precedence over
                // the language in SystemInfo.
                string language = (NavigationContext.RfcDestinationDetails != null && NavigationContext.RfcDestinationDetails.Language.IsSet()) ? NavigationContext.RfcDestinationDetails.Language : SystemInfo.Language;
                switch (sysInfoType)
                {
                    case HttpRuntimeUtil.SystemInfoString.SYSTEM_ID:
                        resultString = SystemInfo.SystemId;
                        break;

                    case HttpRuntimeUtil.SystemInfoString.CLIENT:
                        resultString = SystemInfo.Client;
                        break;

                    case HttpRuntimeUtil.SystemInfoString.USER:
                        resultString = SystemInfo.User;
                        break;

                    case HttpRuntimeUtil.SystemInfoString.LANGU:
                        resultString = language;
                        break;

                    // Example: with SystemId "ABC", Client "100" and no SessionNr the result is
                    // "ABC/100"; with SessionNr "2" it is "ABC (2) 100". When no client is set,
                    // only "ABC" is returned.
                    case HttpRuntimeUtil.SystemInfoString.SYSID_CLIENT:
                        resultString = SystemInfo.SystemId;
                        if (SystemInfo.Client.IsSet())
                        {
                            resultString += (SystemInfo.SessionNr.IsNotSet() ? "/" : " (" + SystemInfo.SessionNr + ") ") + SystemInfo.Client;
                        }
                        break;

                    case HttpRuntimeUtil.SystemInfoString.USER_LANGU:
                        resultString = SystemInfo.User;
                        if (SystemInfo.Language.IsSet())
                        {
                            resultString += " [" + language + "]";
                        }
                        break;

                    // Same start as SYSID_CLIENT, then " | user" and " [language]". Example:
                    // "ABC/100 | user1 [EN]".
                    case HttpRuntimeUtil.SystemInfoString.SYSID_CLIENT_USER_LANGU_1: //for Optical taskbar
                        resultString = SystemInfo.SystemId;
                        if (SystemInfo.Client.IsSet())
                        {
                            resultString += (SystemInfo.SessionNr.IsNotSet() ? "/" : " (" + SystemInfo.SessionNr + ") ") + SystemInfo.Client;
                        }
                        // The user separator is added only when something already precedes it, so
                        // the text never starts with " | ".
                        if (SystemInfo.User.IsSet() && resultString.IsSet())
                        {
                            resultString += " | " + SystemInfo.User;
                        }
			            if (SystemInfo.Language.IsSet())
                        {
                            resultString += " [" + language + "]";
                        }
                        break;

					case HttpRuntimeUtil.SystemInfoString.SYSID_CLIENT_USER_LANGU_2: //for debug banner
						// Example how the user name, language and system id will be shown: user_1 [EN] | myServerId [100]
						resultString = SystemInfo.User;
						if (SystemInfo.Language.IsSet())
						{
							resultString += " [" + language + "]";
						}
						// The separator appears only when there is a user on its left and a system
						// id on its right; the system id and the bracketed client are appended
						// after it.
						if (SystemInfo.User.IsSet() && SystemInfo.SystemId.IsSet())
						{
							resultString += " | ";
						}
						resultString += SystemInfo.SystemId;
						if (SystemInfo.Client.IsSet())
						{
							resultString += " [" + SystemInfo.Client + "]";
						}
						break;
                }
                return resultString;
            }
            // null, as opposed to an empty string, tells callers that no system info has been
            // loaded yet.
            return null;
        }

        /// <summary>
        /// The original title.
        /// </summary>
        public string OriginalTitle { get { return (!_title.IsSet()) ? ((_navigationContext == null) ? "" : _navigationContext.Node.DisplayName) : _title; } }

        /// <summary>
        /// Prefixes the original title with the SYSID_CLIENT text and a space, but only while
        /// system info display is on and SystemInfo is loaded. Example: "ABC/100 Orders".
        /// </summary>
        internal string GetAppropriateOriginalTitle()
        {
            if (ShowSystemInfoOnTabs)
            {
                if (SystemInfo != null)
                {
                    return GetSystemInfoString(HttpRuntimeUtil.SystemInfoString.SYSID_CLIENT) + " " + OriginalTitle;
                }
            }

            return OriginalTitle;
        }

        /// <summary>
        /// The title of the application. This value is modified automatically by the Applications when loading.
        /// </summary>
        public string Title
        {
            // The custom text is shown only when the tab is both pinned and in custom mode; an
            // unpinned tab with custom mode on still shows the original title, while its
            // CustomTitle returns the custom text.
            get
            {
                if (IsCustomTitle && IsPinned)
                {
                    return _customTitle;
                }
                return GetAppropriateOriginalTitle();
            }
            // Stores the raw application title and compares it with _title, not with the getter.
            // Pinned tabs are not written to the runtime here; unpinned ones are written with
            // persist false. The taskbar is refreshed on every change.
            set
            {
                if (value != _title)
                {
                    _title = value;
                    // Keeps _customTitle equal to the original title while custom mode is off, so
                    // switching custom mode on starts from the current application title.
                    if (!IsCustomTitle)
                    {
                        CustomTitle = OriginalTitle;
                    }
                    SendPropertyChanged("Title");
                    if (!IsPinned)
                    {
                        UpdateRuntime("Title", false);
                    }
                    Log.Verbose("Call Update Taskbar from TabModel.Title.Set");
                    NwbcTaskbar.Instance.Update(this);
                }
            }
        }

        /// <summary>
        /// Flag if the application is currently loading.
        /// </summary>
        public bool IsBusyOrLoading
        {
            get
            {
                return _isBusyOrLoading;
            }

            set
            {
                if (value != _isBusyOrLoading)
                {
                    _isBusyOrLoading = value;
                    SendPropertyChanged("IsBusyOrLoading");
                }
            }
        }

        public bool IsDisposing
        {
            get
            {
                return _isDisposing;
            }
            set
            {
                if (value != _isDisposing)
                {
                    _isDisposing = value;
                    SendPropertyChanged("IsDisposing");
                }
            }
        }

        public bool KeepAlive
        {
            get
            {
                return _keepAlive;
            }

            // Any change of KeepAlive, including back to false, also sets IsDisposing to true.
            set
            {
                if (value != _keepAlive)
                {
                    _keepAlive = value;
                    IsDisposing = true;
                }
            }
        }

        /// <summary>
        /// The sort index.
        /// </summary>
        public int SortIndex
        {
            get
            {
                return _sortIndex;
            }

            // A change raises only a change event; this setter does not call UpdateRuntime.
            set
            {
                if (value != _sortIndex)
                {
                    _sortIndex = value;
                    SendPropertyChanged("SortIndex");
                }
            }
        }

        /// <summary>
        /// The window id of the tab.
        /// </summary>
        public WindowId WindowId
        {
            get
            {
                return _windowId;
            }

            set
            {
                if (value != _windowId)
                {
                    _windowId = value;
                    SendPropertyChanged("WindowId");
                }
            }
        }

        /// <summary>
        /// The session id of the tab.
        /// </summary>
        public SessionId SessionId
        {
            get
            {
                return _sessionId;
            }

            set
            {
                if (value != _sessionId)
                {
                    _sessionId = value;
                    SendPropertyChanged("SessionId");
                }
            }
        }

        /// <summary>The session that runs in the tab's canvas container (null while the tab has none).</summary>
        public dramevel.nw.nwbc.uiutil.api.Session Session => this.FetchCanvasContainer()?.SessionInfo?.Session;

        /// <summary>
        /// The unique ID of this tab model.
        /// </summary>
        public string Id
        {
            get
            {
                return _tabId;
            }

            // UpdateRuntime looks up the runtime tab by the new Id, so the change is written only
            // if a tab with that Id is already known, or while updates are suspended.
            set
            {
                if (value != _tabId)
                {
                    _tabId = value;
                    SendPropertyChanged("Id");
                    UpdateRuntime("Id", true);
                }
            }
        }

        public BitmapSource IconSource { get; set; }

        public Brush IconBrush
        {
            get { return _iconBrush; }
            // Clears the cached taskbar bitmap so TaskbarIconSource builds it again from the new
            // brush.
            set
            {
                if (value != _iconBrush)
                {
                    _iconBrush = value;
                    _iconSourceFromBrush = null;
                }
            }
        }

        public int OpticalZoom
        {
            get; internal set;
        }

        public string IconKey { get; set; }

        /// <summary>
        /// An explicit IconSource wins. Otherwise, under the Graphite theme (set directly or as the
        /// base of a custom theme), a bitmap is made from the IconKey font symbol; under other
        /// themes it is made from IconBrush at 16x16. The result is cached in _iconSourceFromBrush
        /// for both kinds of theme and is rebuilt only after IconBrush is assigned again.
        /// </summary>
        public BitmapSource TaskbarIconSource
        {
            get
            {
                if (null != IconSource)
                {
                    return IconSource;
                }

                if (ThemeManager.CurrentInstance.CurrentTheme.ThemeId.Equals(NwbcThemeID.Graphite) ||
                    (ThemeManager.CurrentInstance.IsCustomThemeTheCurrentTheme && !(null == ThemeManager.CurrentInstance.CustomTheme.BaseTheme) && ThemeManager.CurrentInstance.CustomTheme.BaseTheme.ThemeId.Equals(NwbcThemeID.Graphite)))
                {
                    if ((null == _iconSourceFromBrush) &&
                            null != IconKey)
                    {
                        _iconSourceFromBrush = ThemeManager.GetBitmapSourceForFontSymbolTaskbar(IconKey);
                    }
                }
                else if ((null == _iconSourceFromBrush) && null != IconBrush)
                {
                    _iconSourceFromBrush = ThemeManager.GetBitmapSourceForIcon(IconBrush, 16, 16, false);
                }

                return _iconSourceFromBrush;
            }
        }

        internal bool AppClosed { get; set; }

        /// <summary>
        /// Gets the workcenter node of this tab. Can be null if tab is not navigated yet (e.g. SAPLogon tab).
        /// </summary>
        internal Node WcNode
        {
            // Computing the root without an override also rebuilds _pathFromRoot as a side effect.
            get
            {
                // This is the in session navigation mechanism, the node will notified about the new selected node
                if (null != _wcNode)
                {
                    return _wcNode;
                }
                else 
                {
                    return GetWorkcenterNode(_navigationContext.Node);
                }
            }
        }

        // for include side menu only
        internal void ModifyWcNode(Node node)
        {
            // Replaces the workcenter override without touching _pathFromRoot; the next
            // NavigationContext assignment overwrites it again.
            _wcNode = node;
        }

        /// <summary>
        /// Follows Parent links up to the root and returns that root. Along the way it rebuilds
        /// _pathFromRoot root first. Example: C has parent B and B has parent A, so it returns A
        /// and the path is [A, B, C]. A null node returns null and leaves the path empty.
        /// </summary>
        private Node GetWorkcenterNode(Node node)
        {
            Node parentNode = node;
            Node WCNode = node;
            _pathFromRoot.Clear();

            if (null == node)
            {
                return null;
            }

            _pathFromRoot.Add(node);
            while (parentNode != null)
            {
                WCNode = parentNode;
                parentNode = parentNode.Parent;
                if (parentNode != null)
                {
                    _pathFromRoot.Insert(0, parentNode);
                }
            }

            return WCNode;
        }

        /// <summary>
        /// Opens the tree along _pathFromRoot, so GetWorkcenterNode must have run for the current
        /// node first. treeItems must be the level directly below the workcenter root, because the
        /// root itself is skipped. It returns the item it selected, or null when the path has one
        /// node or a level has no match.
        /// </summary>
        internal TreeViewItemViewModel ExpandTreeDownAndSelect(ObservableCollection<TreeViewItemViewModel> treeItems)
        {
            ObservableCollection<TreeViewItemViewModel> innerTreeItems = treeItems;

            // Example: path [A, B, C] gives depth 2 at A, which is skipped; depth 1 at B, which is
            // expanded and supplies the next level; depth 0 at C, which is selected.
            int currentDepth = _pathFromRoot.Count - 1;
            TreeViewItemViewModel theFinalSelectedTreeItem = null;
            foreach (Node node in _pathFromRoot)
            {
                TreeViewItemViewModel tviTemp;
                if (currentDepth < _pathFromRoot.Count - 1)
                {
                    innerTreeItems = ExpandTreeViewItemModel(node, innerTreeItems, currentDepth == 0 ? true : false, out tviTemp);
                    if (tviTemp != null)
                    {
                        theFinalSelectedTreeItem = tviTemp;
                    }
                }

                currentDepth--;
            }

            return theFinalSelectedTreeItem;
        }
        /// <summary>
        /// Searches one level for the NaviTreeViewModel whose NavNode equals node. When selecting,
        /// it marks the item selected and highlighted and returns null. Otherwise it expands the
        /// item and returns its children for the next level. With no match, or when treeItems is
        /// null, it returns null and every deeper level fails too.
        /// </summary>
        private static ObservableCollection<TreeViewItemViewModel> ExpandTreeViewItemModel(Node node, IEnumerable<TreeViewItemViewModel> treeItems, bool select, out TreeViewItemViewModel selectedItem)
        {
            if (treeItems != null)
            {
                foreach (TreeViewItemViewModel tvi in treeItems)
                {
                    if ((tvi is NaviTreeViewModel) && ((NaviTreeViewModel)tvi).NavNode.Equals(node))
                    {
                        if (select)
                        {
                            tvi.IsSelected = true;
                            tvi.IsHighlighted = true;
                            selectedItem = tvi;
                            return null;
                        }
                        else
                        {
                            tvi.IsExpanded = true;
                            selectedItem = null;
                            // The children collection must really be an ObservableCollection, or
                            // this explicit cast throws InvalidCastException.
                            return (ObservableCollection<TreeViewItemViewModel>)tvi.Children;
                        }
                    }
                }
            }
            selectedItem = null;
            return null;
        }

        /// <summary>
        /// The current navigation context. Contain the node descriptor and other navigation information.
        /// </summary>
        public NavigationContext NavigationContext
        {
            get
            {
                return _navigationContext;
            }

            set
            {
                // Assigning an equal context skips every side effect below.
                if (_navigationContext != value)
                {
                    _navigationContext = value;
                    // A null context skips everything that is derived from the node, but still
                    // raises the change events, writes to the runtime and refreshes the taskbar.
                    if (_navigationContext != null)
                    {
                        // The tab type changes only when the node maps to one; otherwise the
                        // previous type stays.
                        Nullable<TabType> type = _navigationContext.Node.ToTabType();
                        if (type != null)
                        {
                            TabType = (TabType)type;
                        }

                        SetIcon();

                        // Replaces any override set through ModifyWcNode with the root of the new
                        // node and rebuilds _pathFromRoot.
                        _wcNode = GetWorkcenterNode(_navigationContext.Node);

                        HttpRuntimeConnection httpConn = _navigationContext.Node.Connection as HttpRuntimeConnection;
						// Links come from one of three sources. A backend search runs when the
						// node's HTTP connection reports a non-empty system id and the tab is not
						// a favorite. Otherwise the node's own Links are used. Failing both, the
						// list is cleared, except that an ObnNode keeps links it already has.
						if (httpConn != null && httpConn.GetSysParamValue(SystemInfoParamT.SYSTEM_ID) != null && !httpConn.GetSysParamValue(SystemInfoParamT.SYSTEM_ID).Equals(string.Empty) && 
							TabType != TabType.FavoritesShortcut && TabType != TabType.Favorites)  //not for synthetic node
                        {
                            Node node = _navigationContext.Node;
                            // The search key depends on the node kind: navigation nodes and
                            // mutable navigation nodes by Id, ABAP transaction nodes by
                            // transaction code, any other node by URL.
                            SearchParams query = new SearchParams
                            {
                                Connection = httpConn,
                                Service = httpConn != null ? httpConn.GetSysParamValue(SystemInfoParamT.SYSTEM_ID) : null
                            };

                            if (node is NavigationNode)
                            {
                                query.NodeId = node.Id;
                            }
                            else if (node is AbapTransactionNode)
                            {
                                query.Transaction = (node as AbapTransactionNode).TransactionCode;
                            }
                            else if (node is MutableNode && (node as MutableNode).IsNavigationNode)
                            {
                                query.NodeId = node.Id;
                            }
                            else
                            {
                                query.Url = node.Url;
                            }

                            // The earlier task checks this flag in its background body before it
                            // calls the web service.
                            if (_lastBackgroundStateForLinkCollectionsService != null)
                            {
                                _lastBackgroundStateForLinkCollectionsService.IsInterupted = true;
                            }
                            // Asynchron in the background
                            TaskState taskState = Async_BackgroundWebserviceSearchForAssociatedApps(query.Service.FetchThread(), query);
                            // Only a started task is remembered, so a null result leaves the
                            // previous task as the one to interrupt next time.
                            if (taskState != null)
                            {
                                _lastBackgroundStateForLinkCollectionsService = taskState;
                            }
                        }
                        else if (_navigationContext.Node.Links != null && _navigationContext.Node.Links.Count > 0)
                        {
                            // The readonly collection is cleared and filled in place, so bound
                            // views keep the same instance.
                            _linkCollections.Clear();
                            foreach (var link in _navigationContext.Node.Links)
                            {
                                LinkCollections.Add(new LinkTreeViewModel(link));
                            }
                        }
                        else if (!(NavigationContext.Node is ObnNode) || _linkCollections.Count <= 0)
                        {
                            // Example: a new node with no links clears the list, but an ObnNode
                            // with no links of its own keeps the links it already has.
                            _linkCollections.Clear();
                        }

                        // Goes through the Title setter, which does nothing more when the
                        // canonical title equals the stored one.
                        string titleName = CanvasContainerBase.CanonicalizeTabTitle(_navigationContext.Node.DisplayName, _navigationContext.Node.Id);
                        Title = titleName;
                    }
                    
                    // All bound properties are announced at once, and the new node is written to
                    // the runtime with persist true.
                    this.NotifyDataboundUi();
                    this.UpdateRuntime("NavigationContext", true);
                    Log.Verbose("Call Update Taskbar from TabModel.NavigationContext.Set");
                    NwbcTaskbar.Instance.Update(this);
                }
            }
        }

        /// <summary>
        /// Runs AssociatedWebservice.GetAssociated on the given background thread. When the task
        /// finishes, it reads the result and rebuilds LinkCollections on the UI thread as a tree.
        /// Nodes whose parent is not among the results become top-level links, and the rest hang
        /// below their parents.
        /// </summary>
        private TaskState Async_BackgroundWebserviceSearchForAssociatedApps(StaThread backgroundThread, SearchParams query)
        {
            TaskState backgroundState = backgroundThread.BeginRun(new TaskWithFutureResult((TaskState abapServiceInnerState, object[] args) => 
            {
                //Entering here within the background thread
                Log.Verbose("Starting search for: ", query);

                // Throwing here lets the catch around Result in Finished detect the interruption
                // and skip the update.
                if (abapServiceInnerState.IsInterupted)
                {
                    throw new TaskInterruptedException();
                }

                return AssociatedWebservice.GetAssociated(query);

            }), 10, "Delay WS to prevent DDOS");

            backgroundState.Finished += delegate
            {
                List<Node> links;
                Log.Verbose("Finished Associated Links search for: ", query.GenerateKey());

                try
                {
                    // Only TaskInterruptedException is handled here; any other failure raised by
                    // Result leaves this handler.
                    links = (List<Node>)backgroundState.Result;
                    Log.Verbose("Found associated links (caller thread): ", links.Count);
                }
                catch (TaskInterruptedException e)
                {
                    DebugUtil.PreventCompilerWarningForUnusedObject(e);
                    Log.Verbose("Search for associated apps was interrupted.");
                    return;
                }

                // The bound ObservableCollection is changed on the UI thread, where its views
                // live.
                UI.Thread.BeginRun(new Task((TaskState state, object[] args) =>
                {
                    //Entering here within the UI thread

                    if (!(NavigationContext.Node is ObnNode) || links.Count != 0 || _linkCollections.Count <= 0) {
                        // The check uses the navigation context at the moment the search finishes.
                        // An ObnNode keeps its existing links only when the search found none; in
                        // every other case the list is cleared before the new links are added.
                        _linkCollections.Clear();
                    }
                    {
                        if (links.Count > 0)
                        {
                            foreach (Node node in links)
                            {
                                // Example: results [A, B with parent A, C with parent B] make A
                                // the only root, with B below A and C below B, all under one
                                // LinkTreeViewModel.
                                if (GetParentLinkNode(node, links) == null)
                                {
                                    Link link = new Link(node.Id, node.DisplayName, node.Url, node.CanvAppType, node, null);

                                    List<Node> children = GetChildrenLinks(node, links);
                                    CreateChildrenRecursive(links, children, link);
                                    LinkCollections.Add(new LinkTreeViewModel(link));
                                }

                            }
                        }
                    }
                }));
            };            

            return backgroundState;
        }

        /// <summary>
        /// Depth first: each child becomes a Link under parentLink, and its own children are found
        /// by scanning the full result list again.
        /// </summary>
        private void CreateChildrenRecursive(IEnumerable<Node> links, IEnumerable<Node> children, Link parentLink)
        {
            foreach (Node innerNode in children)
            {
                Link link = new Link(innerNode.Id, innerNode.DisplayName, innerNode.Url, innerNode.CanvAppType, innerNode, parentLink);
                parentLink.Children.Add(link);

                List<Node> innerChildren = GetChildrenLinks(innerNode, links);
                CreateChildrenRecursive(links, innerChildren, link);
            }
        }

        /// <summary>
        /// Returns the first node in the list that is node's Parent (compared with ==), or null
        /// when the parent is not among them.
        /// </summary>
        private static Node GetParentLinkNode(Node node, IEnumerable<Node> nodes)
        {
            foreach (var n in nodes)
            {
                if (node.Parent == n)
                {
                    return n;
                }
            }
            return null;
        }

        /// <summary>
        /// Returns a new list that is empty when nothing has node as its parent, which ends the
        /// recursion in CreateChildrenRecursive.
        /// </summary>
        private List<Node> GetChildrenLinks(Node node, IEnumerable<Node> nodes)
        {
            List<Node> children = new List<Node>();            
            foreach (Node n in nodes)
            {
                if (n.Parent == node)
                {
                    children.Add(n);
                }
            }
            return children;
        }

        /// <summary>
        /// Adds icons to the current node's IconUris. First comes a stored default icon that is
        /// looked up by the node's URL in the settings scope. Then comes the old default icon name
        /// from CoreUiUtil, added only when its URI is not already there.
        /// </summary>
        private void SetIcon()
        {
            var currUrl = _navigationContext.Node.Url;
            // The theme parameter is removed and the URL lowercased, so the same page under
            // another theme or letter case finds the same stored setting; an unset URL is passed
            // through unchanged.
            var currUrlWithOutTheme = currUrl.IsSet() ? UiUtil.RemovePattern(currUrl, "&sap-theme=").ToLower() : currUrl;
            string scope = HttpRuntimeUtil.GetSettingsScope();

            var result = App.SETTINGS.Fetch(currUrlWithOutTheme, "", scope);
            var iconisaddedAsnormaiconuri = _navigationContext.Node.IconUris.ContainsIconUrisThisUrl(NodeIconType.DefaultIconUri, result);
            //To ensure that the default user icons precedes the default static icons
            if (result.IsSet()
            && HttpRuntimeUtil.TryToGetCorrespondingIconKeyLocally(ref result)
            && !iconisaddedAsnormaiconuri)
            {
                // Added only when a stored value exists, resolves to a local icon key (the ref
                // call may rewrite result) and is not already the default icon URI.
                _navigationContext.Node.IconUris.AddOrReplaceIconUri(new NodeIconUri(result, NodeIconType.DefaultIconUri));
            }

			// The old default icon goes under its own type, so the stored default icon above comes
			// before it.
			string oldDefaultIconName = CoreUiUtil.GetDefaultIconName(this);
            /*default icon*/
            if (oldDefaultIconName.IsSet() &&
                !_navigationContext.Node.IconUris.ContainsIconUrisThisUrl(NodeIconType.OldDefaultUri, oldDefaultIconName))
            {
                _navigationContext.Node.IconUris.Add(
					NodeIconType.OldDefaultUri,
					new NodeIconUri(oldDefaultIconName, NodeIconType.OldDefaultUri));
            }

        }

        /// <summary>
        /// Flag if this model is a workcenter tab.
        /// </summary>
        public bool IsWorkcenterTab
        {
            get
            {
                if (_navigationContext == null)
                {
                    return false;
                }

                if (_navigationContext.Node.IsSystemFavorite)
                {
                    return false;
                }

                // Only a root node that is neither a system favorite nor synthetic counts as a
                // workcenter tab.
                return _navigationContext.Node.Parent == null && !_navigationContext.Node.IsSyntheticNode();
            }
        }

        internal TabState TabState
        {
            get
            {
                return _tabState;
            }

            set
            {
                if (value != _tabState)
                {
                    _tabState = value;
                    SendPropertyChanged("TabState");
                }
            }
        }

        /// <summary>
        /// The name of the icon. The name is resolved against the active theme.
        /// </summary>
        public string IconName
        {
            // Taken from the node's best valid icon URI; null when there is none or it has no Uri.
            get
            {
                NodeIconUri bestValidIconUri = _navigationContext.Node.IconUris.BestValidIconUri;
                if (bestValidIconUri != null && bestValidIconUri.Uri != null)
                {
                    return bestValidIconUri.IconName;
                }
                return null;
            }
        }

        ///<summary>
        /// The path of the icon. Path has the highest priority. If set the name is not used.
        /// </summary>
        public string IconPath
        {
            get
            {
                NodeIconUri best20IconUri = _navigationContext.Node.IconUris.BestValidIconUri;
                if (best20IconUri != null && best20IconUri.Uri != null)
                {
                    return best20IconUri.Uri.ToString();
                }
                return null;
            }
            // Sets the user icon of the current node. Empty values are ignored, and so is a value
            // when the node used for navigation has no absolute URL.
            set
            {
                NodeIconUri iconUri = NavigationContext.Node.IconUris.GetIconUriByType(NodeIconType.UserIconUri);
                string currentIconSource = iconUri?.Uri?.ToString();

                if (value.IsSet())
                {
                    var node = NavigationContext.Node.GetNodeForNavigation();

                    if (node != null && node.Url.IsSet() && Uri.IsWellFormedUriString(node.Url, UriKind.Absolute))
                    {
                        var uri = new Uri(node.Url);

                        var redirectUri = uri.Scheme + "://" + uri.Host + ":" + uri.Port;
                        var pathForIcon = Uri.IsWellFormedUriString(value, UriKind.Absolute) || value.Contains("pack://") ?
                            value :
                            redirectUri + value;

                        var iconUri2 = new NodeIconUri(pathForIcon, NodeIconType.UserIconUri);

                        // Setting the same resolved path again does nothing.
                        if (iconUri2.Uri.ToString() != currentIconSource)
                        {
                            if (!NavigationContext.Node.IconUris.ContainsKey(NodeIconType.UserIconUri))
                            {
                                NavigationContext.Node.IconUris.Add(NodeIconType.UserIconUri, iconUri2);
                            }
                            else
                            {
                                NavigationContext.Node.IconUris[NodeIconType.UserIconUri] = iconUri2;
                            }

                            // Clearing the brush also drops the cached taskbar bitmap, so the
                            // taskbar icon is built again on the next read.
                            IconBrush = null;
                            IconSource = null;
                            UpdateRuntime("IconPath", true);
                            SendPropertyChanged("IconPath");
                        }
                    }

                }
            }
        }

        /// <summary>
        /// The type of this model.
        /// </summary>
        public TabType TabType
        {
            get
            {
                return _tabType;
            }

            set
            {
                if (value != _tabType)
                {
                    var oldValue = _tabType;
                    _tabType = value;
                    // The event carries the old and the new type. IconPath is raised too, so
                    // bindings read the icon again after a type change.
                    SendPropertyChanged(new ChangedPropertyEventArgs("TabType", oldValue, value));
                    SendPropertyChanged("IconPath");
                    UpdateRuntime("TabType", true);
                }
            }
        }

        /// <summary>
        /// Flag if tab is pinned
        /// </summary>
        public bool IsPinned
        {
            get
            {
                return _pinned;
            }
            set
            {
                if (value != _pinned)
                {
                    _pinned = value;
                    SendPropertyChanged("IsPinned");
                    // Title is raised because the Title getter shows the custom text only on
                    // pinned tabs.
                    SendPropertyChanged("Title");
                    UpdateRuntime("IsPinned", true);
                }
            }
        }

        /// <summary>
        /// These four properties store side panel and layout state for the tab without raising
        /// change events.
        /// </summary>
        internal bool SidePanelCollapsedByUser {
                    get { return _sidePanelCollapsedByUser; }
                    set { _sidePanelCollapsedByUser = value; }
                }

        internal SidePanelVisualState SidePanelState
        {
            get { return _sidePanelState; }
            set { _sidePanelState = value; }
        }

        internal GridLength MainCanvasWidth
        {
            get { return _mainCanvasWidth; }
            set { _mainCanvasWidth = value; }
        }

        internal GridLength SidepanelWidth
        {
            get { return _sidepanelWidth; }
            set { _sidepanelWidth = value; }
        }

        /// <summary>
        /// Gets the link collections.
        /// The value is set by the application on creation time or refresh if available in the node model.
        /// </summary>
        public ObservableCollection<NavigateTreeViewItemViewModel> LinkCollections
        {
            // Always the same instance; the navigation and search code replace its contents in
            // place.
            get { return _linkCollections; }
        }

        internal bool IsInDragDropState
        {
            get { return _isInDragDropState; }
            set { _isInDragDropState = value; }
        }

        /// <summary>
        /// The OSystemInfoData of the connection that is set while loading the tab.
        /// </summary>
        public SystemInfoData SystemInfo
        {
            get
            {
                return _systemInfo;
            }
            set
            {
                if (value != _systemInfo)
                {
                    var oldValue = _systemInfo;
                    // A null value always passes. A new non-null instance that equals the old one
                    // raises no events.
                    if ((value == null) || (!value.Equals(oldValue)))
                    {
                        _systemInfo = value;
                        SendPropertyChanged(new ChangedPropertyEventArgs("SystemInfo", oldValue, value));
                        // Title and OriginalTitle change only when the system info prefix is
                        // shown.
                        if (ShowSystemInfoOnTabs)
                        {
                            SendPropertyChanged("Title");
                            SendPropertyChanged("OriginalTitle");
                            if (!IsCustomTitle)
                            {
                                // Unlike the Title setter, this copies the displayed title,
                                // including the system info prefix, into CustomTitle.
                                CustomTitle = Title;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Flag if SNC is enabled
        /// </summary>
        public bool IsSncEnabled
        {
            get
            {
                return _isSncEnabled;
            }
            set
            {
                if (value != _isSncEnabled)
                {
                    _isSncEnabled = value;
                    SendPropertyChanged("IsSncEnabled");
                }
            }
        }

        /// <summary>
        /// Raises every property that NavigationContext changes, so bound views read them again
        /// together.
        /// </summary>
        private void NotifyDataboundUi()
        {
            SendPropertyChanged("NavigationContext");
            SendPropertyChanged("Title");
            SendPropertyChanged("Id");
            SendPropertyChanged("TabType");
            SendPropertyChanged("IconPath");
            SendPropertyChanged("LinkCollections");
        }

        /// <summary>
        /// Copies one property of this model into the runtime tab and asks the tab manager to
        /// update it with the given persist flag. While suspended, it only fills the buffer tab. A
        /// null tab or an unknown property name writes no fields.
        /// </summary>
        private void UpdateRuntime(string property, bool persist)
        {
            var tab = _suspendUpdate ? _suspendTab : App.Current.TabManager.GetTab(Id);

            if (tab != null)
            {
                // When the PinnedTabsStaySame setting is on (default false), a pinned runtime tab
                // takes only IsPinned and CustomTitle changes. The pin check uses the runtime
                // tab's IsPinned, not this model's.
                var tabsStaySame = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.PinnedTabsStaySame, false);

                if (tabsStaySame && tab.IsPinned && property != "IsPinned" && property != "CustomTitle")
                {
                    return;
                }

                switch (property)
                {
                    case "NavigationContext":
                        // Nodes.EMPTY is never written, so the runtime tab keeps its last real
                        // node until the tab navigates.
                        if (NavigationContext != null && NavigationContext.Node != Nodes.EMPTY)
                        {
                            tab.NodeId = NavigationContext.Node.Id;
                            tab.Url = NavigationContext.Node.Url;
                            tab.CanvasType = NavigationContext.Node.CanvAppType;
                        }
                        break;
                    case "Id":
                        tab.TabId = Id;
                        break;
                    case "Title":
                        // The runtime keeps the original title without the system info prefix, and
                        // the custom title only while custom mode is on.
                        tab.Title = OriginalTitle;
                        tab.CustomTitle = IsCustomTitle ? CustomTitle : "";
                        break;
                    case "CustomTitle":
                        tab.IsCustomTitle = IsCustomTitle;
                        tab.Title = OriginalTitle;
                        tab.CustomTitle = IsCustomTitle ? CustomTitle : "";
                        break;
                    case "TabType":
                        tab.Type = TabType;
                        break;
                    case "IsPinned":
                        tab.IsPinned = IsPinned;
                        tab.CustomTitle = IsCustomTitle ? CustomTitle : "";
                        tab.Title = OriginalTitle;
                        break;
                    case "IconPath":
                        tab.IconPath = IconPath;
                        break;
                    case "SortIndex":
                        tab.SortIndex = SortIndex;
                        break;
                }
                // Buffered changes are sent later by ResumeUpdate, always with persist true.
                if (!_suspendUpdate)
                {
                    App.Current.TabManager.UpdateTab(tab, persist);
                }
            }
        }

        /// <summary>
        /// Starts a fresh buffer that holds only the tab id; calling this again discards changes
        /// buffered so far.
        /// </summary>
        public void SuspendUpdate()
        {
            _suspendUpdate = true;
            _suspendTab = new Tab { TabId = Id };
        }

        /// <summary>
        /// Must follow SuspendUpdate, because it sends _suspendTab as it is and persists all
        /// buffered changes at once.
        /// </summary>
        public void ResumeUpdate()
        {
            App.Current.TabManager.UpdateTab(_suspendTab, true);
            _suspendUpdate = false;
            _suspendTab = null;
        }

        /// <summary>
        /// Returns the displayed title, so the custom text appears only on pinned tabs in custom
        /// mode.
        /// </summary>
        public override string ToString()
        {
            return Title;
        }

        /// <summary>
        /// Refreshes the property from backend with the new value and sends an PropertyChanged event.
        /// </summary>
        /// <param name="name"> Property to refresh </param>
        public void RefreshPropery(string name)
        {
            // Only raises the change event; bindings then read the current getter value again.
            SendPropertyChanged(name);
        }

    }
}
