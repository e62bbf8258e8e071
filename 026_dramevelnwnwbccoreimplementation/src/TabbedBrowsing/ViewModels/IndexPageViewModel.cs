/*
 * Backs the start page. The view model loads the favourites and work centers under the federated
 * virtual root into an observable collection on a background task, and reloads it whenever runtime
 * content changes. It keeps the welcome message and branding image in step with translation, theme
 * and branding events. Each top-level item comes from IndexPageWorkcenterViewModel.Create, which
 * loads children one level at a time as items expand and drops them from LevelItems as they
 * collapse, while expanding one top-level item collapses its siblings. A branding command opens
 * the branding image's clickable URL in an external browser.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.core.implementation.LogonPad.ViewModels;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.util.trace;
using NwbcThemes;
using System.Windows.Input;
using Task = System.Threading.Tasks.Task;


namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
{
    class IndexPageViewModel : CanvasViewModel
    {
        public RangeObservableCollection<NaviTreeViewModel> NavigateItemModels
        {
            get => _navigateItemModels;
        }

        public string WCIconName => "workcenter48x48";

        public string WelcomeMessage { 
            get => _welcomeMessage;
            set { 
                _welcomeMessage = value; 
                SendPropertyChanged("WelcomeMessage"); 
            }
        }

        public BrandingImageData BrandingImage
        {
            get => _currentBrandingImage;
        }

        /// <summary>
        /// Changed only inside the dispatcher callback of LoadNavTreeChildrenForNode, where it is
        /// cleared and refilled in full on each load.
        /// </summary>
        private RangeObservableCollection<NaviTreeViewModel> _navigateItemModels = new RangeObservableCollection<NaviTreeViewModel>();

        /// <summary>
        /// Starts as an empty instance so InitBrandingImageData has a FileLocaction to compare
        /// against before any theme data arrives.
        /// </summary>
        private BrandingImageData _currentBrandingImage = new BrandingImageData();

        public IndexPageViewModel()
        {
            // TranslateTexts runs once now and again on every Translation.Refilled;
            // UnloadViewModel detaches it.
            Translation.Refilled += TranslateTexts;
            TranslateTexts();

            FederatedRuntime.INSTANCE.RuntimeContentChanged += OnContentChanged;

            // The tree loads on a thread-pool task, so the constructor returns before any node
            // children are read and the collection stays empty until the dispatcher callback fills
            // it.
            Task.Run(async () => { await LoadNavTreeChildrenForNode(); });
            InitBrandingImageData();
            ThemeManager.CurrentInstance.ThemeChanged += ThemeManager_ThemeChanged;
            ThemeManager.CurrentInstance.CurrentBrandingImageChanged += ThemeManagerOnCurrentBrandingImageChanged;

            // Created last; ActivateCommands and DeactivateCommands dereference this field without
            // a null check, so they rely on the constructor having finished.
            _navigateBrandingBrandingUrlCommand = new NavigateBrandingUrlCommandModel(this, Translation.Get(NwbcTextID.SH_SPEEDBAR_NAVIGATE_TO_WEB));

        }
        
        //If the IndexMage has been changed with the addition of custom url via setting up branding on the Client
        private void ThemeManagerOnCurrentBrandingImageChanged(object sender, EventArgs e)
        {
            InitBrandingImageData();
        }
        
        /// <summary>
        /// Replaces the image and raises BrandingImage only when the file location differs or the
        /// new data has no location. Example: current "a.png" and new "a.png" leaves the old image;
        /// a new null location replaces it on every call. A null result from the theme manager
        /// keeps the old image.
        /// </summary>
        private void InitBrandingImageData()
        {
            var indexPageImageData = ThemeManager.CurrentInstance.GetCurrentBrandingImageData();
            if (indexPageImageData != null)
            {
                if ((_currentBrandingImage.FileLocaction != indexPageImageData.FileLocaction) || indexPageImageData.FileLocaction == null)
                {
                    _currentBrandingImage = indexPageImageData;
                    SendPropertyChanged("BrandingImage");
                }
            }
        }

        /// <summary>
        /// The welcome text itself is unchanged; raising its change event makes bindings read it
        /// again under the new theme.
        /// </summary>
        private void ThemeManager_ThemeChanged(object sender, EventArgs e)
        {
            InitBrandingImageData();
            SendPropertyChanged("WelcomeMessage");
        }

        /// <summary>
        /// When the root has no children the method returns without touching the collection, so the
        /// previous items stay. Exceptions from node access or item creation are logged and go no
        /// further, which matters because every caller starts this in Task.Run without awaiting it.
        /// </summary>
        private async Task LoadNavTreeChildrenForNode()
        {
            try
            {
                Node rootNode = RuntimeServices.Nodes.FederatedVirtualRoot;
                bool hasChildren = rootNode.HasChildren;

                // Make sure there are children, then keep favorites and work centers.
                if (hasChildren)
                {
                    List<NaviTreeViewModel> navTreeChildren = new List<NaviTreeViewModel>();

                    IList<Node> nodeChildren =
                        rootNode.FilterChildren(FilterFlags.ShowFavorites | FilterFlags.ShowWorkcenters);

                    foreach (Node childNode in nodeChildren)
                    {
                        // Items are created one after another, and each Create loads the item's
                        // children and its next level before returning. The Expanded handler is
                        // attached so expanding one item collapses the others.
                        NaviTreeViewModel navtreeItemModel = await IndexPageWorkcenterViewModel.Create(childNode, true);
                        navTreeChildren.Add(navtreeItemModel);
                        navtreeItemModel.Expanded += NavtreeItemModel_Expanded;
                    }

                    // Changes to a collection bound in WPF belong on the UI thread, so the swap is
                    // marshalled through the dispatcher; Invoke blocks this task until the
                    // collection is updated.
                    App.Current.Dispatcher.Invoke(() =>
                    {
                        // Update the observable collection and therefore the tree view.
                        _navigateItemModels.Clear();
                        _navigateItemModels.AddRange(navTreeChildren);
                    });
                }

            }
            catch (Exception ex)
            {
                Log.LogException(ex, "Failed to load navigation tree for index page ");
            }
        }

        /// <summary>
        /// Accordion behaviour: every top-level item except the sender, compared by reference, is
        /// collapsed.
        /// </summary>
        private void NavtreeItemModel_Expanded(object sender, EventArgs e)
        {
            foreach (var item in NavigateItemModels)
            {
                if (!ReferenceEquals(item, sender))
                {
                    item.IsExpanded = false;
                }
            }
        }

        private void OnContentChanged(object sender, EventArgs e)
        {
            // Reads the quick-links flag from config, with false passed as the default, then
            // reloads the tree in the background as the constructor does.
            _enableWcQuickLinks = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.FavoritesAreWorkcenters, false);
            Task.Run(async () => { await LoadNavTreeChildrenForNode(); });
        }

        public bool EnableWCQuickLinks {
            get => _enableWcQuickLinks;
            set {
                _enableWcQuickLinks = value;
                SendPropertyChanged("EnableWCQuickLinks");
            } 
        }
        
        public NavigateBrandingUrlCommandModel NavigateBrandingBrandingUrlCommand { get => _navigateBrandingBrandingUrlCommand; set => _navigateBrandingBrandingUrlCommand = value; }
        
        NavigateBrandingUrlCommandModel _navigateBrandingBrandingUrlCommand;
        
        string _welcomeMessage;
        
        bool _enableWcQuickLinks;

        /// <summary>
        /// Detaches all four handlers the constructor attached, so the runtime, translation and
        /// theme singletons no longer call into this view model.
        /// </summary>
        internal override void UnloadViewModel()
        {
            base.UnloadViewModel();
            Deactivate();
            FederatedRuntime.INSTANCE.RuntimeContentChanged -= OnContentChanged;
            Translation.Refilled -= TranslateTexts;

            ThemeManager.CurrentInstance.ThemeChanged -= ThemeManager_ThemeChanged;
            ThemeManager.CurrentInstance.CurrentBrandingImageChanged -= ThemeManagerOnCurrentBrandingImageChanged;

        }

        /// <summary>
        /// The delegate runs on the UI thread or is queued onto it. It uses the active connection's
        /// branding welcome message when that is set, otherwise the translated default; with no
        /// active connection the ?. yields null before the IsSet check.
        /// </summary>
        private void TranslateTexts()
        {
            UI.Thread.RunOrBeginRun(delegate (TaskState state, object[] args) {
                Connection activeConnection = RuntimeServices.Connections.ActiveConnection;

                String welcomeMessage = activeConnection?.Backend.GetSysParamValue(SystemInfoParamT.BrandingWelcomeMessage);
                if (welcomeMessage.IsSet())
                {
                    // Check to see if a welcome message is specifically defined
                    WelcomeMessage = welcomeMessage;
                }
                else
                {
                    WelcomeMessage = Translation.Get(NwbcTextID.HTM_INDEX_WELCOME2);
                }
            });
        }

        internal override void DeactivateCommands()
        {
            _navigateBrandingBrandingUrlCommand.Deactivate();
        }

        internal override void ActivateCommands()
        {
            _navigateBrandingBrandingUrlCommand.Activate();
        }
    }

    /// <summary>
    /// Works with IndexPageViewModel or NewTabPageViewModel by type check; for any other
    /// CanvasViewModel the URL stays empty and the command is disabled.
    /// </summary>
    public class  NavigateBrandingUrlCommandModel : CommandModel
    {
        private readonly CanvasViewModel _viewModel;

        public NavigateBrandingUrlCommandModel(CanvasViewModel viewModel, String description) : base(description)
        {
            _viewModel = viewModel;
        }

        /// <summary>
        /// Wraps the branding URL in a node typed to open in an external browser on the synthetic
        /// web connection, then navigates to it in Launch mode.
        /// </summary>
        public async Task NavigateBrandingUrl()
        {
            using (new Footprint()) { 
                var conn = SyntheticRuntime.WEB_CONNECTION;

                string url = "";
                
                if (_viewModel is IndexPageViewModel)
                {
                    url = ((IndexPageViewModel) _viewModel).BrandingImage.ClickableUrl;
                }

                if (_viewModel is NewTabPageViewModel)
                {
                    url = ((NewTabPageViewModel) _viewModel).BrandingImage.ClickableUrl;
                }

                MutableNode node = new MutableNode(conn, url, null, url,
                    CanvasAppType.CanvasUiAppTypeWebLaunchpadInExternalBrowser);
               
                var linkModel= new NavigationContext(node);
                
                linkModel.NavigationMode = LsapiNavMode.Launch;

                await App.Current.NavigationController.Navigate(linkModel);
            }
        }
        
        /// <summary>
        /// Enabled only when the command is active, the view model is present and the URL is set.
        /// Example: an IndexPageViewModel whose ClickableUrl is empty gives CanExecute false.
        /// </summary>
        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            String url = "";
            if (_viewModel is IndexPageViewModel)
            {
                url =  ((IndexPageViewModel) _viewModel).BrandingImage.ClickableUrl;
            }
            
            if (_viewModel is NewTabPageViewModel)
            {
                url = ((NewTabPageViewModel) _viewModel).BrandingImage.ClickableUrl;
            }
            
            if (IsActive && _viewModel != null && url.IsSet())
            {
                e.CanExecute = true;
            }
            else
            { 
                e.CanExecute = false;
            }
            e.Handled = true;
        }

        /// <summary>
        /// Acts only for a button Click, or for a KeyDown while Return is held. Any other KeyDown
        /// is marked unhandled so it keeps routing to other handlers. A parameter that is not an
        /// EventCommandParameter does nothing.
        /// </summary>
        public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            try
            {
                FrameworkElement senderElem = sender as FrameworkElement;
                if (senderElem != null && e.Parameter != null)
                {
                    if (e.Parameter != null && e.Parameter is EventCommandParameter<object, RoutedEventArgs>)
                    {
                        EventCommandParameter<object, RoutedEventArgs> param = e.Parameter as EventCommandParameter<object, RoutedEventArgs>;
                        if (param.RoutedEvent == Keyboard.KeyDownEvent)
                        {
                            if (!Keyboard.IsKeyDown(Key.Return))
                            {
                                param.EventArgs.Handled = false;
                            }
                        }

                        if (param.RoutedEvent == System.Windows.Controls.Primitives.ButtonBase.ClickEvent ||
                            (param.RoutedEvent == Keyboard.KeyDownEvent && Keyboard.IsKeyDown(Key.Return)))
                        {
                            // The navigation task is started on the dispatcher and is not awaited
                            // here.
                            App.Current.Dispatcher.Invoke(async () => { await NavigateBrandingUrl(); });
                            return;
                        }
                    }
                }
            } catch (Exception ex){
                Log.LogException(ex, "Avoided potential AsyncVoid crash");
            }
        }
    }

    public class IndexPageWorkcenterViewModel : NaviTreeViewModel
    {
        private CommandModel _toggleWcCommand;

        /// <summary>
        /// Flat list of items whose next level has been loaded, in order of expansion. The root
        /// item is the first entry; items are added once and removed with their descendants on
        /// collapse.
        /// </summary>
        private ObservableCollection<NaviTreeViewModel> _levelItems = new ObservableCollection<NaviTreeViewModel>();

        #region Constructors
        
        public override String ToString()
        {
            return this.Title + "\n" + this.NavNode?.Description;
        }
        
        /// <summary>
        /// Replaces the base class's commands with exactly two: a toggle command that is already
        /// active and the base navigate command.
        /// </summary>
        public IndexPageWorkcenterViewModel(Node navNode, bool isOnIndexPage) : base(navNode)
        {
            //clear out default commands for the model
            AllCommands.Clear();
            _toggleWcCommand = new ToggleWorkCenterCommand("Toggle Workcenter");
            _toggleWcCommand.Activate();
            AllCommands.Add(_toggleWcCommand);
            AllCommands.Add(CnpTreeItemNavigateCommandModel);
        }
        #endregion

        #region Observable Collection members

        public ObservableCollection<NaviTreeViewModel> LevelItems
        {
            get => _levelItems;
        }
        #endregion

        #region commandmodels

        public CommandModel ToggleWcCommandModel
        {
            get => _toggleWcCommand;
            private set {
                _toggleWcCommand = value;
            } 
        }
        #endregion

        #region methods

        /// <summary>
        /// For each child whose HasChildren is false and whose _childrenLoaded is false, loads its
        /// children and, if it then has any, hooks expand and collapse so its own next level loads
        /// only when it opens. A child already showing HasChildren is skipped, so a second
        /// expansion does not attach its handlers again. The method has no await, so it finishes
        /// synchronously.
        /// </summary>
        private async Task InitNextLevel(NaviTreeViewModel itemToAdd)
        {
            //We need to load the children of the passed in itemToAdd here, and then wire up the expand/collapse methods 
            //to the children, so that we load a level at a time
            foreach (NaviTreeViewModel naviItem in itemToAdd.Children)
            {
                if (naviItem.HasChildren == false && naviItem._childrenLoaded == false)
                {
                    naviItem.LoadMyChildren();
                    if (naviItem.HasChildren)
                    {
                        naviItem.Expanded += OnNaviItemExpanded;
                        naviItem.Collapsed += OnNaviItemCollapsed;
                    }
                }
            }

            if (!_levelItems.Contains(itemToAdd))
            {
                _levelItems.Add(itemToAdd);
            }
        }

        /// <summary>
        /// Collapse removes the sender and all its descendants from LevelItems and collapses each
        /// of them.
        /// </summary>
        private async void OnNaviItemCollapsed(object sender, EventArgs e)
        {
            RemoveItemAndItsChildren(sender as NaviTreeViewModel);
        }

        private async void OnNaviItemExpanded(object sender, EventArgs e)
        {
            await InitNextLevel(sender as NaviTreeViewModel);
        }

        /// <summary>
        /// Depth-first: children are collapsed and removed before the item itself. The Contains
        /// check lets children that were never added pass through without error.
        /// </summary>
        private void RemoveItemAndItsChildren(NaviTreeViewModel itemToRemove)
        {
            //recursive call to the method
            foreach (NaviTreeViewModel childItem in itemToRemove.Children)
            {
                RemoveItemAndItsChildren(childItem);
            }
            //after making sure that all children have shrunk, collapse and remove self
            itemToRemove.IsExpanded = false;
            if (_levelItems.Contains(itemToRemove))
            {
                _levelItems.Remove(itemToRemove);
            }
        }

        /// <summary>
        /// Order matters: LoadMyChildren must run before InitNextLevel walks Children, which then
        /// loads the grandchildren and puts the new item first in its own LevelItems.
        /// </summary>
        public static async Task<NaviTreeViewModel> Create(Node navNode, Boolean isOnIndexPage = false)
        {
            var result = new IndexPageWorkcenterViewModel(navNode, isOnIndexPage);
            result.LoadMyChildren();
            await result.InitNextLevel(result);
            return result;
        }
        #endregion

        #region commandmodels
        /// <summary>
        /// Bound per item; it finds its target through the sender's DataContext rather than holding
        /// a view model.
        /// </summary>
        internal class ToggleWorkCenterCommand : CommandModel
        {
            public ToggleWorkCenterCommand(string description) : base(description)
            {
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                e.CanExecute = IsActive;
                e.Handled = true;
            }

            /// <summary>
            /// On KeyDown, keys other than Space or Return are left unhandled and ignored. Space
            /// flips IsExpanded, and Return forwards the same sender and args to the item's
            /// navigate command. The choice reads live key state even for a non-key parameter, so a
            /// click with neither key held does nothing. Nothing happens when the sender is not
            /// bound to an IndexPageWorkcenterViewModel.
            /// </summary>
            public override async void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                try
                {
                    FrameworkElement senderElem = sender as FrameworkElement;
                    if (senderElem != null)
                    {
                        IndexPageWorkcenterViewModel wcModel = senderElem.DataContext as IndexPageWorkcenterViewModel;
                        EventCommandParameter<object, RoutedEventArgs> param = e.Parameter as EventCommandParameter<object, RoutedEventArgs>;
                        if (param != null && param.RoutedEvent == Keyboard.KeyDownEvent)
                        {
                            if (!Keyboard.IsKeyDown(Key.Space) && !Keyboard.IsKeyDown(Key.Return))
                            {
                                param.EventArgs.Handled = false;
                                return;
                            }
                        }

                        if (wcModel != null)
                        {
                            // Space toggles the work center, Return navigates to it
                            if (Keyboard.IsKeyDown(Key.Space))
                            {
                                wcModel.IsExpanded = !wcModel.IsExpanded;
                            }
                            else if (Keyboard.IsKeyDown(Key.Return))
                            {
                                wcModel.CnpTreeItemNavigateCommandModel.OnExecute(sender, e);
                            }
                        }
                    }
                } catch (Exception ex){
                    // As an async void method it has no caller to observe failures, so exceptions
                    // are logged here.
                    Log.LogException(ex, "Avoided potential AsyncVoid crash");
                }
            }
        }
        #endregion
    }
}
