/*
 * Backs the menu bar of a shell or canvas window: it builds translated headers, hides menus by
 * configuration, adds entries from the server trees and the recent-systems list, and runs the
 * command behind each item. Setup waits for Loaded, where it looks up the parent window,
 * subscribes to the static translation and runtime events, unhooks them when that window closes,
 * hooks the submenu-opened handlers and calls TranslateTexts. TranslateTexts calls
 * PopulateLogonItems and PopulateServerMenuItems, and each runtime content change repeats the
 * server rebuild; every item that rebuild creates is tracked in _serverMenuItems, so the next
 * rebuild removes the old ones first. Zoom from the preset entries and the slider is applied to
 * the current tab, its main browser canvas and every browser canvas in its side panels. The longer
 * maintenance commands are queued on UI.Thread with a short delay, then do their work and show a
 * result dialog.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.canvas.browser;
using dramevel.nw.nwbc.core.implementation.canvas.sapgui;
using dramevel.nw.nwbc.core.implementation.FocusHandling;
using dramevel.nw.nwbc.core.implementation.LogonPad.Views;
using dramevel.nw.nwbc.core.implementation.SettingsDialog;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels;
using dramevel.nw.nwbc.core.implementation.Sidepanel;
using dramevel.nw.nwbc.core.implementation.supportability;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels;
using dramevel.nw.nwbc.core.implementation.ui.controls.attachedbehaviors;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.sapguiruntime.core;
using dramevel.nw.nwbc.settings;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.config;
using dramevel.nw.nwbc.util.LogParser;
using dramevel.nw.nwbc.util.service;
using dramevel.nw.nwbc.util.supportability;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;
using dramevel.nw.nwbc.util.win32;
using Microsoft.Win32;
using SidePanelViewModel = dramevel.nw.nwbc.core.implementation.Sidepanel.SidePanelViewModel;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Interaction logic for ShellMenu.xaml
    /// </summary>
    [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling", Justification = "Indeed, this class here is really a lot about GUI event handling ")]
    public partial class ShellMenu : UserControl, INonClientArea
    {
        /// <summary>
        /// Backing field of IsInsideShellWindow. It starts false, and PopulateServerMenuItems
        /// returns right after clearing while it stays false, so no server entries appear until a
        /// caller sets the property to true.
        /// </summary>
        private bool _isInsideShellWindow;
        /// <summary>
        /// Bottommost separator that OnViewMenuSubmenuOpened inserted into _viewMenu on its last
        /// run, or null when it inserted none. The next opening removes every item above it and
        /// then the separator itself, which is how the dynamic side-panel entries are kept from
        /// piling up.
        /// </summary>
        private Separator _sidePanelsLastSeparator;

        /// <summary>
        /// Every item made by CreateServerMenuItem, at any depth of the menu tree;
        /// ClearServerMenuItems detaches each one from its parent and then empties the list.
        /// </summary>
        private readonly List<MenuItem> _serverMenuItems = new List<MenuItem>();
        /// <summary>
        /// A single collection instance that BrowserCanvasCollection clears and refills on each
        /// read, so whatever is bound to it always sees the same object.
        /// </summary>
        private ObservableCollection<MenuItem> _browserCanvasCollection = new ObservableCollection<MenuItem>();

        public ShellMenu()
        {
            // The Footprint scope covers only InitializeComponent and the hookup of the Loaded
            // handler; the handler body runs later, when WPF raises Loaded.
            using (new Footprint())
            {
                InitializeComponent();

                // do initialisation that requires visual tree, such as Navigation controller
                Loaded += ((a, b) =>
                    {
                        try
                        {
                            // Registers the top menu item with the focus manager as one navigation
                            // group.
                            NWBCFocusManager.AddNavigationGroup(_menu);

                            // Both sources are static, so without the removal on window close they
                            // would keep calling into the menu of a closed window and keep it
                            // reachable.
                            Translation.Refilled += TranslateTexts;
                            FederatedRuntime.INSTANCE.RuntimeContentChanged += HandleRuntimeContentChanged;

                            // When no parent window is found, no Closing handler is attached and
                            // both subscriptions stay in place for the life of the process.
                            var parent = CoreUiUtil.GetParentWindow(this);
                            if (parent != null)
                            {
                                parent.Closing += ((f, h) =>
                                {
                                    Translation.Refilled -= TranslateTexts;
                                    FederatedRuntime.INSTANCE.RuntimeContentChanged -= HandleRuntimeContentChanged;
                                });
                            }

                            // These handlers recompute item state on every opening rather than
                            // once, since login state, connection type and configuration can
                            // change while the window is open.
                            _viewMenu.SubmenuOpened += OnViewMenuSubmenuOpened;
                            _personalizeMenu.SubmenuOpened += OnPersonalizeMenuSubmenuOpened;
                            _helpMenu.SubmenuOpened += ExtendedSupportabilityEnabler;
                            // Runs the translation and population pass right away instead of
                            // waiting for the first Translation.Refilled event.
                            TranslateTexts();
                        }
                        catch (Exception resex)
                        {
                            // A failure anywhere in the block above is only logged; the
                            // configuration-driven hiding that follows sits outside the try and
                            // still runs.
                            Log.LogException(resex, "Failed to initialize ShellMenu basics");
                        }

                        AdjustMenuWithAdministrationOptions();
                    });
            }
        }

        private void HandleRuntimeContentChanged(object sender, EventArgs eventArgs)
        {
            // Does not rebuild inline in the event call; the rebuild is queued through
            // UI.Thread.BeginRun with a name for tracing.
            UI.Thread.BeginRun(
                (a, b) => PopulateServerMenuItems(),
                "Populate Server Menu Items"
                );
        }

        /// <summary>
        /// Removes submenu, when connection is WPC.
        /// </summary>
        private void OnPersonalizeMenuSubmenuOpened(object sender, RoutedEventArgs e)
        {
            // Evaluated on each opening of the Personalize menu: only an active primary connection
            // of type SapFunction hides the search-providers entry; any other type, or no
            // connection, makes it visible again.
            if (App.FederatedRuntime.ActivePrimaryConnection != null)
            {
                if (App.FederatedRuntime.ActivePrimaryConnection.Type == ConnectionType.SapFunction)
                {
                    _searchProviders.Visibility = Visibility.Collapsed;
                    return;
                }
            }
            _searchProviders.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// Removes/ Collapses certain menus depending upon the settings inside the xml file.
        /// </summary>
        private void AdjustMenuWithAdministrationOptions()
        {
            //Support menu - Support report
            bool isRegularSupportReportActivate = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgMenuUsageEnum.MU_NWBCMENU_SUPPORT_REPORT_REGULAR, false);
            // Each block below only collapses; nothing in this method makes an item visible, so
            // the result depends solely on the flags read here at load time.
            if (!isRegularSupportReportActivate)
            {
                this._createSupportReportRegularMenu.Visibility = Visibility.Collapsed;
            }

            //View menu
            bool isViewMenuActivate = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgMenuUsageEnum.MU_NWBCMENU_VIEWMENU, false);
            if (!isViewMenuActivate)
            {
                this._viewMenu.Visibility = Visibility.Collapsed;
            }

            //Settings menu
            bool isPersonalizeMenuActivate = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgMenuUsageEnum.MU_NWBCMENU_PERSONALIZEMENU, false);
            if (!isPersonalizeMenuActivate)
            {
                _personalizeMenu.Visibility = Visibility.Collapsed;
            }

            //Window menu
            bool isWindowMenuActivate = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgMenuUsageEnum.MU_NWBCMENU_WINDOWMENU, false);
            if (!isWindowMenuActivate)
            {
                _windowMenu.Visibility = Visibility.Collapsed;
            }

            //Help menu
            bool isHelpMenuActivate = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgMenuUsageEnum.MU_NWBCMENU_HELPMENU, false);
            if (!isHelpMenuActivate)
            {
                _helpMenu.Visibility = Visibility.Collapsed;
            }
            // The help-docs flag governs two items, the docs entry itself and __helpShowDocsAfter,
            // so both disappear together.
            bool isHelpDocActivate = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgMenuUsageEnum.MU_NWBCMENU_HELPDOCS, false);
            if (!isHelpDocActivate)
            {
                _helpShowDocs.Visibility = Visibility.Collapsed;
            }
            if (!isHelpDocActivate)
            {
                __helpShowDocsAfter.Visibility = Visibility.Collapsed;
            }
            
            //Side Panel menu
            bool isSidePanelMenuActivate = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgMenuUsageEnum.MU_NWBCMENU_SIDEPANELMENU, false);
            if (!isSidePanelMenuActivate)
            {
                _sidePanel.Visibility = Visibility.Collapsed;
            }
        }

        /// <summary>
        /// Setting true while the field is false hooks the Window menu's opening to enable "new
        /// shell window" only when the virtual root has children, and collapses the flight recorder
        /// entry when FlightRecorderHelper.CanLoad is false. Setting false collapses the View,
        /// Logon and Window menus, the shortcuts entry and _additionalServerEntriesBefore. Neither
        /// direction restores visibility, and each false-to-true change adds another SubmenuOpened
        /// handler.
        /// </summary>
        internal bool IsInsideShellWindow
        {
            get { return _isInsideShellWindow; }
            set
            {
                if (value != _isInsideShellWindow && value)
                {
                    try
                    {
                        // The enablement is recomputed at each opening, so it follows the
                        // runtime's current children rather than the state at the moment the
                        // property was set.
                        _windowMenu.SubmenuOpened += (sender, args) => { _newShellWindow.IsEnabled = FederatedRuntime.VIRTUAL_ROOT.HasChildren; };

                        if (!FlightRecorderHelper.CanLoad())
                        {
                            _loadflightRecorder.Visibility = Visibility.Collapsed;
                        }
                    }
                    catch (Exception ough)
                    {
                        // Any failure while wiring these items is logged and the setter still goes
                        // on to store the new value.
                        Log.LogException(ough, "Failed to initialize ShellMenus");
                    }
                }

                if (!value)
                {
                    _viewMenu.Visibility = Visibility.Collapsed;
                    _logonMenu.Visibility = Visibility.Collapsed;
                    _windowMenu.Visibility = Visibility.Collapsed;
                    _helpShowShortCuts.Visibility = Visibility.Collapsed;
                    _additionalServerEntriesBefore.Visibility = Visibility.Collapsed;
                }
                _isInsideShellWindow = value;
            }
        }

        public Menu Menu
        {
            // Exposes the inner Menu control named _menuItself to owners of this control.
            get { return _menuItself; }
        }

        /// <summary>
        /// Change depending upon state of the current canvas/ Side panel.
        /// </summary>
        private void OnViewMenuSubmenuOpened(object sender, RoutedEventArgs e)
        {
            // SubmenuOpened is a routed event that bubbles up from nested items, so this check
            // lets only the opening of _viewMenu itself trigger the rebuild below.
            if (e.OriginalSource == _viewMenu)
            {
                // When nobody is logged in, the handler leaves the menu as it is, including
                // side-panel entries inserted on an earlier opening.
                if (!App.FederatedRuntime.IsLoggedIn())
                {
                    return;
                }
                // Refreshes the config-backed toggles, zoom presets and font-size checks before
                // the dynamic entries are rebuilt.
                InitConfigRelatedMenuEntries();

                // Falls back to the nearest CanvasWindow in the visual tree when no parent window
                // is found.
                var parentWindow = CoreUiUtil.GetParentWindow(this) ?? UiUtil.VisualAncestor<CanvasWindow>(this);
                // New entries are always inserted at index 0, so everything above the remembered
                // separator is dynamic. Example: with items [panelB, panelA, separator, static…],
                // the loop removes panelB and panelA until the separator reaches index 0, then the
                // separator itself is removed.
                if (_sidePanelsLastSeparator != null)
                {
                    // if last Separator is identified, remove all entries above 
                    while (_viewMenu.Items.IndexOf(_sidePanelsLastSeparator) != 0)
                    {
                        _viewMenu.Items.RemoveAt(0);
                    }
                    _viewMenu.Items.Remove(_sidePanelsLastSeparator);
                    _sidePanelsLastSeparator = null;
                }

                if (parentWindow != null)
                {
                    // handle canvas - specific sidepanel entries 
                    if (parentWindow is IContainSidePanel && parentWindow is ShellWindow)
                    {
                        ShellWindow window = parentWindow as ShellWindow;
                        // The stretch entry is visible exactly when the shell window reports
                        // CanStretch.
                        _stretchScreen.Visibility = window.CanStretch ? Visibility.Visible : Visibility.Collapsed;

                        IContainSidePanel sidepanelSupporter = parentWindow as IContainSidePanel;
                        // These early returns leave the whole handler, so the zoom block further
                        // down is skipped as well.
                        if ((parentWindow as ShellWindow).TabbedContainer == null) return;
                        TabbedViewModel tabVM = (parentWindow as ShellWindow).TabbedContainer.ViewModel;
                        if (tabVM == null) return;
                        MainCanvasContainer container = null;
                        IList<SidePanelModel> sidePanelCanvases = null;
                        SidePanelViewModel sPViewModel = sidepanelSupporter.GetSidePanelViewModel();

                        // Without a current tab both container and sidePanelCanvases stay null, so
                        // only the local panel group can be built below.
                        if (tabVM.CurrentTab != null)
                        {
                            container = tabVM.CurrentTab.FetchCanvasContainer();
                            // A side panel that was never loaded has no view model yet; then no
                            // canvas panels are listed.
                            sidePanelCanvases = sPViewModel?.GetSidePanelsForCanvas(container, false);
                        }

                        // Because every insert goes to index 0, the group built later ends up on
                        // top and each group appears in reverse order. Local panels L1, L2 then
                        // canvas panels C1, C2 give [C2, C1, level-2 separator, L2, L1, level-1
                        // separator, static items], and the level-1 separator is remembered for
                        // cleanup.
                        if (sPViewModel != null && sPViewModel.HasPanels)
                        {
                            if (sPViewModel.HasLocalPanels)
                            {
                                //create first seperator
                                Separator level1_separator = new Separator();
                                level1_separator.Style = (Style)level1_separator.FindResource("MenuSeparator");

                                _viewMenu.Items.Insert(0, level1_separator);
                                _sidePanelsLastSeparator = level1_separator;
                                CreateSubmenuForSidepanelsView(sPViewModel.LocalPanels, sPViewModel, sidepanelSupporter, _viewMenu);
                            }
                            if (container != null && sidePanelCanvases != null)
                            {
                                //create second seperator
                                Separator level2_separator = new Separator();
                                level2_separator.Style = (Style)level2_separator.FindResource("MenuSeparator");

                                _viewMenu.Items.Insert(0, level2_separator);
                                // When no local group was built, the level-2 separator is the
                                // lowest inserted item, so it becomes the cleanup boundary
                                // instead.
                                if (_sidePanelsLastSeparator == null)
                                {
                                    // if the first seperator was not created -> create second seperator as last seperator
                                    _sidePanelsLastSeparator = level2_separator;
                                }
                                CreateSubmenuForSidepanelsView(sidePanelCanvases, sPViewModel, sidepanelSupporter, _viewMenu);
                            }
                        }
                    }

                    //Zoomfactor
                    if (parentWindow is ShellWindow)
                    {
                        // Takes the container from TabbedContainer.GetCanvasContainer, not from
                        // CurrentTab as the side-panel block does, and reads the side panels with
                        // true as the second argument.
                        MainCanvasContainer container = (parentWindow as ShellWindow).TabbedContainer.GetCanvasContainer();
                        SidePanelViewModel zoomViewModel = ((IContainSidePanel)(parentWindow as ShellWindow).TabbedContainer).GetSidePanelViewModel();
                        IList<SidePanelModel> sidePanelCanvases = zoomViewModel != null ? zoomViewModel.GetSidePanelsForCanvas(container, true) : null;
                        // A main browser canvas takes precedence: the header and slider show its
                        // BrowserZoom, and PreventValueChangedEvent is raised only around this one
                        // slider assignment.
                        if (container.Canvas is ISapBrowserCanvas)
                        {
                            ISapBrowserCanvas browserCanvas = container.Canvas as ISapBrowserCanvas;
                            _zoom.Header = GetZoomHeaderValue(browserCanvas.BrowserZoom);
                            _zoomSlider.PreventValueChangedEvent = true;
                            _zoomSlider.Value = browserCanvas.BrowserZoom;
                            _zoomSlider.PreventValueChangedEvent = false;
                        }
                        else if (sidePanelCanvases != null && sidePanelCanvases.Count > 0)
                        {
                            foreach (SidePanelModel spModel in sidePanelCanvases)
                            {
                                if (spModel.IsVisible)
                                {
                                    PanelCanvasContainer panelContainer = spModel.FetchPanelCanvasContainer();
                                    if (panelContainer != null)
                                    {
                                        ISapBrowserCanvas browserCanvas = panelContainer.Canvas as ISapBrowserCanvas;
                                        if (browserCanvas != null)
                                        {
                                            _zoom.Header = GetZoomHeaderValue(browserCanvas.BrowserZoom);
                                            _zoomSlider.Value = browserCanvas.BrowserZoom;
                                        }
                                    }
                                }
                            }
                        }
                        else
                        {
                            // With no browser canvas at all, the header and slider fall back to
                            // the configured canvas zoom.
                            _zoom.Header = GetZoomHeaderValue();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Builds one checkable item per panel, checked when the panel is the current one and the
        /// side panel is open. Checking makes the panel current, expands the side panel if needed
        /// and focuses its host 150 ms later; unchecking collapses the whole side panel, not just
        /// that panel. Items under _viewMenu go to index 0 and so appear in reverse order; under
        /// any other parent they are appended.
        /// </summary>
        [SuppressMessage("Microsoft.Reliability", "CA2000:DisposeObjectsBeforeLosingScope", Justification = "Object is disposed with menu.")]
        private void CreateSubmenuForSidepanelsView(IEnumerable<SidePanelModel> sidepanelsForTab, SidePanelViewModel sPViewModel, IContainSidePanel window, MenuItem parent)
        {
            foreach (SidePanelModel spModel in sidepanelsForTab)
            {
                MenuItem item = CreateCommonMenuitem(false, spModel.Title);
                item.IsCheckable = true;
                if (sPViewModel.CurrentPanel == spModel && window.SidePanelState == SidePanelVisualState.Open)
                {
                    item.IsChecked = true;
                }
                item.Click += ((a,b) =>
                {
                    // A checkable MenuItem flips IsChecked before raising Click, so this tests the
                    // state the user just chose.
                    if (item.IsChecked)
                    {
                        sPViewModel.CurrentPanel = spModel;
                        if (window.SidePanelState != SidePanelVisualState.Open)
                        {
                            window.ExpandSidePanel(false);
                        }
                        // Focus is set after a 150 ms delay; it goes to the
                        // WindowsFormsHostExtended host when one exists, else to the remote
                        // browser host, and nothing happens if the container or renderer is
                        // missing.
                        UI.Thread.BeginRun((a2, b2) =>
                        {
                            SidepanelContainer sidepanelContainer = window.GetSidePanelContainer();
                            if (sidepanelContainer != null)
                            {
                                PanelCanvasContainer renderer = sidepanelContainer.GetCanvasContainer();
                                if (renderer != null)
                                {
                                    if (renderer.WinHost != null)
                                    {                                      
                                        ((WindowsFormsHostExtended)renderer.WinHost).Focus();                                    
                                    }
                                    else if (renderer.RemoteBrowserHost != null)
                                    {
                                        renderer.RemoteBrowserHost.Focus();
                                    }
                                }
                            }
                        }, 150, "Delay SetFocus");
                    }
                    else
                    {
                        window.CollapseSidePanel();
                    }
                });
                if (_viewMenu != parent)
                {
                    parent.Items.Add(item);
                }
                else
                {
                    parent.Items.Insert(0,item);
                }
                // Only panels of type NavigationNode carry a node, so only they get the
                // technical-info hover.
                if (spModel.Type == PanelType.NavigationNode)
                {
                    TechnicalInfo.DoInstallTechnicalInfo(item, spModel.Node);
                }
            }
        }

        /// <summary>
        /// Sets all strings to the language burnt in application registry.
        /// </summary>
        private void TranslateTexts()
        {
            using (new Footprint())
            {
                // RunOrBeginRun puts the whole pass on the UI thread, whether Refilled was raised
                // there or elsewhere. Every header goes through GetUnderscoredText so it gets an
                // access-key marker.
                UI.Thread.RunOrBeginRun((a, b) =>
                {
                    // Menu 
                    _menu.Header = "V"; 
                    _windowMenu.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_WINDOW_MENU));
                    _newShellWindow.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_WINDOW_MENU_NEW_SHELL));
                    _exitNwbc.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_WINDOW_MENU_EXIT_NWBC));

                    // Logon menu 
                    _logonMenu.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_LOGON_MENU));
                    _systemSelector.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_LOGON_MENU_SELECTOR));

                    // Settings menu
                    _personalizeMenu.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_SETTINGS_MENU));
                    _personalizeLayoutMenu.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_PERSONALIZE_LAYOUT_MENU));
                    _personalize.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_PERSONALIZE_MENU));
                    _connections.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_CONNECTIONS_MENU));
                    _systems.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_SYSTEMS_MENU));
                    _searchProviders.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_SEARCH_PROVIDERS_MENU));
                    _sidePanel.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_SIDE_PANEL_MENU));
                    _support.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_SUPPORT_MENU));
                    _personalizeWorkArea.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_PERSONALIZE_WORK_AREA_MENU));

                    //Help menu
                    _helpMenu.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_HELP_MENU));
                    _helpOnScreenExplanationsMenu.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_ON_SCREEN_EXPLANATIONS_MENU));
                    _helpLearningCenterMenu.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_LEARNING_CENTER_MENU));
                    _helpContactSupport.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_CONTACT_SUPPORT_MENU));
                    _helpLicenseAgreement.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_LICENSE_AGREEMENT_MENU));
                    _helpAbout.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_ABOUT_MENU));
                    _helpShowDocs.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_SHOW_DOCS));
                    _createSupportReportRegularMenu.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_SUPPORT_REPORT));

                    // Special menus 
                    _personalizeWorkArea.IsEnabled = App.FederatedRuntime.IsLoggedIn();
                    _personalizePortal.IsEnabled = App.FederatedRuntime.IsLoggedIn();
                    _helpShowShortCuts.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_SHOW_SHORTCUTS));
                    _helpTools.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_HELP_TOOLS));
                    _toolsPropertyCollector.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_HELP_TOOLS_PROPERTY_COLLECTOR));

                    // View menu 
                    _viewMenu.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_VIEW_MENU));
                    _fullScreen.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_SHOW_FULLSCREEN));
                    _resetZoom.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_VIEW_ZOOM_RESET_MENU));

                    // After the headers, the logon and server entries are rebuilt and automation
                    // IDs are assigned; this sequence reruns on every translation refill.
                    PopulateHelpLinks();

                    // Populate logon menu 
                    PopulateLogonItems();

                    // Populate server menu
                    PopulateServerMenuItems();
                    // Runs after the server rebuild, but server items made by CreateCommonMenuitem
                    // have an empty Name and are skipped; they keep the automation ID set from
                    // their text at creation.
                    PopulateAutomationIds(_menu.Items);
                });
            }
        }

        private void PopulateLogonItems()
        {
            // Without an active primary connection nothing is added. The count check keeps
            // repeated calls from adding duplicates: once recent systems were inserted, the menu
            // holds more than two items. If the recent-systems list was empty, a later call tries
            // again.
            if (FederatedRuntime.INSTANCE.ActivePrimaryConnection == null || _logonMenu.Items.Count > 2)
            {
                return;
            }

            // Asks for at most five recent systems and inserts them at indexes 0, 1, 2…, so they
            // keep the list's order above the menu's existing items.
            IList<IRecentSystem> recentSystems = FederatedRuntime.INSTANCE.RecentSystemsManager.GetRecentSystems(5);
            var cnt = 0;
            foreach (IRecentSystem recentSystem in recentSystems)
            {
                _logonMenu.Items.Insert(cnt, CreateLogonMenuItem(recentSystem));
                cnt++;
            }
        }

        private MenuItem CreateLogonMenuItem(IRecentSystem system)
        {
            // Shown checked only when its ServiceGuid equals the GUID of the active primary
            // connection's landscape service; the header is the plain service name, without an
            // access key.
            MenuItem menuItem = CreateCommonMenuitem(false, system.ServiceName);
            menuItem.IsCheckable = true;
            menuItem.IsChecked = false;
            if (FederatedRuntime.INSTANCE.ActivePrimaryConnection != null && FederatedRuntime.INSTANCE.ActivePrimaryConnection.LandscapeService != null && FederatedRuntime.INSTANCE.ActivePrimaryConnection.LandscapeService.GUID == system.ServiceGuid)
            {
                menuItem.IsChecked = true;
            }

            menuItem.Click += ((sender, e) =>
            {
                // Marking the event handled stops it from bubbling to parent items.
                e.Handled = true;
                using (new Footprint("Logon MenuItem triggered", "connectionName=", system.ServiceName))
                {
                    // Starts a second process of the application's own main executable with a
                    // connection-id argument; the current instance keeps its connection.
                    Module mainModule = SystemUtil.GetMainAssembly().ManifestModule;
                    var myExecutable = mainModule.FullyQualifiedName;
                    var guid = system.ServiceGuid;
                    SystemUtil.StartProcessWithoutExceptions(myExecutable, "/connectionid=" + guid);
                    // The click has just toggled the item on; when the chosen system is not the
                    // active one, it is unchecked again, so the check keeps reflecting only the
                    // active connection.
                    if (FederatedRuntime.INSTANCE.ActivePrimaryConnection != null && 
                        FederatedRuntime.INSTANCE.ActivePrimaryConnection.LandscapeService != null &&
                        FederatedRuntime.INSTANCE.ActivePrimaryConnection.LandscapeService.GUID != system.ServiceGuid)
                    {
                        menuItem.IsChecked = false;
                    }

                }
            });
            return menuItem;
        }

        private void InitConfigRelatedMenuEntries()
        {
            // A FioriConnection hides the technical-names toggle; for any other connection the
            // toggle gets its header and its check from SHOW_T_CODES_ON_NAVI.
            if (App.FederatedRuntime.ActivePrimaryConnection is FioriConnection)
            {
                _showTrCodes.Visibility = Visibility.Collapsed;
            }
            else
            {
                _showTrCodes.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_SHOW_TECHNICAL_NAMES));
                _showTrCodes.IsChecked = (bool) NwbcConfiguration.Instance.GetSinglePropertyValue(CfgEnums.SHOW_T_CODES_ON_NAVI);
            }

            // The tabbed-browsing flag only hides the separate-row toggle; its header and check
            // state are still set below in either case.
            if (!(bool)NwbcConfiguration.Instance.GetSinglePropertyValue(CfgMenuUsageEnum.MU_PERSONALIZATIONMENU_TABBEDBROWSING, false))
            {
                _showTabsOnSeparateRow.Visibility = Visibility.Collapsed;
            }
            _showTabsOnSeparateRow.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_SHOW_TABS_ON_SEPARATE_ROW));
            _showTabsOnSeparateRow.IsChecked = (bool)NwbcConfiguration.Instance.GetSinglePropertyValue(CfgPropertiesNwbcOther.LINEBREAK_FOR_TABS);
            
            _showTabsPreview.Header = GetUnderscoredText(Translation.Get(NwbcTextID.SH_SHELL_TASKBAR_TAB_PREVIEWS));
            _showTabsPreview.IsChecked = (bool)NwbcConfiguration.Instance.GetSinglePropertyValue(CfgPropertiesNwbcOther.SHOW_WINDOW_PREVIEW);
            
            //Set Zoom/Fontsize menues from config properties
            _fontSize.Header = GetUnderscoredText(Translation.Get(NwbcTextID.TXT_NWBC_PROPERTY_SHELL_MENU_CANVAS_FONT_SIZE));
            // Left-to-right gives headers such as "50%", right-to-left "%50"; OnZoomClicked strips
            // "%" before parsing, so both forms yield 50.
            _zoom50.Header = App.FlowDirection == FlowDirection.LeftToRight ? (50 + "%") : ("%" + 50);
            _zoom75.Header = App.FlowDirection == FlowDirection.LeftToRight ? (75 + "%") : ("%" + 75);
            _zoom100.Header = App.FlowDirection == FlowDirection.LeftToRight ? (100 + "%") : ("%" + 100);
            _zoom125.Header = App.FlowDirection == FlowDirection.LeftToRight ? (125 + "%") : ("%" + 125);
            _zoom150.Header = App.FlowDirection == FlowDirection.LeftToRight ? (150 + "%") : ("%" + 150);
            _zoom200.Header = App.FlowDirection == FlowDirection.LeftToRight ? (200 + "%") : ("%" + 200);
            _zoom400.Header = App.FlowDirection == FlowDirection.LeftToRight ? (400 + "%") : ("%" + 400);

            // Compares the underscored configured value with each underscored header and checks
            // the matching item. Example: "Larger" becomes "_Larger" and checks the item whose
            // translated header becomes "_Larger". Checks are only ever set to true here, never
            // cleared.
            string currFontSize = GetUnderscoredText(GetFontSizeValue());
            _fontSizeLargest.Header = GetUnderscoredText(Translation.Get(NwbcTextID.TXT_NWBC_PV_RT_CANVASE_FONTSIZE_LARGEST));
            if (currFontSize.Equals(_fontSizeLargest.Header))
            {
                _fontSizeLargest.IsChecked = true;
            }
            _fontSizeLarger.Header = GetUnderscoredText(Translation.Get(NwbcTextID.TXT_NWBC_PV_RT_CANVASE_FONTSIZE_LARGER));
            if (currFontSize.Equals(_fontSizeLarger.Header))
            {
                _fontSizeLarger.IsChecked = true;
            }
            _fontSizeMedium.Header = GetUnderscoredText(Translation.Get(NwbcTextID.TXT_NWBC_PV_RT_CANVASE_FONTSIZE_MEDIUM));
            if (currFontSize.Equals(_fontSizeMedium.Header))
            {
                _fontSizeMedium.IsChecked = true;
            }
            _fontSizeSmaller.Header = GetUnderscoredText(Translation.Get(NwbcTextID.TXT_NWBC_PV_RT_CANVASE_FONTSIZE_SMALLER));
            if (currFontSize.Equals(_fontSizeSmaller.Header))
            {
                _fontSizeSmaller.IsChecked = true;
            }
            _fontSizeSmallest.Header = GetUnderscoredText(Translation.Get(NwbcTextID.TXT_NWBC_PV_RT_CANVASE_FONTSIZE_SMALLEST));
            if (currFontSize.Equals(_fontSizeSmallest.Header))
            {
                _fontSizeSmallest.IsChecked = true;
            }
        }

        private string GetZoomHeaderValue(int zoomvalue)
        {
            // Checks the preset matching the value and returns the label followed by the value.
            // Example: 125 checks _zoom125 and yields the label plus "(125%)". A preset only sets
            // its own item; any other value, such as 110, clears all seven presets.
            string zoomHeaderText = GetUnderscoredText(Translation.Get(NwbcTextID.TXT_NWBC_PROPERTY_SHELL_MENU_FONT_ZOOM));
            switch (zoomvalue) { 
                case 50:
                    _zoom50.IsChecked = true;
                    break;
                case 75:
                    _zoom75.IsChecked = true;
                    break;
                case 100:
                    _zoom100.IsChecked = true;
                    break;
                case 125:
                    _zoom125.IsChecked = true;
                    break;
                case 150:
                    _zoom150.IsChecked = true;
                    break;
                case 200:
                    _zoom200.IsChecked = true;
                    break;
                case 400:
                    _zoom400.IsChecked = true;
                    break;
                default:
                    //Custom entry
                    _zoom50.IsChecked = false;
                    _zoom75.IsChecked = false;
                    _zoom100.IsChecked = false;
                    _zoom125.IsChecked = false;
                    _zoom150.IsChecked = false;
                    _zoom200.IsChecked = false;
                    _zoom400.IsChecked = false;
                    break;
            }
            return zoomHeaderText + "(" + zoomvalue + "%)";
        }

        private string GetZoomHeaderValue()
        {
            // Reads the configured canvas zoom, keeps 100 when conversion throws and hands the
            // result on. Convert.ToInt32 returns 0 for null, so a null setting gives 0, not 100.
            // The slider is assigned here without PreventValueChangedEvent.
            object value = NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgGenProperties.CANVAS_ZOOM, false);
            int zoom = 100;
            try
            {
                zoom = Convert.ToInt32(value);
            }
            catch (Exception e)
            {
                DebugUtil.IgnoreException(e, "Conversion failed: " + value);
            }
            _zoomSlider.Value = zoom;
            return GetZoomHeaderValue(zoom);
        }

        private static string GetFontSizeValue()
        {
            try
            {
                // A stored value that is not a string makes the cast throw, and the method returns
                // an empty string; GetUnderscoredText then turns that into "_".
                return (string)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgGenProperties.CANVAS_FONTSIZE, false);
            }
            catch (Exception e)
            {
                DebugUtil.IgnoreException(e, "Cast to string failed");
                return "";
            }
        }

        internal static void PopulateAutomationIds(ItemCollection items)
        {
            // Sets AutomationId to "_" plus Name on every named MenuItem and recurses only into
            // named items; separators and other non-MenuItem entries are skipped.
            foreach (object item in items)
            {
                MenuItem menuItem = item as MenuItem;
                if (menuItem != null && menuItem.Name != String.Empty)
                {
                    AutomationProperties.SetAutomationId(menuItem, "_" + menuItem.Name);
                    if (menuItem.Items.Count > 0)
                    {
                        PopulateAutomationIds(menuItem.Items);
                    }
                }
            }
        }

        private static string CalculatePath(Node node)
        {
            // Walks up to the root and joins display names with the separator. Example: node C
            // under B under A gives "C|", then "B|C|", then "A|B|C|", returned as "|A|B|C|". It
            // pairs with the MenuItem overload so that tree nodes and existing items can be
            // matched by path.
            string path = "";
            while (node != null)
            {
                path = node.DisplayName + PATH_SEPARATOR + path;
                node = node.Parent;
            }
            return PATH_SEPARATOR + path;
        }

        private static string CalculatePath(MenuItem node)
        {
            // Same format as the Node overload, built from headers and logical MenuItem ancestors,
            // so an item under an item under the top menu item yields three segments.
            string path = "";
            while (node != null)
            {
                //it is not necessary to discern Header being a node.DisplayName (plain text) and an AccessText
                path = node.Header + PATH_SEPARATOR + path;
                node = UiUtil.LogicalAncestor<MenuItem>(node);
            }
            return PATH_SEPARATOR + path;
        }

        private void IndexItemsRecursively(Dictionary<string, MenuItem> displayNameToMenuItem,
                                           ItemCollection collection)
        {
            // Maps the path of every MenuItem at any depth to the item; when two items share a
            // path, the later one overwrites the earlier.
            foreach (object item in collection)
            {
                MenuItem menuItem = item as MenuItem;
                if (menuItem != null)
                {
                    displayNameToMenuItem[CalculatePath(menuItem)] = menuItem;
                    IndexItemsRecursively(displayNameToMenuItem, menuItem.Items);
                }
            }
        }

        const string PATH_SEPARATOR = "|";

        /// <summary>
        /// Clears the old server items and, inside a shell window, rebuilds entries from the menu,
        /// help and personalization trees. Menu-tree nodes whose path matches an existing item
        /// reuse that item, which is not tracked and so survives later clears; only children added
        /// under it are tracked. Unmatched nodes are appended to the top menu.
        /// </summary>
        private void PopulateServerMenuItems()
        {
            using (new Footprint())
            {
                // Clearing runs before the shell-window check, so leaving the shell window still
                // removes entries added earlier.
                ClearServerMenuItems();

                if (!IsInsideShellWindow)
                {
                    return;
                }

                var pathToItem = new Dictionary<string, MenuItem>();
                IndexItemsRecursively(pathToItem, _menu.Items);

                Node menuTree = App.FederatedRuntime.MenuTree;
                if (menuTree != null)
                {

                    // Only the first level of each tree is filtered with these flags here;
                    // AddChildMenuItems applies the same flags at every deeper level.
                    foreach (Node child in menuTree.FilterChildren(FilterFlags.OnlyFavorites | FilterFlags.OnlyInvisibleServerNodes))
                    {
                        string name = CalculatePath(child);
                        MenuItem menuItem;
                        if (!pathToItem.TryGetValue(name, out menuItem))
                        {
                            menuItem = CreateServerMenuItem(child);
                            _menu.Items.Add(menuItem);
                        }
                        // Children are added only when the node reports them as already loaded;
                        // below that level AddChildMenuItems recurses without this check.
                        if (child.ChildrenLoaded)
                        {
                            AddChildMenuItems(menuItem, child.FilterChildren(FilterFlags.OnlyFavorites | FilterFlags.OnlyInvisibleServerNodes));
                        }
                    }

                    // Removing and re-adding the Window and Help menus moves them behind any
                    // appended server items, so they stay last.
                    _menu.Items.Remove(_windowMenu);
                    _menu.Items.Remove(_helpMenu);

                    _menu.Items.Add(_windowMenu);
                    _menu.Items.Add(_helpMenu);

                }

                Node helpTree = App.FederatedRuntime.HelpTree;
                if (helpTree != null)
                {
                    // Help nodes are inserted one after another behind
                    // _additionalServerEntriesAfter, keeping their order; if that item is not
                    // found, IndexOf gives -1 and insertion starts at index 0.
                    int insertIndex = _helpMenu.Items.IndexOf(_additionalServerEntriesAfter) + 1;
                    var nodes = helpTree.FilterChildren(FilterFlags.OnlyFavorites | FilterFlags.OnlyInvisibleServerNodes);
                    foreach (Node child in nodes)
                    {
                        MenuItem menuItem = CreateServerMenuItem(child);
                        _helpMenu.Items.Insert(insertIndex, menuItem);
                        if (child.ChildrenLoaded)
                        {
                            AddChildMenuItems(menuItem, child.FilterChildren(FilterFlags.OnlyFavorites | FilterFlags.OnlyInvisibleServerNodes));
                        }
                        insertIndex++;
                    }
                    // When at least one help node was added, the separator behind them is shown;
                    // with none it keeps its current visibility.
                    if (nodes.Count > 0)
                    {
                        if (IsInsideShellWindow)
                        {
                            _additionalServerEntriesAfter.Visibility = Visibility.Visible;
                        }
                        else
                        {
                            _additionalServerEntriesBefore.Visibility = Visibility.Visible;
                            _additionalServerEntriesAfter.Visibility = Visibility.Collapsed;
                        }
                    }
                }


                Node personalizationTree = App.FederatedRuntime.PersonalizationTree;
                if (personalizationTree != null)
                {
                    // Personalization nodes are appended at the end of the Personalize menu, and
                    // __advancedAfter is made visible only when there is at least one.
                    IList<Node> children = personalizationTree.FilterChildren(FilterFlags.OnlyFavorites | FilterFlags.OnlyInvisibleServerNodes);
                    if (children.Count > 0)
                    {
                        __advancedAfter.Visibility = Visibility.Visible;

                        foreach (Node child in children)
                        {
                            MenuItem menuItem = CreateServerMenuItem(child);
                            _personalizeMenu.Items.Add(menuItem);
                            if (child.ChildrenLoaded)
                            {
                                AddChildMenuItems(menuItem, child.FilterChildren(FilterFlags.OnlyFavorites | FilterFlags.OnlyInvisibleServerNodes));
                            }
                        }
                    }
                }
            }
        }

        private MenuItem CreateServerMenuItem(Node node)
        {
            // The click navigates to the node in the default navigation mode and marks the event
            // handled, so parent items do not also react.
            MenuItem menuItem = CreateCommonMenuitem(false, node.DisplayName);
            menuItem.Click += ((sender, e) =>
                                   {
                                       e.Handled = true;
                                       using (new Footprint("Server MenuItem triggered", "displayName=", node.DisplayName, " url=", node.Url))
                                       {
                                           App.Current.NavigationController.Navigate(
                                               new NavigationContext(node)
                                               {
                                                   NavigationMode = LsapiNavMode.Default
                                               });
                                       }
                                   });

            TechnicalInfo.DoInstallTechnicalInfo(menuItem, node);

            // Every created item is tracked, children included, so ClearServerMenuItems can detach
            // the whole tree item by item.
            _serverMenuItems.Add(menuItem);
            return menuItem;
        }

        private void AddChildMenuItems(MenuItem parentMenuItem, IList<Node> childNodes)
        {
            // Depth first: each child is added to its parent and then receives its own filtered
            // children, to any depth.
            foreach (Node child in childNodes)
            {
                MenuItem childMenuItem = CreateServerMenuItem(child);
                parentMenuItem.Items.Add(childMenuItem);
                AddChildMenuItems(childMenuItem, child.FilterChildren(FilterFlags.OnlyFavorites | FilterFlags.OnlyInvisibleServerNodes));
            }
        }

        private void ClearServerMenuItems()
        {
            // Each item is removed from its logical ItemsControl parent; a failure, such as an
            // item with no parent, is logged and the loop continues with the next item.
            foreach (MenuItem item in _serverMenuItems)
            {
                try
                {
                    ItemsControl parent = UiUtil.LogicalAncestor<ItemsControl>(item);
                    parent.Items.Remove(item);
                }
                catch (Exception ex)
                {
                    Log.LogException(ex, "Failed to clean server menu item: " + item.Header);
                }
            }
            // The list is emptied even when some removals failed.
            _serverMenuItems.Clear();
        }

        private void PopulateHelpLinks()
        {
        }

        private void OnPersonalizeWorkAreaClicked(object sender, RoutedEventArgs e)
        {
            using (new Footprint())
            {
                // Only a CanvasWindow with a canvas container acts on this; in any other window
                // the click does nothing.
                Window w = CoreUiUtil.GetParentWindow(this);
                if (w is CanvasWindow)
                {
                    CanvasWindow cw = w as CanvasWindow;
                    if (cw.CanvasContainer == null)
                        return;
                    cw.CanvasContainer.PersonalizeWorkArea();
                }
            }
        }

        private void OnHelpMenuItemClicked(object sender, RoutedEventArgs e)
        {
            using (new Footprint())
            {
                // Same pattern as the work-area handler: only a CanvasWindow with a container
                // shows help.
                Window w = CoreUiUtil.GetParentWindow(this);
                if (w is CanvasWindow)
                {
                    CanvasWindow cw = w as CanvasWindow;
                    if (cw.CanvasContainer == null)
                        return;
                    cw.CanvasContainer.Help();
                }
            }
        }


        private void OnAboutClicked(object sender, RoutedEventArgs e)
        {
            ShowAbout(false);
        }

        
        internal void ShowAbout(bool logoClicked)
        {
            using (new Footprint())
            {
                // Shows the about box modally, owned by the parent window and titled with the
                // translated about text.
                AboutBox dialog = new AboutBox();
                dialog.Owner = CoreUiUtil.GetParentWindow(this);
                dialog.SetTitle(Translation.Get(NwbcTextID.SH_ABOUT_MENU));
                dialog.ShowDialog();
            }
        }

        internal static MenuItem CreateHeaderItem(bool withAccelerators, string title, bool isBelize = false)
        {
            // A disabled item styled as a heading: category text color, normal font for the
            // isBelize variant and oblique otherwise, and a negative left margin. The font-size
            // resource must hold a double for the unboxing cast to succeed.
            MenuItem menuItem = CreateCommonMenuitem(withAccelerators, title, true);
            menuItem.IsEnabled = false;
            var color = (SolidColorBrush)App.Current.Resources["sapLaunchCategoryTextColor"];
            menuItem.Foreground = color;
            menuItem.FontStyle = isBelize ? FontStyles.Normal : FontStyles.Oblique;
            menuItem.FontSize = (double)App.Current.Resources["sapLaunchHeaderFontSize"];
            menuItem.Margin = new Thickness(-7, 10, 0, 0);
            return menuItem;
        }

        internal static MenuItem CreateHeaderItem(bool withAccelerators, NwbcTextID textId)
        {
            return CreateHeaderItem(withAccelerators, Translation.Get(textId));
        }

        private static string GetUnderscoredText(string text)
        {
            // Adds a leading underscore, the access-key marker, only when the text has none
            // anywhere. "Edit" becomes "_Edit", while "Save_As" and "_File" stay unchanged. A null
            // text throws.
            if (!text.StartsWith("_") && !text.Contains("_"))
            {
                return "_" + text;
            }
            return text;
        }

        internal static MenuItem CreateCommonMenuitem(bool withAccelerators, string text)
        {
            return CreateCommonMenuitem(withAccelerators, text, false);
        }


        internal static MenuItem CreateCommonMenuitem(bool withAccelerators, string text, bool header)
        {
            // With accelerators the header is an AccessText capped at 500 units wide whose
            // underscored text supplies the access key; otherwise the header is the plain string.
            // The AutomationId is always the raw text, and header items get no accelerator key.
            var menuItem = new MenuItem();
            if (withAccelerators)
            {
                AccessText accessText = new AccessText
                {                    
                    MaxWidth = 500,
                    HorizontalAlignment = HorizontalAlignment.Left, 
                    Text = GetUnderscoredText(text) 
                };
                menuItem.Header = accessText;
                // On a freshly created item InputGestureText is still empty, so the automation
                // name is the underscored text followed by a space.
                AutomationProperties.SetName(menuItem, accessText.Text + " " + menuItem.InputGestureText);
            }
            else
            {
                menuItem.Header = text;
            }

            MenuItemBehavior.SetRecognizeAccessKey(menuItem, withAccelerators);

            AutomationProperties.SetAutomationId(menuItem, text);
            if (!header)
            {
                AutomationProperties.SetAcceleratorKey(menuItem, menuItem.InputGestureText);
            }

            return menuItem;
        }


        private static MenuItem CreateMenuItemForShowCancasExternally(TabModel tab)
        {
            // The tab travels in Tag, because the shared static click handler has no other way to
            // know which tab the item stands for.
            MenuItem item = CreateCommonMenuitem(true, tab.Title);
            item.Tag = tab;
            item.Click += OnShowCanvasInExternalBrowser;
            return item;
        }

        private void OnFlightRecorder(object sender, RoutedEventArgs e)
        {
            FlightRecorderHelper.Start();
        }

        private void OnSystemInformation(object sender, RoutedEventArgs e)
        {
            using (new Footprint())
            {
                // Runs the installation consistency check with false before building the popup.
                InstallationConsistency.CheckInstallationConsistency(false);

                string SAVE = Translation.Get(NwbcTextID.SH_SAVETODISK);
                PopupWindow popup = new PopupWindow();
                popup.SizeToContent = SizeToContent.Manual;
                popup.Owner = ShellWindow;
                popup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                SystemInformationCanvas systemInfosCanvas = new SystemInformationCanvas();
                popup.CanvasGrid.Children.Add(systemInfosCanvas);

                // The save button opens a file dialog and leaves the popup open; any other button
                // closes it.
                PopupBase.ButtonPressed buttonPressed = new PopupBase.ButtonPressed(pressedButton =>
                {
                    if (pressedButton == SAVE)
                    {
                        SaveFileDialog dlg = new SaveFileDialog();
                        DateTime dt = DateTime.Now;
                        // The suggested file name is the year as four digits followed by two-digit
                        // month, day, hour, minute and second, formatted from the current local
                        // time.
                        String timestamp = String.Format("{0:d4}{1:d2}{2:d2}_{3:d2}{4:d2}{5:d2}", dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second);
                        dlg.FileName = "NWBC_" + timestamp + ".xls";
                        dlg.FileOk += ((a, b) =>
                        {
                            try
                            {
                                // The content is written as plain text with a timestamp header
                                // even though the suggested extension is .xls; a write failure is
                                // only logged.
                                File.WriteAllText(dlg.FileName, "======= " + System.DateTime.Now + " =======\r\nSAP Business Client\r\n\r\n\r\n" + systemInfosCanvas.SystemInfos);
                            }
                            catch (Exception eee)
                            {
                                Log.LogException(eee, "Failed to dump system infos to file");
                            }
                        });
                        dlg.ShowDialog();
                    }
                    else
                    {
                        popup.JustClose(true);
                    }
                });

                string close = Translation.Get(NwbcTextID.SH_OK_BUTTON);
                string[] buttons = { SAVE, close };
                popup.InitButtons(buttonPressed, close, buttons);

                popup.SetTitle("System Information");

                // On every size change, after 50 ms the popup is moved to make it completely
                // visible.
                popup.SizeChanged += (new SizeChangedEventHandler(delegate(object source, SizeChangedEventArgs sizeArgs)
                {
                    UI.Thread.BeginRun((taskState, args) =>
                    {
                        UiUtil.EnsureCompletelyVisible(popup);
                    }, 50);
                }));

                popup.ShowDialog();
            }
        }

        private void OnCollectGarbage(object sender, RoutedEventArgs e)
        {
            using (new Footprint())
            {
                SystemUtil.GarbageCollect();
            }
        }

        private void OnReloadNavTree(object sender, RoutedEventArgs e)
        {
            using (new Footprint())
            {
                HttpConnection connection = App.FederatedRuntime.ActivePrimaryConnection as HttpConnection;
                // Only an HttpConnection whose IsFiori is false reloads; system info is reset
                // before the navigation tree reload, and any other connection gets a warning
                // balloon instead.
                if (connection != null && !connection.IsFiori)
                {
                    connection.ResetSystemInfo();
                    connection.ReloadNavigationTree();
                    uiutil.implementation.NwbcTrayIcon.INSTANCE.ShowBalloon(System.Windows.Forms.ToolTipIcon.None, "Reload in progress...", "", null);
                }
                else
                {
                    uiutil.implementation.NwbcTrayIcon.INSTANCE.ShowBalloon(System.Windows.Forms.ToolTipIcon.Warning, "Reload skipped", "Primary connection is not Nwbc or Portal Connection", null);
                }
            }
        }

        private static void OnShowCanvasInExternalBrowser(object sender, RoutedEventArgs e)
        {
            using (new Footprint())
            {
                MenuItem item = (MenuItem)sender;
                TabModel tab = (TabModel)item.Tag;
                // Ends quietly when the tab has no canvas container or the container's URL is
                // unset.
                MainCanvasContainer container = tab.FetchCanvasContainer();
                if(container == null)
                { return; }                

                String url = container.CurrentUrl;

                if (!url.IsSet())
                {
                    return;
                }

                // The URL first loses its client window id and gains the user, then loses the
                // session parameters, before opening in the default browser.
                url = StripClientWindowIdAndAddUser(url);
                url = StripSessionSpecificStuff(url);

                uiutil.implementation.ProcessUtil.StartUrlInDefaultBrowser(url);
            }
        }

        internal static string StripClientWindowIdAndAddUser(string url)
        {
            if (!url.IsSet())
            {
                return url;
            }

            // The position of "?" is taken before any stripping and later decides whether the user
            // part starts with "&" or "?".
            int nextParameterPos = url.IndexOf('?');
            int clientWindowIdPos = url.IndexOf("ClientWindowID=");
            // Removes from "ClientWindowID=" up to the next "&", or to the end. Example:
            // "h/p?a=1&ClientWindowID=7&b=2" becomes "h/p?a=1&&b=2"; "h/p?ClientWindowID=7"
            // becomes "h/p?". A match at index 0 is not removed.
            if (clientWindowIdPos > 0)
            {
                int ampPos = url.IndexOf('&', clientWindowIdPos);
                if (ampPos > 0)
                {
                    url = url.Substring(0, clientWindowIdPos) + url.Substring(ampPos);
                }
                else
                {
                    url = url.Substring(0, clientWindowIdPos);
                }
            }

            string user  = FederatedRuntime.INSTANCE.ActivePrimaryLogonUser;
            // With a user set, HTTP connections get sap-user and sap-client, any other type gets
            // j_user and j_username. Continuing the example:
            // "h/p?a=1&&b=2&sap-user=U&sap-client=C". This branch reads ActivePrimaryConnection
            // without a null check.
            if (user.IsSet())
            {
                url += nextParameterPos > 0 ? "&" :"?";

                if (FederatedRuntime.INSTANCE.ActivePrimaryConnection.Type == ConnectionType.HTTP)
                {
                    url = url + "sap-user=" + user + "&sap-client=" + FederatedRuntime.INSTANCE.ActivePrimaryConnection.Client;
                }
                else
                {
                    url = url + "j_user=" + user + "&j_username=" + user;
                }
            }
            return url;
        }

        private static string StripSessionSpecificStuff(string url)
        {
            if (!url.IsSet())
            {
                return url;
            }

            // Each session parameter name is handed to UiUtil.RemovePattern together with a
            // terminating character, "?" for the first and "&" for the others.
            url = UiUtil.RemovePattern(url, "sap-ext-sid=", "?");
            url = UiUtil.RemovePattern(url, "sap-ep-tstamp=", "&");
            url = UiUtil.RemovePattern(url, "sap-wd-tstamp=", "&");
            url = UiUtil.RemovePattern(url, "sap-nwbc-context=", "&");
            return url;
        }

        private void OnCopyDirectStartupUrls(object sender, RoutedEventArgs e)
        {
            using (new Footprint())
            {
                String urls = GetDirectStartupUrls();
                // Puts the text built by GetDirectStartupUrls on the clipboard, replacing its
                // content.
                Clipboard.SetText(urls);
            }
        }

        internal static string GetDirectStartupUrls()
        {
            StringBuilder sb = new StringBuilder();
            // For every tab of every open shell window, emits the title, its direct startup URL
            // and a blank line, e.g. "Orders", its URL, "", then the next tab.
            foreach (ShellWindow window in ShellWindow.__openShellWindows)
            {
                foreach (TabModel tab in window._tabbedContainer.ViewModel.Tabs)
                {
                    sb.AppendLine(tab.Title);
                    String url = App.GetDirectStartupUrl(tab);
                    sb.AppendLine(url);
                    sb.AppendLine();
                }
            }

            return sb.ToString();
        }

        private void OnShowInExternalBrowser(object sender, RoutedEventArgs e)
        {
            using (new Footprint())
            {
                string url;
                // A Node stored in _personalizePortal.Tag is opened with its URL unchanged;
                // otherwise the active primary connection URL is stripped and extended like the
                // canvas URLs.
                if (_personalizePortal.Tag is Node)
                {
                    url = (_personalizePortal.Tag as Node).Url;
                }
                else
                {
                    url = App.FederatedRuntime.ActivePrimaryConnectionUrl;
                    url = StripClientWindowIdAndAddUser(url);
                    url = StripSessionSpecificStuff(url);
                }

                uiutil.implementation.ProcessUtil.StartUrlInIE(url);
            }
        }

        private void OnCheckInstallation(object sender, RoutedEventArgs e)
        {
            InstallationConsistency.CheckInstallationConsistency(true);
        }

        private void ExtendedSupportabilityEnabler(object sender, RoutedEventArgs e)
        {
            // Only the opening of the Help menu itself counts, not bubbled openings of nested
            // items.
            if (e.OriginalSource == _helpMenu)
            {
                bool loggedIn = App.FederatedRuntime.IsLoggedIn();
                bool sapGui = App.FederatedRuntime.ActivePrimaryConnection is SapGuiConnection;
                // Holding either Ctrl key while the Help menu opens is what shows the extended
                // supportability items and the tools.
                bool ctrlDown = Keyboard.IsKeyDown(Key.LeftCtrl) | Keyboard.IsKeyDown(Key.RightCtrl);

                Visibility visiblity = ctrlDown ? Visibility.Visible : Visibility.Collapsed;
                // Both items get the same visibility; the configuration flags below can only
                // collapse them further.
                _extendedSupportabilityItems.Visibility = _helpTools.Visibility = visiblity;
                
                // hide extended supportability
                bool isExtendedSupportabilityMenuActivate = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgMenuUsageEnum.MU_NWBCMENU_EXTENDED_SUPPORTABILITY, false);
                if (!isExtendedSupportabilityMenuActivate)
                {
                    _extendedSupportabilityItems.Visibility = Visibility.Collapsed;
                }
                // hide tools
                bool isToolsMenuActivate = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgMenuUsageEnum.MU_NWBCMENU_TOOLS, false);
                if (!isToolsMenuActivate)
                {
                    _helpTools.Visibility = Visibility.Collapsed;
                }
                // The registry-config tool entry follows the SHOW_REG_CONFIG_TOOL entry on every
                // opening, independent of Ctrl.
                if (ConfigManager.Instance.ReadValue<bool>(ConfigEntry.SHOW_REG_CONFIG_TOOL))
                {
                    _toolsRegConfig.Visibility = Visibility.Visible;
                }else
                {
                    _toolsRegConfig.Visibility = Visibility.Collapsed;
                }
                // if we have a GUI connection: disable menues that would lead to hanging IE
                // We can't query the active connection type with %_CUP_%. Neither can we
                // query the portal URL. $%_CUP_% would not work as the business client connects to localhost
                if (sapGui)
                {
                    // For a SapGuiConnection these items are disabled; nothing in this method
                    // enables them again.
                    _showApiPage.IsEnabled = false;
                    _showLaunchPage.IsEnabled = false;
                    _showCanvasInExternalBrowser.IsEnabled = false;
                    _startShellInExternalBrowser.IsEnabled = false;
                    _copyStartUpUrl.IsEnabled = false;
                    _reloadNavTree.IsEnabled = false;
                    _deleteIECahce.IsEnabled = false;
                    _invalidateNavTree.IsEnabled = false;
                    _toolsBrowserDevTools.Visibility = Visibility.Collapsed;
                    _spTools.IsEnabled = false;
                }
                if (!loggedIn)
                {
                    // Without a login the browser-related items and the tools are collapsed,
                    // overriding the Ctrl result; nothing here makes them visible again.
                    _showApiPage.Visibility = Visibility.Collapsed;
                    _showLaunchPage.Visibility = Visibility.Collapsed;
                    _showCanvasInExternalBrowser.Visibility = Visibility.Collapsed;
                    _startShellInExternalBrowser.Visibility = Visibility.Collapsed;
                    _copyStartUpUrl.Visibility = Visibility.Collapsed;
                    _separatorAfterCopyStartUpUrl.Visibility = Visibility.Collapsed;
                    _helpTools.Visibility = Visibility.Collapsed;
                }
                if (ctrlDown)
                {
                    if (loggedIn)
                    {
                        // With Ctrl held and a login, the external-canvas submenu is rebuilt from
                        // every tab of every open shell window, leaving out tabs whose node URL
                        // starts with "res:" in any letter case.
                        _showCanvasInExternalBrowser.Items.Clear();

                        foreach (ShellWindow window in ShellWindow.__openShellWindows)
                        {
                            foreach (TabModel tab in window._tabbedContainer.ViewModel.Tabs)
                            {
                                //viewer tabs cannot start separately
                                if (!tab.NavigationContext.Node.Url.ToLower().StartsWith("res:"))
                                {
                                    _showCanvasInExternalBrowser.Items.Add(CreateMenuItemForShowCancasExternally(tab));
                                }                                
                            }
                        }
                    }

                    // The troubleshooting entry needs an HTTP primary connection and a
                    // troubleshooting URL; the invalidate entry needs only the HTTP connection.
                    _showTroubleshootingUrl.Visibility = IsConnectedToAbap() && GetTroubleshootUrl().IsSet()
                                                             ? Visibility.Visible
                                                             : Visibility.Collapsed;
                    _invalidateNavTree.Visibility = IsConnectedToAbap() ? Visibility.Visible : Visibility.Collapsed;

                    // An attached Procdump forces the external option on and locks both options;
                    // otherwise both are unlocked and the external one is unchecked, while the
                    // internal one keeps its current check.
                    if (Procdump.IsProcdumpAttached)
                    {
                        _createDumpsOnExceptionExt.IsChecked = true;
                        _createDumpsOnExceptionExt.IsEnabled = false;
                        _createDumpsOnExceptionInt.IsChecked = false;
                        _createDumpsOnExceptionInt.IsEnabled = false;
                    }
                    else
                    {
                        _createDumpsOnExceptionExt.IsChecked = false;
                        _createDumpsOnExceptionExt.IsEnabled = true;
                        _createDumpsOnExceptionInt.IsEnabled = true;
                    }
                }
            }
        }       

        internal static bool IsConnectedToAbap()
        {
            // True only when an active primary connection exists and its type is HTTP.
            return App.FederatedRuntime.ActivePrimaryConnection != null &&
                    App.FederatedRuntime.ActivePrimaryConnection.Type == ConnectionType.HTTP;
        }

        private void OnCreateSupportReport(object sender, RoutedEventArgs e)
        {
            SupportReportNode.ShowSupportReportDialog();
        }

        private void OnStartPropertyCollector(object sender, RoutedEventArgs e)
        {
            ShellWindow sw = this.ShellWindow;
            canvas.Canvas c = sw.CanvasContainer.Canvas;
            string arg = "";
            // For a SapGuiCanvas, the main frame handle is passed to the collector as its
            // argument; for any other canvas the argument is an empty string.
            if (c is SapGuiCanvas)
            {
                SapGuiCanvas sc = c as SapGuiCanvas;
                arg = sc.MainFrameHandle.ToString();
            }
            uiutil.implementation.ProcessUtil.StartInInstallationFolder("NwbcPropertyCollector.exe", arg);
        }

        private void OnShowShortCutsClicked(object sender, RoutedEventArgs e)
        {
            ShortCutsPopUp.ShowShortCuts();
        }

        /// <summary>Switches the shell window into full screen mode, or back.</summary>
        private void OnFullScreenClicked(object sender, RoutedEventArgs e)
        {
            // Toggles full screen on the enclosing shell window; without one the click does
            // nothing.
            ShellWindow sw = ShellWindow;
            if (sw != null)
            {
                sw.IsFullScreenMode = !sw.IsFullScreenMode;
            }
        }

        private void OnStartBrowserDevTools(object sender, RoutedEventArgs e)
        {
            ShellWindow myShellWindow = ShellWindow;
            // Dev tools open only for a SapBrowserCanvas2 as the main canvas; otherwise the click
            // does nothing.
            if (myShellWindow == null || myShellWindow.CanvasContainer == null){return;}
            
            SapBrowserCanvas2 canvas = myShellWindow.CanvasContainer.Canvas as SapBrowserCanvas2;
            if (canvas == null) { return; }

            SapBrowserCanvas2.OpenBrowserDevTools(canvas);
        }

        private void OnStartIESettings(object sender, RoutedEventArgs e)
        {
            SystemUtil.StartProcessWithoutExceptions("inetcpl.cpl", ",1");
        }

        private void OnStartDataContextViewer(object sender, RoutedEventArgs e)
        {
            MenuItem item = (MenuItem)sender;
            // No base URL means no viewer. Otherwise a slash is ensured and the test-case path
            // appended: "h/root" gives "h/root/~testcanvas/?testCase=DATACTX_VIEWER". The title is
            // the header when it is a plain string, otherwise the fallback text.
            string url = GetBaseUrl();
            if (!url.IsSet())
            {
                return;
            }
            if (!url.EndsWith("/"))
            {
                url += "/";
            }
            url += "~testcanvas/?testCase=DATACTX_VIEWER";
            string title = item.Header as string;
            if (title == null) title = "Data Context Viewer";
            OnStartViewerSidepanel(item, url, "ext_supportability_data_context_viewer", title);
        }

        private void OnStartAppDataViewer(object sender, RoutedEventArgs e)
        {
            MenuItem item = (MenuItem)sender;
			// Same construction as the data context viewer, with a different test case and panel
			// id.
			string url = GetBaseUrl();
			if (!url.IsSet())
			{
				return;
			}

            if (!url.EndsWith("/"))
            {
                url += "/";
            }
            url += "~testcanvas/?testCase=DATACTX_APPDATA_VIEWER";
            string title = item.Header as string ?? "Data Context Viewer";
            OnStartViewerSidepanel(item, url, "ext_supportability_appdata_viewer", title);
        }

        private string GetBaseUrl()
        {
            // Prefers the sub-connection found by the session node's URL, then the session's own
            // connection; only an HttpConnection yields a value, its PORTAL_ROOT parameter, and
            // any other case returns null.
            Session session = ShellWindow.CanvasContainer.SessionInfo.Session;
            Connection conn = null;
            if (session.Node != null)
            {
                conn = HttpRuntime.INSTANCE.FindSubConnectionByUrl(session.Node.Url);
            }
            conn = conn != null ? conn : session.Connection;
            HttpConnection cc = conn as HttpConnection;
            return cc != null ? cc.GetSysParamValue(SystemInfoParamT.PORTAL_ROOT) : null;
        }

        private void OnStartViewerSidepanel(MenuItem menuItem, string url, string id, string title)
        {
            IContainSidePanel targetShell = this.ShellWindow;
            if (targetShell == null) return;

            Session session = ShellWindow.CanvasContainer.SessionInfo.Session;
            Connection conn = session.Connection;
            HttpConnection httpConn = conn as HttpConnection;
            // When the connection has a client window id, its value is appended as it stands after
            // "&" or "?"; built viewer URLs already contain "?", so "&" is used.
            if (httpConn != null && httpConn.GetSysParamValue(SystemInfoParamT.CLIENT_WINDOW_ID).IsSet())
            {
                url += (url.Contains("?") ? "&" : "?");
                url += httpConn.GetSysParamValue(SystemInfoParamT.CLIENT_WINDOW_ID);
            }

            // The menu item's check state picks the action: checked adds the temporary panel,
            // unchecked removes it by the same id.
            if (menuItem.IsChecked)
            {
                this.AddTemporarySidepanel(targetShell, id, title, url);
            }
            else
            {
                RemoveTemporarySidePanel(targetShell, id);
            }
        }

        private void AddTemporarySidepanel(IContainSidePanel sidepanelWindow, string panelId, string title, string url)
        {
            SidePanelViewModel panels = sidepanelWindow.GetSidePanelViewModel();
            if (panels == null) { return; }

            // Without session info nothing is added. The node id is "node#" plus the panel id,
            // while the panel keeps the bare id, which is what RemoveTemporarySidePanel matches
            // on.
            if (ShellWindow.CanvasContainer.SessionInfo != null)
            {
                Session session = ShellWindow.CanvasContainer.SessionInfo.Session;
                Connection conn = session.Connection;
                string id = "node#" + panelId;
                MutableNode dataCrtxViewerNode = new MutableNode(conn, title,
                    id, url, CanvasAppType.HTML);
                SidePanelModel viewerPanel = new SidePanelModel(dataCrtxViewerNode, PanelType.Local);
                viewerPanel.Title = title; // for translation!!
                viewerPanel.Id = panelId;
                viewerPanel.PanelUrl = url;
                panels.AddPanel(viewerPanel, true);

                // Adding a panel also opens a collapsed side panel so the new panel is visible at
                // once.
                if (sidepanelWindow.SidePanelState != SidePanelVisualState.Open)
                {
                    sidepanelWindow.ExpandSidePanel(false);
                }
            }
        }

        private static void RemoveTemporarySidePanel(IContainSidePanel sidepanelWindow, string panelId)
        {
            SidePanelViewModel panels = sidepanelWindow.GetSidePanelViewModel();
            if (panels == null) { return; }

            // AddTemporarySidepanel sets the panel Id to the bare id. Only the first match is removed.
            foreach (var item in panels.SidepanelsView.View)
            {
                // The loop stops at the first panel with a matching id, so at most one panel is
                // removed per call.
                var panel = item as SidePanelModel;
                if (panel != null && panel.Id == panelId)
                {
                    panels.RemovePanel(panel);
                    break;
                }
            }
        }

        internal static string GetTroubleshootUrl()
        {
            // An unset parameter becomes null so callers need only one check; the missing URL is
            // logged at debug level.
            var url = App.GetSystemParam(SystemInfoParamT.TROUBLESHOOT_URL);
            if (!url.IsSet())
            {
                url = null;
            }
            if (url == null)
            {
                Log.Debug("Troubleshooting URL not available");
            }
            return url;
        }

        private void OnTroubleshoot(object sender, RoutedEventArgs e)
        {
            using (new Footprint())
            {
                String url = GetTroubleshootUrl();
                if (url == null)
                {
                    return;
                }

                ShellWindow shellWindow = ShellWindow;
                if (shellWindow.CanvasContainer != null)
                {
                    Session session = shellWindow.CanvasContainer.SessionInfo.Session;

                    // Wraps the URL in a synthetic node with the "SYNTH:" id prefix, tied to the
                    // current session through CallingSessionId; the navigation is queued on the UI
                    // thread rather than run inside the click.
                    var node = new MutableNode(session.Connection, "Server Information", "SYNTH:" + url, url, CanvasAppType.HTML);
                    NavigationContext context = new NavigationContext(node);
                    context.NavigationMode = LsapiNavMode.Default;
                    context.CallingSessionId = session.Id;

                    UI.Thread.BeginRun((a, b) =>
                    {
                        App.Current.NavigationController.Navigate(context);
                    });
                }
            }
        }

        private void OnClearServerCache(object sender, RoutedEventArgs e)
        {
            using (new Footprint())
            {
                foreach (Connection conn in App.FederatedRuntime.ActiveConnections)
                {
                    // Only HTTP connections in Logon state are called, one GET each, and each gets
                    // its own result dialog, so several connections give several dialogs.
                    if (conn.Type == ConnectionType.HTTP && conn.Status.State == ConnectionState.Logon)
                    {
                        string url = conn.Url;
                        if (!url.EndsWith("/"))
                        {
                            url = url + "/";
                        }
                        // A slash is ensured before the API path: "h/x" becomes
                        // "h/x/~api/InvalidateNavigationTreeBuffer".
                        url = url + "~api/InvalidateNavigationTreeBuffer";

                        string ok = Translation.Get(NwbcTextID.SH_OK_BUTTON);
                        string title = "Clear Server Cache (for Navigation Tree)";
                        try
                        {
                            Log.Debug("Calling ABAP-WS: ", url);
                            using (var dataResult = WebUtil.SendHttpRequest(url, conn, "GET"))
                            {
                                // A response that is not successful shows no dialog; only a thrown
                                // exception leads to the error dialog.
                                if (dataResult.IsSuccessful)
                                {
                                    MessageDialog.Show(
                                        new MessageDialog.Form(title,
                                                               conn.Name + "\r\n\tSuccessfully cleared.",
                                           MessageDialogCanvas.Icon.Success,
                                           ok,
                                           ok
                                           ));
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Finds the WebException either as the exception itself or as its
                            // inner exception; the body is logged from it, and without one the raw
                            // exception is logged.
                            WebException webEx = ex as WebException ?? ex.InnerException as WebException;
                            Log.LogException(webEx != null ? webEx : ex, url + " failed");
                            WebUtil.LogBodyOfWebException(webEx);
                            MessageDialog.Show(
                                new MessageDialog.Form(title,
                                                       conn.Name + "\r\n\tFailed: " + ex.Message,
                                   MessageDialogCanvas.Icon.Error,
                                   ok,
                                   ok
                                   ));
                        }
                    }
                }
            }
        }

        private void OnDeleteNwbcCache(object sender, RoutedEventArgs e)
        {
            using (new Footprint())
            {
                // The work starts after 500 ms, then deletes the cache folder under the local
                // application data folder with all its content; a failure is only logged.
                UI.Thread.BeginRun((a, b) =>
                {
                    var localApplicationData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
                    var cachePath = Path.Combine(localApplicationData, "SAP\\NWBC\\Cache");
                    try
                    {
                        Directory.Delete(cachePath, true);
                    }
                    catch (Exception ex)
                    {
                        Log.LogException(ex, "Failed to delete NWBC navigation tree cache");
                    }

                    // The existence check runs only after this three-second pause on the thread
                    // running the callback.
                    Thread.Sleep(3000);

                    // A folder that is still there yields an error dialog and is opened for manual
                    // inspection; otherwise a success dialog is shown.
                    if (Directory.Exists(cachePath))
                    {
                        MessageDialog.Show(
                                new MessageDialog.Form("Clean-up of Cache", "The NWBC navigation tree cache folder could not be deleted completely.\nPlease check the folder manually.\n" + cachePath,
                                                       MessageDialogCanvas.Icon.Error, "OK", "OK"));
                        SystemUtil.StartProcessWithoutExceptions(cachePath);
                    }
                    else
                    {
                            MessageDialog.Show(
                                new MessageDialog.Form("Clean-up of Cache", "The NWBC navigation tree cache folder was successfully deleted.\n" + cachePath,
                                                       MessageDialogCanvas.Icon.Success, "OK", "OK"));
                    }
                }, 500, "Delay to allow dropdown menu to disappear");
            }
        }

        private void OnRedoMigrationByNwbc(object sender, RoutedEventArgs e)
        {
            using (new Footprint())
            {
                UI.Thread.BeginRun((a, b) =>
                {
                    bool success = true;
                    string exceptionMessage = null;
                    string landscapeFilePathLocal = CfgUtil.GetLandscapeLocalFilePath();
                    // The dialog returns 1 only for OK; 2 means cancel or closing without a
                    // button, and nothing is changed.
                    var messageBoxResult = ShowMessageBoxMigrationDetails(landscapeFilePathLocal, "Landscape Migration by NWBC");
                    if (messageBoxResult == 2)
                    {
                        return;
                    }
                    // The flag is set to true for the duration of the rebuild and reset to false
                    // only after the resets succeed, so an exception leaves it at true.
                    CfgUtil.SetDontUseSapGuiMigrationValue(true);
                    try
                    {
                        // delete local landscape file, in order force new migration
                        CfgUtil.DeleteFile(landscapeFilePathLocal, true);

                        // delete common folder landscape file
                        string commonLandscapeFilepath = CfgUtil.GetRegistryPathOfGlobalLandscapeFile();
                        // if path is empty or file under the path exists delete default common folder landscape file
                        if (!commonLandscapeFilepath.IsSet() || File.Exists(commonLandscapeFilepath))
                        {
                            // The common-folder file is deleted only when no global landscape path
                            // is registered or the registered file exists, mirroring the check in
                            // ShowMessageBoxMigrationDetails.
                            if (File.Exists(CfgUtil.LandscapeGlobalCommonFolderPath))
                            {
                                CfgUtil.DeleteFile(CfgUtil.LandscapeGlobalCommonFolderPath, true);
                            }
                        }
                        // Both landscape singletons are reset and then saved, so new files are
                        // written by the reset instances.
                        LandscapeLocal.Instance.ResetInstance();
                        LandscapeGlobal.Instance.ResetInstance();
                        CfgUtil.SetDontUseSapGuiMigrationValue(false);

                        // create file landscape file
                        LandscapeLocal.Instance.Save();
                        LandscapeGlobal.Instance.Save();
                    }
                    catch (Exception ex)
                    {
                        success = false;
                        exceptionMessage = ex.Message;
                        Log.LogException(ex, "Failed to redo migration of landscape by SAP GUI migration tool ");
                    }

                    // Pauses three seconds before reporting success or failure.
                    Thread.Sleep(3000);

                    if (success)
                    {
                        MessageDialog.Show(
                                new MessageDialog.Form("Migration of Landscape by NWBC",
                                                       "The migration was successfully done.\n Restart NWBC in order to reload migrated data.",
                                                       MessageDialogCanvas.Icon.Success,
                                                       "OK", "OK"));
                    }
                    else
                    {
                        MessageDialog.Show(
                                new MessageDialog.Form("Migration of Landscape by NWBC",
                                                       "The migration failed.\nException message: " + exceptionMessage,
                                                       MessageDialogCanvas.Icon.Error,
                                                       "OK", "OK"));
                    }
                }, 500, "Delay to allow dropdown menu to disappear");
            }
        }


        private void OnRedoMigrationBySapGuiTool(object sender, RoutedEventArgs e)
        {
            using (new Footprint())
            {
                UI.Thread.BeginRun((a, b) =>
                {
                    string landscapeFilePathLocal = CfgUtil.GetLandscapeLocalFilePath();
                    int messageBoxResult = ShowMessageBoxMigrationDetails(landscapeFilePathLocal, "Landscape Migration by SAP GUI Tool");
                    if (messageBoxResult == 2)
                    {
                        return;
                    }

                    bool success = true;
                    string exceptionMessage = null;

                    //enable migration tool
                    ConfigSetting dontUseSapgGuiItem = ConfigManager.Instance.GetSetting(ConfigEntry.SAPGUI_DONT_USE_SAPGUI_MIGRATION);
                    // Sets the "don't use migration" entry to false and applies it before the
                    // deletions, so it stays false even when a later step fails.
                    dontUseSapgGuiItem.SetValue(false);
                    ConfigManager.Instance.ApplyValue(ConfigEntry.SAPGUI_DONT_USE_SAPGUI_MIGRATION);
                    try
                    {
                        // delete migration state, in order to force new migration
                        CfgUtil.DeleteRegistryPathOfMigrationState();

                        // delete local landscape file, in order force new migration
                        CfgUtil.DeleteFile(landscapeFilePathLocal, true);

                        // delete common folder landscape file
                        string commonLandscapeFilepath = CfgUtil.GetRegistryPathOfGlobalLandscapeFile();
                        // if path is empty or file under the path exists delete default common folder landscape file
                        if (!commonLandscapeFilepath.IsSet() || File.Exists(commonLandscapeFilepath))
                        {
                            if (File.Exists(CfgUtil.LandscapeGlobalCommonFolderPath))
                            {
                                CfgUtil.DeleteFile(CfgUtil.LandscapeGlobalCommonFolderPath, true);
                            }
                        }
                        LandscapeLocal.Instance.ResetInstance();
                    }
                    catch (Exception ex)
                    {
                        success = false;
                        exceptionMessage = ex.Message;
                        Log.LogException(ex, "Failed to redo migration of landscape by SAP GUI migration tool ");
                    }

                    Thread.Sleep(3000);

                    if (success)
                    {
                        MessageDialog.Show(
                                new MessageDialog.Form("Migration of Landscape by SAP Gui Migration Tool",
                                                       "The migration was successfully done.\n Restart NWBC in order to reload migrated data.",
                                                       MessageDialogCanvas.Icon.Success,
                                                       "OK", "OK"));
                    }
                    else
                    {
                        MessageDialog.Show(
                                new MessageDialog.Form("Migration of Landscape by SAP Gui Migration Tool",
                                                       "The migration failed.\nException message: " + exceptionMessage,
                                                       MessageDialogCanvas.Icon.Error,
                                                       "OK", "OK"));
                    }
                }, 500, "Delay to allow dropdown menu to disappear");
            }
        }

        private static int ShowMessageBoxMigrationDetails(string landscapeFilePathLocal, string caption)
        {
            // get landscape file of global folder
            bool deleteFile = false;
            string landscapeFilePathGlobal = null;
            // Decides which global file to name: with no registered path, or a registered file
            // that exists, it is the common-folder file if present, flagged for deletion; a
            // registered path whose file is missing is shown as the path in use. With no file
            // found, the path concatenates as an empty string.
            string commonLandscapeFilepath = CfgUtil.GetRegistryPathOfGlobalLandscapeFile();
            // if path is empty or file under the path exists delete default common folder landscape file
            if (!commonLandscapeFilepath.IsSet() || File.Exists(commonLandscapeFilepath))
            {
                if (File.Exists(CfgUtil.LandscapeGlobalCommonFolderPath))
                {
                    landscapeFilePathGlobal = CfgUtil.LandscapeGlobalCommonFolderPath;
                    deleteFile = true;
                }
            }
            else
            {
                landscapeFilePathGlobal = commonLandscapeFilepath;
            }

            string sapLogonTreePath = CfgUtil.SapLogonTreeFilePath.IsSet() && File.Exists(CfgUtil.SapLogonTreeFilePath) ? "SapLogonTree.xml is located in \n" + CfgUtil.SapLogonTreeFilePath : "SapLogonTree.xml is not found \n";
            string deleteLandscapeFileString = deleteFile ? " Warning: the admin configuration file will be deleted from this path \n" : " Info: Admin configuration path was changed and will be used for migration \n";
            string messageBoxText =
                "Caution: Be aware that all your connections created after initial migration will be deleted \n\n\n" +
                " Be aware that following Landscape files might be deleted after migration: \n" +
                "1 Admin configuration file located in: \n " + landscapeFilePathGlobal + deleteLandscapeFileString +
                " \n2 User configuration file is located in: \n" + landscapeFilePathLocal + " \nWarning: the user configuration file will be deleted from this path. \n\n" +
                "\nFollowing files will be used for migraiton:  \n" +
                " 1 User configuration data: \n saplogon.ini file is located in  \n " + CfgUtil.GetIniFilePath(NwbcConnectionTypeID.IniFileLogon) + " \n" + sapLogonTreePath + " \n sapshortcut.ini file is located in \n " + CfgUtil.GetIniFilePath(NwbcConnectionTypeID.LnkFileLogon) + " \n" +
                "\n2 Admin configuration data: \n sapmsg.ini file is located in \n " + "C:\\Windows\\sapmsg.ini" + " \n TCP/IP services are located in \n " + TcpIpServices.ServicesFilePath;

            // UI.Thread.Run waits for the modal popup to close and returns its result: 1 when OK
            // was pressed, otherwise the initial 2.
            var dialogResult = UI.Thread.Run((a, b) =>
            {

                int pressedButtonResult = 2;

                PopupWindow popupWindow = new PopupWindow();
                popupWindow.Width = 500;
                popupWindow.Height = 300;
                popupWindow.Owner = ShellWindow.LastUsedShellWindow;
                popupWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                MessageDialogCanvas messageDialog = new MessageDialogCanvas(new MessageDialog.Form());
                popupWindow.CanvasGrid.Children.Add(messageDialog);
                popupWindow.SetTitle(caption);
                messageDialog.SetMessage(messageBoxText);
                messageDialog.SetIcon(MessageDialogCanvas.Icon.Warning);
                string OK = Translation.Get(NwbcTextID.SH_OK_BUTTON);
                string cancel = Translation.Get(NwbcTextID.SH_CANCEL_BUTTON);
                PopupBase.ButtonPressed buttonPressed = new PopupBase.ButtonPressed(pressedButton =>
                {
                    if (pressedButton == OK)
                    {
                        pressedButtonResult = 1;
                    }
                    // Every button press closes the popup, so the default of 2 stays for any
                    // button other than OK.
                    popupWindow.JustClose(true);
                });
                popupWindow.InitButtons(buttonPressed, OK, OK, cancel);
                popupWindow.ShowDialog();

                 return pressedButtonResult;
            });

            return (int)dialogResult;
        }

        private void OnShowLandscapeInfoDialog(object sender, RoutedEventArgs e)
        {
            // get landscape file of global folder
            string landscapeFilePathGlobal = null;
            // Only reads the locations with the same rule as ShowMessageBoxMigrationDetails;
            // nothing is deleted here.
            string commonLandscapeFilepath = CfgUtil.GetRegistryPathOfGlobalLandscapeFile();
            // if path is empty or file under the path exists delete default common folder landscape file
            if (!commonLandscapeFilepath.IsSet() || File.Exists(commonLandscapeFilepath))
            {
                if (File.Exists(CfgUtil.LandscapeGlobalCommonFolderPath))
                {
                    landscapeFilePathGlobal = CfgUtil.LandscapeGlobalCommonFolderPath;
                }
            }
            else
            {
                landscapeFilePathGlobal = commonLandscapeFilepath;
            }

            //get landscape parameters from config
            string landscapeFileOnServer = NwbcConfiguration.Instance.GetSinglePropertyValue(CfgAppServerEnum.NWBC_COMMUNICATION_LANDSCAPEFILEONSERVER) as string;
            // Reads the server landscape path both from the configuration and straight from the
            // registry, so the dialog shows both values side by side.
            string landscapeFileOnServerFromConfig = (string)CfgUtil.GetRegistryPathByKeyName("CoreLandscapeFileOnServer", "Software\\SAP\\SAPLogon\\Options");

            string landscapeFilePathLocal = CfgUtil.GetLandscapeLocalFilePath();
            string sapLogonTreeStatement = CfgUtil.SapLogonTreeFilePath.IsSet() && File.Exists(CfgUtil.SapLogonTreeFilePath) ? "  1 Sap Logon Tree File: \n     " + CfgUtil.SapLogonTreeFilePath : "  1 Sap Logon Tree File is not found \n";

            MessageDialog.Show(
                                new MessageDialog.Form("Landscape Migration Info",
                                                       "*Landscape File Locations:* \n  1 Admin configuration file: \n     " + landscapeFilePathGlobal + 
                                                       " \n  2 User configuration file: \n     " + landscapeFilePathLocal + 
                                                       " \n" + Environment.NewLine +
                                                       "*SAP Logon File Locations:* \n" +
                                                       sapLogonTreeStatement + 
                                                       " \n  2 SAP Logon Ini File:  \n     " + CfgUtil.GetIniFilePath(NwbcConnectionTypeID.IniFileLogon) +
                                                       " \n  3 SAP Logon Shortcut File: \n     " + CfgUtil.GetIniFilePath(NwbcConnectionTypeID.LnkFileLogon) +
                                                       " \n  4 sapmsg.ini File: \n     " + "C:\\Windows\\sapmsg.ini" +
                                                       "      \n  5 TCP/IP services File: \n      " + TcpIpServices.ServicesFilePath +
                                                       Environment.NewLine +
                                                       "*Important registry entries:* \n" +
                                                       "  1 Registy property \"Don't use SAP GUI migration tool\" is equal: " + ConfigManager.Instance.ReadValue<bool>(ConfigEntry.SAPGUI_DONT_USE_SAPGUI_MIGRATION) +
                                                       " \n  2 Migration state of SAP GUI migration tool: " + CfgUtil.GetRegistryPathOfMigrationState() +
                                                       " \n  3 Is landscape format enabled: " + CfgUtil.GetRegistryPathLandscapeFormatEnabled() +
                                                       " \n  4 LandscapeFileOnServer:  \n     " + landscapeFileOnServer +
                                                       " \n  5 CoreLandscapeFileOnServer:  \n     " + landscapeFileOnServerFromConfig + " \n\n\n",
                                                       MessageDialogCanvas.Icon.Information,
                                                       "OK", "OK"));
        }

        private void OnDeleteIeCache(object sender, RoutedEventArgs e)
        {
            using (new Footprint())
            {
                // Starts the control-panel call through rundll32 after a 500 ms delay; a failure
                // is only logged.
                UI.Thread.BeginRun((a, b) =>
                {
                    try
                    {
                        uiutil.implementation.ProcessUtil.StartRundll32("InetCpl.cpl,ClearMyTracksByProcess 255");
                    }
                    catch (Exception myException)
                    {
                        Log.LogException(myException, "Failed to delete IE cache");
                    }
                }, 500, "Delay to allow dropdown menu to disappear");
            }
        }

        private void OnPersonalizePortalClicked(object sender, RoutedEventArgs e)
        {
            // Reuses the external-browser command and ignores the arguments it gets.
            OnShowInExternalBrowser(null, null);
        }

        private void OnTechnicalInfoUnchecked(object sender, RoutedEventArgs e)
        {
            // Sets the static hover flag, so the change reaches every item with technical info
            // installed.
            TechnicalInfo.ACTIVE_ON_HOVER = false;
        }

        private void OnTechnicalInfoChecked(object sender, RoutedEventArgs e)
        {
            TechnicalInfo.ACTIVE_ON_HOVER = true;
        }

        private void OnJsErrorUnchecked(object sender, RoutedEventArgs e)
        {
            // The mapping is inverted: unchecking the item ignores script errors, checking it
            // shows them again.
            SetIgnoreJsErrors(true);
        }

        private void OnJsErrorChecked(object sender, RoutedEventArgs e)
        {
            SetIgnoreJsErrors(false);
        }

        private static void SetIgnoreJsErrors(bool ignoreErrors)
        {
            // Applies to every open CanvasWindow whose canvas is a browser canvas; windows opened
            // later are not touched here.
            foreach (CanvasWindow window in CanvasWindow.OPEN_CanvasWindows)
            {
                ICanvasContainer container = window.CanvasContainer;
                if (container != null && container.Canvas is ISapBrowserCanvas)
                {
                    ISapBrowserCanvas browserCanvas = (ISapBrowserCanvas)container.Canvas;
                    using (new Footprint("Ignore JS errors", ignoreErrors, " for ", window.Title))
                    {
                        browserCanvas.SetIgnoreJavascriptErrors(ignoreErrors);
                    }
                }
            }
        }

        private void OnToggleCommMessageRecorderUnchecked(object sender, RoutedEventArgs e)
        {
            // Switches the shared message recorder instance off.
            CommMessageRecorder.Instance.IsEnabled = false;
        }

        private void OnToggleCommMessageRecorderChecked(object sender, RoutedEventArgs e)
        {
            CommMessageRecorder.Instance.IsEnabled = true;
        }

        private ShellWindow ShellWindow
        {
            get
            {
                // Looked up through the logical tree on every read rather than cached; null when
                // no ShellWindow is a logical ancestor.
                return UiUtil.LogicalAncestor<ShellWindow>(this);
            }
        }

        private void OnShowDocsClicked(object sender, RoutedEventArgs e)
        {
            using (new Footprint())
            {
                try
                {
                    // Opens the documentation file from the installation folder; a failure is only
                    // logged.
                    uiutil.implementation.ProcessUtil.StartInInstallationFolder("Documentation\\nwbc65.pdf", null);
                }
                catch (Exception ex)
                {
                    Log.LogException(ex, "Failed to show documentation in external viewer");
                }
            }
        }

        private void OnCreateDumpFiles(object sender, RoutedEventArgs e)
        {
            using (new Footprint())
            {
                Procdump.Start();
            }
        }
        
        private void OnExitNwbc(object sender, RoutedEventArgs e)
        {
            App.ProcessLifecycle.CloseApp();
        }

        private void OnPersonalizeClicked(object sender, RoutedEventArgs e)
        {
            ShowPersonalizeDialog();
        }

        /// <summary>The settings dialog with the personalize page (Settings > Personalize, and sapbc://settings in the speed bar).</summary>
        internal static void ShowPersonalizeDialog()
        {
            // Passes the two numbers to the OptionsDialog constructor, sets both minimums to 330
            // and, on a portal, a height of 350, then shows the dialog modally.
            var personalizeOptionsViewModel = new PersonalizePageViewModel { TitleTxtID = NwbcTextID.SH_CONFIG_PERSONALIZE_TAB };
            OptionsDialog sysDialog = new OptionsDialog(personalizeOptionsViewModel, 600, 1000);
            sysDialog.MinHeight = sysDialog.MinWidth = 330;
            if (FederatedRuntime.INSTANCE.IsPortal)
            {
                sysDialog.Height = 350;
            }
            sysDialog.ShowDialog();
        }

        private void OnConnectionsClicked(object sender, RoutedEventArgs e)
        {
            var connectionsOptionsViewModel = new SystemConnectionsViewModel { TitleTxtID = NwbcTextID.SH_CONFIG_SYSTEMS_TAB };
            OptionsDialog sysDialog = new OptionsDialog(connectionsOptionsViewModel, 700, 350);
            sysDialog.MinHeight = 200;
            sysDialog.MinWidth = 450;
            sysDialog.ShowDialog();
        }

        private void OnSystemSelector(object sender, RoutedEventArgs e)
        {
            string title = Translation.Get(NwbcTextID.SH_CONNECTION_SELECTION_DIALOG_TITLE);
            // FindWindow searches all top-level windows by the translated title. With none found,
            // the selector is shown or activated; otherwise the found window is brought forward
            // and shown with SW_SHOWNA, which does not activate it.
            IntPtr handle = Native.FindWindow(null, title);
            if (handle == IntPtr.Zero)
            {
                SystemSelectionScreen systemSelection = SystemSelectionScreen.GetSystemSelector(false);
                if (!systemSelection.IsVisible)
                {
                    systemSelection.Show();
                }
                else
                {
                    systemSelection.Activate();
                }
            }
            else
            {
                Native.SetForegroundWindow(handle);
                Native.ShowWindow(handle, Native.SHOWWINDOW.SW_SHOWNA);
            }
        }

        private void OnSystemsClicked(object sender, RoutedEventArgs e)
        {
            OnSystemSelector(null, null);
        }

        private void OnSearchProvidersClicked(object sender, RoutedEventArgs e)
        {
            ShowSearchproviderConfigDialog();
        }

        internal static void ShowSearchproviderConfigDialog()
        {
            var sPConfigOptionsViewModel = new SearchProviderConnectionsViewModel { TitleTxtID = NwbcTextID.SH_CONFIG_SPROVIDERS_TAB };
            OptionsDialog sysDialog = new OptionsDialog(sPConfigOptionsViewModel, 700, 350);
            sysDialog.MinHeight = 200;
            sysDialog.MinWidth = 450;
            sysDialog.MaxWidth = 800;
            sysDialog.MaxHeight = 700;
            sysDialog.ShowDialog();
        }

        private void OnSidePanelClicked(object sender, RoutedEventArgs e)
        {
            var sPConfigOptionsViewModel = new SidePanelConnectionsViewModel { TitleTxtID = NwbcTextID.SH_CONFIG_SIDEPANEL_TAB };
            OptionsDialog sysDialog = new OptionsDialog(sPConfigOptionsViewModel, 700, 350);
            sysDialog.MinHeight = 200;
            sysDialog.MinWidth = 450;
            sysDialog.MaxWidth = 800;
            sysDialog.MaxHeight = 700;
            sysDialog.ShowDialog();
        }

        private void OnSupportClicked(object sender, RoutedEventArgs e)
        {
            var sPConfigOptionsViewModel = new SupportPageViewModel { TitleTxtID = NwbcTextID.SH_CONFIG_SUPPORT_TAB };
            OptionsDialog sysDialog = new OptionsDialog(sPConfigOptionsViewModel, 360, 170);
            sysDialog.MinHeight = 100;
            sysDialog.MinWidth = 250;
            sysDialog.MaxWidth = 800;
            sysDialog.MaxHeight = 700;
            sysDialog.ShowDialog();
        }

        private void OnNewShellWindowClicked(object sender, RoutedEventArgs e)
        {
            // Opens a new tab page with the NoCache navigation mode and no further context.
            App.Current.NavigationController.NavigateToNewTabPage(LsapiNavMode.NoCache, null);
        }

        private void OnShowLogFile(object sender, RoutedEventArgs e)
        {
            ShowCurrentLogFile();
        }

        private void OnShowApiPage(object sender, RoutedEventArgs e)
        {
            HttpConnection connection = App.FederatedRuntime.ActivePrimaryConnection as HttpConnection;
            if (connection != null && !connection.IsFiori)
            {
                // The API path is appended to LoginUrl directly, with no slash added, unlike the
                // cache and viewer URLs.
                string url = connection.LoginUrl + "~api";
                var node = new MutableNode(App.FederatedRuntime.ActivePrimaryConnection, "API Test Page", null, url, CanvasAppType.HTML);
                NavigationContext ctx = new NavigationContext(node);
                ctx.NavigationMode = LsapiNavMode.Default;
                App.Current.NavigationController.Navigate(ctx);
            }
            else if (connection != null)
            {
                // A launchpad has no API page of its own: the shell's launchpad API test page opens in the WPF canvas.
                var node = new MutableNode(connection, "API Test Page", null, typeof(FioriApiTestViewModel).FullName, CanvasAppType.WpfCanvasWebdynproLocal);
                App.Current.NavigationController.Navigate(new NavigationContext(node) { NavigationMode = LsapiNavMode.Default });
            }
        }

        private void OnShowNWBCLaunchPage(object sender, RoutedEventArgs e)
        {
            HttpConnection connection = App.FederatedRuntime.ActivePrimaryConnection as HttpConnection;
            // Only a non-Fiori HttpConnection gets the launch page; any other connection does
            // nothing.
            if (connection != null && !connection.IsFiori)
            {
                string url = connection.LoginUrl + "~launch";
                var node = new MutableNode(App.FederatedRuntime.ActivePrimaryConnection, "Launch NWBC", null, url, CanvasAppType.HTML);
                NavigationContext ctx = new NavigationContext(node);
                ctx.NavigationMode = LsapiNavMode.Default;
                App.Current.NavigationController.Navigate(ctx);
            }
        }

        internal static void ShowCurrentLogFile()
        {
            using (new Footprint())
            {
                // Opens the current log file through EmergenceLog.StartNotepad.
                string currentLogFile = LogInfrastructure.GetCurrentLogFile();
                EmergenceLog.StartNotepad(currentLogFile);
            }
        }

        private void _menu_OnGotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            // Opens the submenu 10 ms after keyboard focus arrives, but not while the left mouse
            // button is down and not when focus came from another MenuItem.
            if (Mouse.LeftButton != MouseButtonState.Pressed)
            {
                // otherwise, we had an opening of the _menu within one click
                if (e.OldFocus is MenuItem)
                {
                    return;
                }

                UI.Thread.BeginRun((a, b) => ((MenuItem)sender).IsSubmenuOpen = true, 10, "Delay open menu");
            }
        }

        private void OnShowTabsPreviewClicked(object sender, RoutedEventArgs e){
            if(_showTabsPreview.IsChecked){
                // Writes the new check state to the configuration, passing true as the third
                // argument.
                NwbcConfiguration.Instance.SetSinglePropertyValue(CfgPropertiesNwbcOther.SHOW_WINDOW_PREVIEW,true,true);
            }else{
                NwbcConfiguration.Instance.SetSinglePropertyValue(CfgPropertiesNwbcOther.SHOW_WINDOW_PREVIEW,false,true);
			}            
		}

        private void OnShowTabsOnSeparateRow(object sender, RoutedEventArgs e)
        {
            // Stores the toggle's state in LINEBREAK_FOR_TABS the same way.
            if (_showTabsOnSeparateRow.IsChecked)
            {
                NwbcConfiguration.Instance.SetSinglePropertyValue(CfgPropertiesNwbcOther.LINEBREAK_FOR_TABS, true, true);
            }
            else
            {
                NwbcConfiguration.Instance.SetSinglePropertyValue(CfgPropertiesNwbcOther.LINEBREAK_FOR_TABS, false, true);
            }
        }

        private void OnShowTransactionCodesClicked(object sender, RoutedEventArgs e)
        {
            // Stores the technical-names toggle in SHOW_T_CODES_ON_NAVI the same way.
            if (_showTrCodes.IsChecked)
            {
                NwbcConfiguration.Instance.SetSinglePropertyValue(CfgEnums.SHOW_T_CODES_ON_NAVI, true, true);
            }
            else
            {
                NwbcConfiguration.Instance.SetSinglePropertyValue(CfgEnums.SHOW_T_CODES_ON_NAVI, false, true);
            }
        }

        private void OnZoomClicked(object sender, RoutedEventArgs e)
        {
            MenuItem senderItem = sender as MenuItem;
            if (senderItem != null)
            {
                // Strips "%" from the string header, so "125%" or "%125" both parse to 125. The
                // value goes to the current tab's OpticalZoom, the main browser canvas and every
                // side-panel browser canvas. Any failure inside the try is logged as a conversion
                // failure, and the zoom header is refreshed only on the next View menu opening.
                string value = (string)senderItem.Header;
                value = value.Replace("%", "");
                try
                {
                    double zoomPercentage = Convert.ToDouble(value);
                    Window parent = CoreUiUtil.GetParentWindow(this) ?? UiUtil.VisualAncestor<CanvasWindow>(this);
                    if (parent != null && parent is ShellWindow)
                    {
                        MainCanvasContainer container = (parent as ShellWindow).TabbedContainer.GetCanvasContainer();
                        (parent as ShellWindow).TabbedContainer.ViewModel.CurrentTab.OpticalZoom = (int)zoomPercentage;
                        if (container.Canvas is ISapBrowserCanvas)
                        {
                            ISapBrowserCanvas browserCanvas = container.Canvas as ISapBrowserCanvas;
                            browserCanvas.BrowserZoom = (int)zoomPercentage;
                        }

                        IContainSidePanel sidePanelSupporter = (parent as ShellWindow).TabbedContainer;
                        SidePanelViewModel sPViewModel = sidePanelSupporter.GetSidePanelViewModel();
                        if (sPViewModel != null)
                        {
                            IList<SidePanelModel> sidePanelCanvases = sPViewModel.GetSidePanelsForCanvas(container, true);
                            if (sidePanelCanvases != null)
                            {
                                foreach (SidePanelModel spModel in sidePanelCanvases)
                                {
                                    PanelCanvasContainer panelContainer = spModel.FetchPanelCanvasContainer();
                                    if (panelContainer != null)
                                    {
                                        ISapBrowserCanvas browserCanvas = panelContainer.Canvas as ISapBrowserCanvas;
                                        if (browserCanvas != null)
                                        {
                                            browserCanvas.BrowserZoom = (int)zoomPercentage;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception resex)
                {
                    DebugUtil.IgnoreException(resex, "Conversion failed: " + value);
                }
            }
        }

        private void OnFontsizeClicked(object sender, RoutedEventArgs e)
        {
            MenuItem senderItem = sender as MenuItem;
            if (senderItem != null)
            {
                // Removes every underscore, so "_Larger" becomes "Larger", and looks it up among
                // the selectable values; the first match's id is parsed into NwbcCanvasFontSize
                // and stored with true as the third argument. No match changes nothing.
                String value = (string)senderItem.Header;
                value = value.Replace("_", "");
                CfgProperty property = NwbcConfig.INSTANCE.GetSingleProperty(CfgGenProperties.CANVAS_FONTSIZE);
                List<String> selectableValues = property.SelectableValues;
                foreach (String selectableValue in selectableValues)
                {
                    if (selectableValue.Equals(value))
                    {
                        String selectableValueId = property.GetSelectableValueId(selectableValue);
                        NwbcCanvasFontSize selectableEnum = (NwbcCanvasFontSize)Enum.Parse(typeof(NwbcCanvasFontSize), selectableValueId);
                        NwbcConfig.INSTANCE.SetSinglePropertyValue(CfgGenProperties.CANVAS_FONTSIZE, selectableEnum, true);
                        break;
                    }
                }
            }
        }

        private void OnCustomZoomClicked(object sender, RoutedEventArgs e)
        {
        }

        private void OnStartConfigTool(object sender, RoutedEventArgs e)
        {
            ConfigTool ct = new ConfigTool();
            ct.Show();
        }

        /// <summary>
        /// Reports the client area for any point, so the whole control counts as client area.
        /// </summary>
        public Native.HT HitTest(System.Windows.Point point)
        {
            // everything inside the one area
            return Native.HT.CLIENT;
        }

        private void _zoomSlider_OnValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
        {
            // A WPF slider raises ValueChanged for assignments from code as well as drags. The new
            // value is applied exactly as OnZoomClicked does, including the header and its preset
            // checks.
            _zoom.Header = GetZoomHeaderValue((int)e.NewValue);
            Window parent = CoreUiUtil.GetParentWindow(this) ?? UiUtil.VisualAncestor<CanvasWindow>(this);
            if (parent != null && parent is ShellWindow)
            {
                MainCanvasContainer container = (parent as ShellWindow).TabbedContainer.GetCanvasContainer();
                (parent as ShellWindow).TabbedContainer.ViewModel.CurrentTab.OpticalZoom = (int)e.NewValue;
                if (container.Canvas is ISapBrowserCanvas)
                {
                    ISapBrowserCanvas browserCanvas = container.Canvas as ISapBrowserCanvas;
                    browserCanvas.BrowserZoom = (int)e.NewValue;
                }

                IContainSidePanel sidePanelSupporter = (parent as ShellWindow).TabbedContainer;
                SidePanelViewModel sPViewModel = sidePanelSupporter.GetSidePanelViewModel();
                if (sPViewModel != null)
                {
                    IList<SidePanelModel> sidePanelCanvases = sPViewModel.GetSidePanelsForCanvas(container, true);
                    if (sidePanelCanvases != null)
                    {
                        foreach (SidePanelModel spModel in sidePanelCanvases)
                        {
                            PanelCanvasContainer panelContainer = spModel.FetchPanelCanvasContainer();
                            if (panelContainer != null)
                            {
                                ISapBrowserCanvas browserCanvas = panelContainer.Canvas as ISapBrowserCanvas;
                                if (browserCanvas != null)
                                {
                                    browserCanvas.BrowserZoom = (int)e.NewValue;
                                }
                            }
                        }
                    }
                }
            }
        }
        
        private void OnResetToDefaultClicked(object sender, RoutedEventArgs e)
        {
            // Resets the main browser canvas and refreshes the header from its new zoom, then
            // resets each side-panel browser canvas; the tab's OpticalZoom is left as it is.
            Window parent = CoreUiUtil.GetParentWindow(this) ?? UiUtil.VisualAncestor<CanvasWindow>(this);
            if (parent != null && parent is ShellWindow)
            {
                MainCanvasContainer container = (parent as ShellWindow).TabbedContainer.GetCanvasContainer();
                ISapBrowserCanvas browserCanvas = container.Canvas as ISapBrowserCanvas;
                if (browserCanvas != null)
                {
                    browserCanvas.ResetZoomToDefault();
                    _zoom.Header = GetZoomHeaderValue(browserCanvas.BrowserZoom);
                }
                IContainSidePanel sidePanelSupporter = (parent as ShellWindow).TabbedContainer;
                SidePanelViewModel sPViewModel = sidePanelSupporter.GetSidePanelViewModel();
                IList<SidePanelModel> sidePanelCanvases = sPViewModel != null ? sPViewModel.GetSidePanelsForCanvas(container, true) : null;
                if (sPViewModel != null && sidePanelCanvases != null && sidePanelCanvases.Count > 0)
                {
                    foreach (SidePanelModel spModel in sidePanelCanvases)
                    {
                        PanelCanvasContainer panelContainer = spModel.FetchPanelCanvasContainer();
                        if (panelContainer != null)
                        {
                            ISapBrowserCanvas panelBrowserCanvas = panelContainer.Canvas as ISapBrowserCanvas;
                            if (panelBrowserCanvas != null)
                            {
                                panelBrowserCanvas.ResetZoomToDefault();
                            }
                        }
                    }
                }
            }
        }

        private void FilterLogByAmbits_OnGotFocus(object sender, RoutedEventArgs e)
        {
            // An open submenu is not rebuilt. Otherwise ItemsSource is cleared first and then
            // given a freshly built collection, so the items are created anew.
            if (AmbitsToLog.IsSubmenuOpen) return;
            AmbitsToLog.ItemsSource = null;
            AmbitsToLog.ItemsSource = AmbitCollection;
        }

        private ObservableCollection<Control> GetAmbitCollection(bool modulesOnly)
        {
            ObservableCollection<MenuItem> ambitItems = new ObservableCollection<MenuItem>();
            ObservableCollection<Control> coll = new ObservableCollection<Control>();

            // Item state comes from the registry entries under the ambit log flags folder, after
            // the manager has ensured its ambits are complete.
            AmbitManager ambitMngr = Services.Get<AmbitManager>();
            ambitMngr.EnsureAmbitsCompleteness();
            IDictionary<string, string> ambitRegEntries = ConfigUtil.GetAllRegEntriesByFolder("Software\\SAP\\NWBC\\Settings\\AmbitLogFlags");

            using (new Footprint())
            {
                if (!modulesOnly)
                {
                    foreach (KeyValuePair<string, string> item in ambitRegEntries)
                    {
                        // Keys without the "M:" prefix become top-level items and "M:" keys go
                        // into the Modules submenu, built by the second call. Convert.ToBoolean
                        // accepts "True" or "False" in any case and throws for other text.
                        if (!item.Key.StartsWith("M:"))
                        {
                            ambitItems.Add(new MenuItem { Header = item.Key, IsCheckable = true, IsChecked = Convert.ToBoolean(item.Value), StaysOpenOnClick = true });
                        }
                    }

                    // Handlers are attached after IsChecked was set in the initializer, so
                    // building the list raises no change.
                    foreach (MenuItem itm in ambitItems)
                    {
                        itm.Checked += AmbitMenuItem_Checked;
                        itm.Unchecked += AmbitMenuItem_Unchecked;
                        coll.Add(itm);
                    }
                    coll.Add(new Separator() { Style = (Style)FindResource("MenuSeparator") });
                    coll.Add(new MenuItem() { Header = "Modules", ItemsSource = ModuleAmbitsCollection });
                    coll.Add(new Separator() { Style = (Style)FindResource("MenuSeparator") });
                    coll.Add(new MenuItem() { Header = "Select All", Name = "SelectAllAmbits", IsCheckable = false, StaysOpenOnClick = true });
                    coll.Add(new MenuItem() { Header = "Deselect All", Name = "DeselectAllAmbits", IsCheckable = false, StaysOpenOnClick = true });
                    // Select All and Deselect All are found again by Name to attach their
                    // handlers.
                    MenuItem slct = (MenuItem)coll.First(selector => selector.Name.Equals("SelectAllAmbits"));
                    slct.Click += SelectAllAmbits_Click;
                    MenuItem deslct = (MenuItem)coll.First(selector => selector.Name.Equals("DeselectAllAmbits"));
                    deslct.Click += DeselectAllAmbits_Click;
                }
                else 
                {
                    foreach (KeyValuePair<string, string> item in ambitRegEntries)
                    {
                        if (item.Key.StartsWith("M:"))
                        {
                            ambitItems.Add(new MenuItem { Header = item.Key, IsCheckable = true, IsChecked = Convert.ToBoolean(item.Value), StaysOpenOnClick = true });
                        }
                    }
                    foreach (MenuItem itm in ambitItems)
                    {
                        itm.Checked += AmbitMenuItem_Checked;
                        itm.Unchecked += AmbitMenuItem_Unchecked;
                        coll.Add(itm);
                    }
                }
            }
            return coll;
        }

        private void DeselectAllAmbits_Click(object sender, RoutedEventArgs e)
        {
            AmbitManager ambitMngr = Services.Get<AmbitManager>();
            // Switches all ambits off with the literal argument and rebuilds the list, which
            // rereads the registry to show the new state.
            ambitMngr.ControlAmbitLogActivity(false, "novalue");
            AmbitsToLog.ItemsSource = null;
            AmbitsToLog.ItemsSource = AmbitCollection;
        }

        private void SelectAllAmbits_Click(object sender, RoutedEventArgs e)
        {
            AmbitManager ambitMngr = Services.Get<AmbitManager>();
            // Same as Deselect All with true.
            ambitMngr.ControlAmbitLogActivity(true, "novalue");
            AmbitsToLog.ItemsSource = null;
            AmbitsToLog.ItemsSource = AmbitCollection;
        }

        private static void AmbitMenuItem_Checked(object sender, RoutedEventArgs e)
        {
            AmbitLogSelectionChanged(sender, true);
        }

        private static void AmbitMenuItem_Unchecked(object sender, RoutedEventArgs e)
        {
            AmbitLogSelectionChanged(sender, false);
        }

        private static void AmbitLogSelectionChanged(object sender, bool active)
        {
            MenuItem item = sender as MenuItem;
            AmbitManager ambitMngr = Services.Get<AmbitManager>();
            // just to make the compiler happy wrt @sender being null
            if (item != null)
            {
                // The header text is used as the ambit name. Activation calls the manager and then
                // logs; deactivation logs first and then calls it.
                string ambitName = item.Header.ToString();
            
                if (active)
                {
                    ambitMngr.ControlAmbitLogActivity(true, ambitName);
                    Log.Debug("Logging for ambit: " + ambitName + " has been activated.");
                }
                else
                {
                    Log.Debug("Logging for ambit: " + ambitName + " has been deactivated.");
                    ambitMngr.ControlAmbitLogActivity(false, ambitName);
                }
            }
        }

        private ObservableCollection<Control> AmbitCollection
        {
            // Each read builds a new collection with new items and handlers.
            get { return GetAmbitCollection(false); }
        }

        private ObservableCollection<Control> ModuleAmbitsCollection
        {
            get { return GetAmbitCollection(true); }
        }

        private void ApplyLogFileFilter(object sender, RoutedEventArgs e)
        {
            using (new Footprint())
            {
                String logFile = LogInfrastructure.GetCurrentLogFile();
                String logPath = Path.GetDirectoryName(logFile);
                // Temp.log in the log folder is the parser's temporary file. The dialog reappears
                // until an existing file is chosen; Cancel with no existing file ends the command.
                String pathTempFile = logPath + @"\Temp.log";
                System.Windows.Forms.OpenFileDialog ofd = new System.Windows.Forms.OpenFileDialog { Multiselect = false, InitialDirectory = logPath, Filter = "log files (*.log)|*.log" };
                System.Windows.Forms.DialogResult ofdRes = ofd.ShowDialog();
                while (!File.Exists(ofd.FileName))
                {
                    if (ofdRes == System.Windows.Forms.DialogResult.Cancel)
                    {
                        return;
                    }
                    ofdRes = ofd.ShowDialog();
                }

                // The filter entry stays disabled until the parser's completion callback runs
                // ShowFilteredLog.
                _filterLog.IsEnabled = false;

                // "trace.log" becomes "trace_FilteredLog.log"; Replace changes every ".log" in the
                // path. A file already named with the suffix is used as output too, so input and
                // output are then the same path.
                string filteredLogPath = ofd.FileName.Contains("_FilteredLog.log") ? ofd.FileName : ofd.FileName.Replace(".log", "_FilteredLog.log");
                FilteringCompleteDelegate callWhenFiltered = new FilteringCompleteDelegate(() => ShowFilteredLog(filteredLogPath));

                LogParser logParser = new LogParser();
                // Parsing runs on a background thread, which does not keep the process alive when
                // it exits.
                var thread = new Thread(() => logParser.Parse(ofd.FileName, pathTempFile, filteredLogPath, callWhenFiltered)) { IsBackground = true, Name = "LogParseThread" };
                thread.Start();
            }
        }

        private delegate void FilteringCompleteDelegate();

        private void ShowFilteredLog(string path)
        {
            // Called from the parse thread; Dispatcher.Invoke re-enables the entry on the UI
            // thread and waits for it before the file is opened.
            this.Dispatcher.Invoke(new Func<bool>(() => _filterLog.IsEnabled = true));
            EmergenceLog.StartNotepad(path);
        }

        private ObservableCollection<MenuItem> BrowserCanvasCollection
        {
            get
            {
                // Rebuilt on every read, with one item per open browser canvas; each item's click
                // opens dev tools for the canvas it captured.
                _browserCanvasCollection.Clear();
                foreach (var canvas in SapBrowserCanvas2.OpenBrowserCanvases)
                {
                    MenuItem item = new MenuItem() { Header = canvas.CanvasDescription };
                    item.Click += ((sender, e) => { SapBrowserCanvas2.OpenBrowserDevTools(canvas); });
                    _browserCanvasCollection.Add(item);
                }
                return _browserCanvasCollection;
            }
        }

        private void _toolsBrowserDevTools_SubmenuOpened(object sender, RoutedEventArgs e)
        {
            // Recomputes the canvas list each time the submenu opens, so it lists the canvases
            // open at that moment.
            _toolsBrowserDevToolsCanvases.ItemsSource = BrowserCanvasCollection;
        }
    }
}
