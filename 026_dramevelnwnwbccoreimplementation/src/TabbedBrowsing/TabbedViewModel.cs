using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.Sidepanel;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.runtime;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing
{
    /// <summary>
    /// View model of the tab strip of a shell window: the tabs, the current tab, opening, moving and
    /// closing tabs, and going to an entry of the current tab's history.
    /// </summary>
    public class TabbedViewModel : ViewModel
    {
        private readonly CloseTabCommand _closeTabCommand;
        private readonly ToggleJouleCommand _toggleJouleCommand;

        public TabbedViewModel()
        {
            _closeTabCommand = new CloseTabCommand(this, Translation.Get(NwbcTextID.SH_CLOSE_TAB));
            _toggleJouleCommand = new ToggleJouleCommand(this, "Joule");
            Find = new ViewModels.FindViewModel(this);
            Tabs.CurrentTabChanged += (sender, args) => ShowFindOfCurrentTab();
        }

        public TabModelCollection Tabs { get; } = new TabModelCollection();

        internal TabModel CurrentTab
        {
            get => Tabs.CurrentTab;
            set
            {
                if (Tabs.CurrentTab != value)
                {
                    Tabs.CurrentTab = value;
                    SendPropertyChanged("CurrentTab");
                }
            }
        }

        public CommandModel CloseTabCommandModel => _closeTabCommand;

        /// <summary>Shows or hides the assistant (Joule) window of a launchpad tab.</summary>
        public CommandModel ToggleJouleCommandModel => _toggleJouleCommand;

        /// <summary>The downloads of the window's browsers (its download bar).</summary>
        public ViewModels.DownloadsViewModel Downloads { get; } = new ViewModels.DownloadsViewModel();

        /// <summary>The status bar of the window: what the GUI session of the current tab reports.</summary>
        public ViewModels.StatusBarViewModel StatusBar { get; } = new ViewModels.StatusBarViewModel();

        /// <summary>The find bar of the window (it searches the page of the current tab).</summary>
        public ViewModels.FindViewModel Find { get; }

        internal static App GetAppCurrent() => App.Current;

        internal override void ActivateCommands()
        {
            _closeTabCommand.Activate();
            _toggleJouleCommand.Activate();
            Find.Activate();
            StatusBar.Activate();
        }

        internal override void DeactivateCommands()
        {
            _closeTabCommand.Deactivate();
            _toggleJouleCommand.Deactivate();
            Find.Deactivate();
            StatusBar.DeactivateCommands();
        }

        /// <summary>Opens the find bar over the current tab's page with the search options its browser offers.</summary>
        internal void OpenFind()
        {
            Find.SearchFeatureList = (CurrentTab?.FetchCanvasContainer()?.Canvas as canvas.browser.SapBrowserCanvas2)?.SearchFeatures;
            Find.FindVisible = true;
        }

        /// <summary>Shows the find bar as the new current tab left it: open or closed, its text and its matches.</summary>
        private void ShowFindOfCurrentTab()
        {
            TabModel tab = CurrentTab;
            if (tab != null)
            {
                ViewModels.FindViewModel.SetByTabChange = true;
                Find.FindInput = tab.FindText;
                Find.MatchCount = tab.FindMatches;
                Find.CurrentPosition = tab.FindPosition;
            }

            Find.UpdateFindVisibility();
        }

        /// <summary>Adds a tab behind another one (at the end without one) and makes it the current tab.</summary>
        internal void AddTab(TabModel tab, TabModel after = null)
        {
            int index = after == null ? -1 : Tabs.IndexOf(after);
            // Unpinned tabs never go in front of pinned ones.
            index = System.Math.Max(index + 1, tab.IsPinned ? 0 : Tabs.LastPinnedIndex + 1);
            if (after == null || index > Tabs.Count)
            {
                index = Tabs.Count;
            }

            Tabs.Insert(index, tab);
            CurrentTab = tab;
        }

        /// <summary>Opens a node in a new tab behind the current one.</summary>
        internal TabModel AddTab(Node node)
        {
            var tab = new TabModel { NavigationContext = new NavigationContext(node) };
            AddTab(tab, CurrentTab);
            return tab;
        }

        /// <summary>Opens the popup page of a browser extension in a new tab (made the current tab when <paramref name="activate"/> is set).</summary>
        internal void OpenEdgeExtensionPopup(dramevel.nw.nwbc.browser.InstalledEdgeExtensionData extension, bool activate)
        {
            if (extension == null || !extension.PopupPage.IsSet())
            {
                return;
            }

            TabModel current = CurrentTab;
            AddTab(new Node(null, extension.Name, "__EDGE_EXTENSION__" + extension.Name, extension.PopupPage, CanvasAppType.Web));
            if (!activate && current != null)
            {
                CurrentTab = current;
            }
        }

        /// <summary>Reads the favourites again (another process changed them); the trees follow the manager's change event.</summary>
        internal Task RefreshFavoritesTree() => App.Current.FavoritesManager.Reload(true);

        /// <summary>Reads the pinned tabs again (another process changed them).</summary>
        internal Task RefreshPinnedTabs() => App.Current.TabManager.Reload();

        /// <summary>Lets the new tab pages read the history again (another process changed it).</summary>
        internal Task RefreshNewTabPages()
        {
            dramevel.nw.nwbc.util.sqlite.Internals.HistoryManager.HistoryChanged?.Invoke(dramevel.nw.nwbc.util.sqlite.Internals.TransactionType.Immediate);
            return Task.CompletedTask;
        }

        /// <summary>Moves a dropped tab (from this or another window) to an index of the strip.</summary>
        internal void InsertTabOnDrop(TabModel tab, int index)
        {
            int old = Tabs.IndexOf(tab);
            if (old >= 0)
            {
                if (index > old)
                {
                    index--;
                }

                Tabs.Move(old, System.Math.Max(0, System.Math.Min(index, Tabs.Count - 1)));
            }
            else
            {
                Tabs.Insert(System.Math.Max(0, System.Math.Min(index, Tabs.Count)), tab);
            }

            CurrentTab = tab;
        }

        /// <summary>Puts the pinned tabs in front, keeping the order within pinned and unpinned tabs.</summary>
        internal void ReOrderTabs()
        {
            var ordered = Tabs.Where(t => t.IsPinned).Concat(Tabs.Where(t => !t.IsPinned)).ToList();
            for (int i = 0; i < ordered.Count; i++)
            {
                int old = Tabs.IndexOf(ordered[i]);
                if (old != i)
                {
                    Tabs.Move(old, i);
                }
            }
        }

        /// <summary>Makes a neighbour of a closing tab the current tab: the one behind it, else the one in front.</summary>
        internal void SwitchToNextBestTab(TabModel closingTab)
        {
            if (closingTab != null && CurrentTab != null && CurrentTab != closingTab)
            {
                return;
            }

            int index = Tabs.IndexOf(closingTab);
            TabModel next = Tabs.Where((t, i) => t != closingTab && i > index).FirstOrDefault()
                            ?? Tabs.LastOrDefault(t => t != closingTab);
            if (next != null)
            {
                CurrentTab = next;
            }
        }

        /// <summary>Takes a closed tab off the strip; the window closes with its last tab.</summary>
        internal void CloseTab(TabModel tab, CanvasWindow window)
        {
            SwitchToNextBestTab(tab);
            Tabs.Remove(tab);
            TabModel.RemoveCachedContainer(tab);
            if (Tabs.Count == 0 && window != null)
            {
                window.JustClose(true);
            }
        }

        /// <summary>Goes back or forward in the current tab's canvas until the given entry is shown.</summary>
        internal async Task NavigateInHistory(HistoryEntryModel entry)
        {
            var history = CurrentTab?.FetchCanvasContainer()?.Canvas as INavigateForwardsBackwards;
            if (history == null || entry?.HistoryEntry == null)
            {
                return;
            }

            int back = history.BackwardsHistoryList.IndexOf(entry.HistoryEntry);
            int forward = history.ForwardsHistoryList.IndexOf(entry.HistoryEntry);
            for (int i = 0; i <= back; i++)
            {
                history.GoBack();
                await Task.Yield();
            }

            for (int i = 0; back < 0 && i <= forward; i++)
            {
                history.GoForward();
                await Task.Yield();
            }
        }

        /// <summary>The side panel chosen last for the node of a tab (kept in the settings), if the window has it.</summary>
        internal static SidePanelModel GetLastSelectedPanelForTabModel(TabModel tab, SidePanelViewModel sidePanels, MainCanvasContainer container)
        {
            Node node = tab?.NavigationContext?.Node;
            string key = (node == null ? "LocalSidePanel" : node.Connection + node.Id).Sha3Hash();
            string id = App.SETTINGS.Fetch("SidePanelAppID" + key, "", SidePanelViewModel.SidepanelSettingsScope);
            return id.IsSet() ? sidePanels.GetPanelById(id, container) ?? sidePanels.GetLocalPanelById(id) : null;
        }

        /// <summary>
        /// Toggles the assistant (Joule) window of the tab an element stands for (its DataContext); enabled while that tab
        /// shows a launchpad and the launchpad reported its assistant.
        /// </summary>
        public class ToggleJouleCommand : ViewCommandModel
        {
            public ToggleJouleCommand(TabbedViewModel viewModel, string description) : base(viewModel, description)
            {
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                e.CanExecute = IsActive && RuntimeServices.Joule.IsJouleBootstrapInfoAvailable
                    && ((e.OriginalSource as FrameworkElement)?.DataContext as TabModel)?.CurrentCanvasAppType == CanvasAppType.FioriLaunchpad;
                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                _ = Joule.JouleWindow.OpenOrShowForTab((e.OriginalSource as FrameworkElement)?.DataContext as TabModel);
                e.Handled = true;
            }
        }

        /// <summary>Closes the tab an element stands for (its DataContext): the tab's canvas is torn down first.</summary>
        public class CloseTabCommand : ViewCommandModel
        {
            private readonly TabbedViewModel _tabs;

            public CloseTabCommand(TabbedViewModel viewModel, string description) : base(viewModel, description)
            {
                _tabs = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                e.CanExecute = IsActive;
                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                ExecuteWithoutUiElement(e.OriginalSource as FrameworkElement ?? sender as FrameworkElement);
                e.Handled = true;
            }

            /// <summary>Closes the tab of an element that is not part of the strip (taskbar thumbnail, desktop agent).</summary>
            public void ExecuteWithoutUiElement(FrameworkElement element)
            {
                TabModel tab = element?.DataContext as TabModel ?? _tabs.CurrentTab;
                if (tab == null)
                {
                    return;
                }

                MainCanvasContainer container = tab.FetchCanvasContainer();
                if (container != null)
                {
                    container.CloseTab();
                }
                else
                {
                    _tabs.CloseTab(tab, UiUtil.Ancestor<ShellWindow>(element));
                }
            }
        }
    }
}
