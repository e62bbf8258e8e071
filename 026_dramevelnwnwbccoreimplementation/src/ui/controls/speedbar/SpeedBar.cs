/*
 * Implements the search box of the shell, a text field whose typing fills a drop-down menu with
 * search and navigation results, and turns keys, clicks and Enter into navigation, SAP GUI OK
 * codes or searches. Text changes and focus events hand the text to a SpeedbarPopulation, which
 * fills the drop-down; choosing an entry runs OnGenericMenuItemClicked, which acts on the entry's
 * Tag. Keyboard handlers on the text box and the menu item move focus between them and page
 * through menu sections bounded by separators. Two one-shot flags tune repopulation: one skips the
 * search for a programmatic text change, the other forces a fresh population after the provider
 * settings dialog. A two-second timer swallows a second Enter in the text box.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Windows.Threading;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.model;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using System.Collections.Generic;
using dramevel.nw.nwbc.core.implementation.FocusHandling;
using dramevel.nw.nwbc.core.implementation.sapgui;
using RoutedEventArgs=System.Windows.RoutedEventArgs;
using RoutedEventHandler = System.Windows.RoutedEventHandler;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.httpruntime.navigation.portal;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.sapguiruntime.core;
using dramevel.nw.nwbc.model.api.runtime.search;
using MouseEventArgs=System.Windows.Input.MouseEventArgs;
using MouseButtonEventArgs=System.Windows.Input.MouseButtonEventArgs;
using KeyEventArgs=System.Windows.Input.KeyEventArgs;
using Key = System.Windows.Input.Key;
using KeyboardFocusChangedEventArgs=System.Windows.Input.KeyboardFocusChangedEventArgs;
using Keyboard = System.Windows.Input.Keyboard;
using ModifierKeys = System.Windows.Input.ModifierKeys;
using dramevel.nw.nwbc.core.implementation.ui.controls.speedbar;

namespace dramevel.nw.nwbc.core.implementation.ui.controls.speedbar
{
    /// <summary>
    /// The SpeedBar of the SmartNavigation.
    /// Interaction logic for SpeedBar.xaml
    /// </summary>
    public partial class SpeedBar : Grid
    {
        /// <summary>
        /// Translated once, when the type is initialized, so a later Translation.Refilled does not
        /// update it.
        /// </summary>
        public static string OPTIONS = Translation.Get(NwbcTextID.SH_SETTINGS_TITLE);

        /// <summary>The current OutlineBorderLineBrush value.</summary>
        public static readonly DependencyProperty OutlineBorderlineColorProperty
            = DependencyProperty.Register("OutlineBorderlineColor", typeof(Brush), typeof(SpeedBar), new UIPropertyMetadata(Brushes.Transparent));

        /// <summary>
        /// CLR wrapper of OutlineBorderlineColorProperty; the default brush is Brushes.Transparent.
        /// </summary>
        public Brush OutlineBorderlineColor
        {
            get { return (Brush)GetValue(OutlineBorderlineColorProperty); }
            set { SetValue(OutlineBorderlineColorProperty, value); }
        }

        /// <summary>
        /// Fills the drop-down with results for the current text; it is created with this control
        /// and lives as long as it does.
        /// </summary>
        private readonly SpeedbarPopulation _population;
        /// <summary>
        /// One-shot switch: ChangeTextWithoutSearch clears it, and OnSpeedTextTextChanged sets it
        /// back to true after each text change, whether or not it searched.
        /// </summary>
        private bool _shouldSearchOnTextChange = true;
        /// <summary>
        /// Runs while the text box is within two seconds of an Enter; while it is enabled, a
        /// further Enter is marked handled in the preview handler.
        /// </summary>
        private DispatcherTimer _enterDelayTimer;
        /// <summary>
        /// Set after the search provider dialog; the next PopulateResults call from a text change
        /// or focus event passes it on and then clears it.
        /// </summary>
        private bool _forceNewPoulation;

        public SpeedBar()
        {
            // Created before InitializeComponent, so it already exists when the markup is loaded
            // and any handler it wires uses _population.
            _population = new SpeedbarPopulation(this);

            InitializeComponent();

            _speedMenu.IsMainMenu = false;

            TranslateTexts();

            // Each focus event on the menu or its item refreshes the soft highlight and is marked
            // handled, so it does not travel on to parent elements.
            _speedMenu.GotKeyboardFocus += delegate(object sender, KeyboardFocusChangedEventArgs e) { SoftlyHightlightFirstSpeedMenuEntry(); SetHandled("sm.GotKeyboardFocus", e); };
            _speedMenu.GotFocus += delegate(object sender, RoutedEventArgs e) { SoftlyHightlightFirstSpeedMenuEntry(); SetHandled("sm.GotFocus", e); };
            _speedMenuItem.GotKeyboardFocus += delegate(object sender, KeyboardFocusChangedEventArgs e) { SoftlyHightlightFirstSpeedMenuEntry(); SetHandled("smi.GotKeyboardFocus", e); };
            _speedMenuItem.GotFocus += delegate(object sender, RoutedEventArgs e) { SoftlyHightlightFirstSpeedMenuEntry(); SetHandled("smi.GotFocus", e); };

            Loaded += SpeedBarLoaded;

            _speedText.PreviewKeyDown += OnSpeedTextPreviewKeyDown;
            _speedText.KeyDown += OnSpeedTextKeyDown;
            _speedMenuItem.PreviewKeyDown += OnSpeedMenuItemOnPreviewKeyDown;

            // Render priority and an interval of two seconds; it only starts when Enter is pressed
            // in the text box.
            _enterDelayTimer = new DispatcherTimer(DispatcherPriority.Render) { IsEnabled = false, Interval = new TimeSpan(0, 0, 0, 2) };
            _enterDelayTimer.Tick += _enterDelayTimer_Tick;
        }

        /// <summary>
        /// Keyboard handling inside the open drop-down. Without modifiers, Escape, Up on the first
        /// item and PageUp on the first item send focus back to the text box, while PageDown,
        /// PageUp, Home and End move between entries; Ctrl+Tab works as PageDown and Ctrl+Shift+Tab
        /// as PageUp.
        /// </summary>
        private void OnSpeedMenuItemOnPreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (Keyboard.Modifiers == ModifierKeys.None)
            {
                switch (e.Key)
                {
                    // Left is left to the menu's default handling and is not marked handled.
                    case Key.Left:
                        break;
                    case Key.Escape:
                        SetHandled("smi.PreviewKeyDown(Escape)", e);
                        NWBCFocusManager.Focus(_speedText);
                        break;
                    case Key.Up:
                        // Focus goes back to the text box only from the first item; the event is
                        // not marked handled, so in every other case the menu moves the highlight
                        // itself.
                        if (IsFirstMenuItemSelected())
                        {
                            NWBCFocusManager.Focus(_speedText);
                        }
                        break;
                    case Key.Next:
                        SetHandled("smi.PreviewKeyDown(PageDown)", e);
                        var menuItem = GetNextIndexForSpeedMenuPagination(true);
                        if(menuItem != null)
                        {
                            NWBCFocusManager.Focus(menuItem);
                        }
                        break;
                    case Key.Home:
                        SetHandled("smi.PreviewKeyDown(Home)", e);
                        if (_speedMenuItem.Items.Count > 0)
                        {
                            // Home focuses the first item as it is, even if that item is disabled.
                            var item = (UIElement)_speedMenuItem.Items[0];
                            NWBCFocusManager.Focus(item);
                        }
                        break;
                    case Key.End:
                        SetHandled("smi.PreviewKeyDown(End)", e);
                        if (_speedMenuItem.Items.Count > 0)
                        {
                            var item = (UIElement)_speedMenuItem.Items[_speedMenuItem.Items.Count - 1];
                            // If the last item is disabled and there are at least two items, the
                            // item before it gets focus instead.
                            if (!item.IsEnabled && _speedMenuItem.Items.Count > 1)
                            {
                                item = (UIElement)_speedMenuItem.Items[_speedMenuItem.Items.Count - 2];
                            }
                            NWBCFocusManager.Focus(item);
                        }
                        break;
                    case Key.Prior:
                        SetHandled("smi.PreviewKeyDown(PageUp)", e);

                        // On the first item, PageUp leaves the menu for the text box instead of
                        // paging.
                        if(IsFirstMenuItemSelected())
                        {
                            NWBCFocusManager.Focus(_speedText);
                            break;
                        }

                        var item2 = GetNextIndexForSpeedMenuPagination(false);
                        if (item2 != null)
                        {
                            NWBCFocusManager.Focus(item2);
                        }
                        break;
                }
            }
            else if (e.Key == Key.Tab && (Keyboard.Modifiers & ModifierKeys.Control) == ModifierKeys.Control)
            {
                SetHandled("smi.PreviewKeyDown(Tab)", e);
                // Shift is tested with a bit mask because Control is also held here.
                if ((Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
                {
                    if (IsFirstMenuItemSelected())
                    {
                        NWBCFocusManager.Focus(_speedText);
                    }
                    else
                    {
                        var item = GetNextIndexForSpeedMenuPagination(false);
                        if (item != null)
                        {
                            NWBCFocusManager.Focus(item);
                        }
                    }
                }
                else
                {
                    var item = GetNextIndexForSpeedMenuPagination(true);
                    if (item != null)
                    {
                        NWBCFocusManager.Focus(item);
                    }
                }
            }
        }

        /// <summary>
        /// Picks the placeholder text of the search box: a Fiori connection gets its own text, and
        /// every other connection gets the default one. It runs from the constructor and again on
        /// Translation.Refilled, through UI.Thread.RunOrBeginRun.
        /// </summary>
        private void TranslateTexts()
        {
            using (new Footprint<Ambits.Shell>())
            {
                UI.Thread.RunOrBeginRun(delegate
                    {
                        if (FederatedRuntime.INSTANCE.ActivePrimaryConnection is FioriConnection)
                        {
                            _speedText.InitialText = Translation.Get(NwbcTextID.SH_SEARCH_INITIAL_TEXT2);
                        }
                        else
                        {
                            _speedText.InitialText = Translation.Get(NwbcTextID.SH_SEARCH_INITIAL_TEXT);
                        }
                    });
            }
        }

        /// <summary>
        /// Runs on the first Loaded only, since it unsubscribes itself; it hooks retranslation and
        /// registers the control as focus navigation group 2.
        /// </summary>
        private void SpeedBarLoaded(object sender, RoutedEventArgs e)
        {
            Translation.Refilled += TranslateTexts;
            NWBCFocusManager.AddNavigationGroup(this, 2 /* SpeedBar */);

            Loaded -= SpeedBarLoaded;
            Unloaded += SpeedBarUnloaded;
        }

        /// <summary>
        /// Undoes the Refilled subscription so that translation refills no longer reach an unloaded
        /// control.
        /// </summary>
        private void SpeedBarUnloaded(object sender, RoutedEventArgs e)
        {
            Translation.Refilled -= TranslateTexts;

            Unloaded -= SpeedBarUnloaded;
        }

        /// <summary>
        /// Colours the background of the first enabled entry, and only that one, while the
        /// drop-down is open and has items. It uses the sapLaunchBoxHitMarkerColor resource brush
        /// while the text box has keyboard focus, which marks the entry Enter would start, and
        /// transparent otherwise. A closed or empty drop-down leaves every background unchanged.
        /// </summary>
        internal void SoftlyHightlightFirstSpeedMenuEntry()
        {
            MenuItem smi = _speedMenuItem;

            var smiIsToolOpen = smi.IsSubmenuOpen && smi.Items.Count > 0;

            try
            {
                foreach (object element in smi.Items)
                {
                    if (element is ItemsControl)
                    {
                        var elm = element as ItemsControl;
                        if (smiIsToolOpen && elm.IsEnabled)
                        {
                            elm.Background = _speedText.IsKeyboardFocused ? App.Current.Resources["sapLaunchBoxHitMarkerColor"] as SolidColorBrush : Brushes.Transparent;
                            break;
                        }
                    }
                }
            }
            catch (InvalidCastException)
            { }
        }

        /// <summary>
        /// Enter in the text box. With a SAP GUI connection the typed text goes as an OK code to
        /// the session of the last used shell window and the box is cleared; with any other
        /// connection the first enabled drop-down entry is started.
        /// </summary>
        private void OnSpeedTextKeyDown(object sender, KeyEventArgs e)
        {
            switch (e.Key)
            {
                case Key.Return:
                    {
                        var connection = FederatedRuntime.INSTANCE.ActivePrimaryConnection;
                        if (connection is SapGuiConnection)
                        {
                            ShellWindow sw = ShellWindow.LastUsedShellWindow;
                            ICanvasContainer ws = sw.CanvasContainer;
                            string sessionId = ws.SessionInfo.Session.Id.ToString();
                            SapGuiController.SendOkCode(sessionId, _speedText.Text);
                            _speedText.Text = "";
                        }
                        else
                        {
                            StartFirstDropdownEntry();
                        }
                        break;
                    }
            }
        }

        /// <summary>
        /// Preview keys of the text box, with no modifier held: Escape clears the text, Down or
        /// PageDown opens the drop-down and focuses its first enabled entry, and Enter drives the
        /// repeat timer.
        /// </summary>
        private void OnSpeedTextPreviewKeyDown(object sender, KeyEventArgs e)
        {
            Log.Verbose("OnSpeedTextPreviewKeyDown: ", e.Key, " - ", Keyboard.Modifiers);
            if (Keyboard.Modifiers == ModifierKeys.None)
            {
                switch (e.Key)
                {
                    case Key.Escape:
                        SetHandled("st.PreviewKeyDown(Escape)", e);
                        _speedText.Text = "";
                        break;

                    case Key.Next:
                    case Key.Down:
                        SetHandled("st.PreviewKeyDown(Down|PageDown)", e);

                        // With no results nothing happens, though the key is still marked handled.
                        if (_speedMenuItem.Items.Count > 0)
                        {
                            _speedMenuItem.IsSubmenuOpen = true;
                            try
                            {
                                foreach (object element in _speedMenuItem.Items)
                                {
                                    if (element is ItemsControl)
                                    {
                                        var elm = element as ItemsControl;
                                        if (elm.IsEnabled)
                                        {
                                            NWBCFocusManager.Focus(elm);
                                            break;
                                        }
                                    }
                                }
                                // Runs after focus has moved, so the highlight is set for the new
                                // focus state.
                                SoftlyHightlightFirstSpeedMenuEntry();
                            }
                            catch (InvalidCastException)
                            { }
                        }
                        break;

                    case Key.Return:
                        // A second Enter within two seconds of the previous one is marked handled,
                        // so OnSpeedTextKeyDown does not act on it again. For example, Enter at 0
                        // s navigates, and Enter at 1 s is swallowed.
                        if (_enterDelayTimer.IsEnabled)
                        {
                            SetHandled("st.PreviewKeyDown(Enter)", e);
                        }
                        _enterDelayTimer.Start();
                        break;
                }
            }
        }

        private void _enterDelayTimer_Tick(object sender, EventArgs e)
        {
            // Ends the two-second window, so the next Enter is handled as usual.
            _enterDelayTimer.Stop();
        }

        #region static methods

        /// <summary>
        /// Starts the first enabled entry of the drop-down. If that entry has sub-items, its first
        /// sub-item is started instead, so a search provider group runs its first choice. It passes
        /// null event args, which skips the Enter check in OnGenericMenuItemClicked, and it does
        /// nothing when the drop-down is empty.
        /// </summary>
        internal void StartFirstDropdownEntry()
        {
            MenuItem smi = _speedMenuItem;

            var smiIsToolOpen = smi.Items.Count > 0;

            if (smiIsToolOpen)
            {
                foreach (object element in smi.Items)
                {
                    if (element is ItemsControl)
                    {
                        var elm = element as ItemsControl;
                        if (elm.IsEnabled)
                        {
                            var mi = (MenuItem)elm;
                            var o = mi.HasItems ? mi.Items[0] : mi ;

                            OnGenericMenuItemClicked(o, null);
                            return;
                        }
                    }
                }
            }
        }

        #region helper methods

        /// <summary>
        /// Checks wether the first entry in the speedmenu drop down is highlighted.
        /// </summary>
        /// <returns>True, if the first menu item is highlighted, otherwise false.</returns>
        private bool IsFirstMenuItemSelected()
        {
            // Selected here means the first entry has keyboard focus.
            if (_speedMenuItem.Items.Count > 0)
            {
                var mi = _speedMenuItem.Items[0] as MenuItem;
                return (mi != null && mi.IsKeyboardFocused);
            }
            return false;
        }

        /// <summary>
        /// Finds the PageUp or PageDown target relative to the focused entry. A target is the first
        /// enabled MenuItem after the list start or after a separator, plus the last enabled
        /// MenuItem. Example: items A, B, separator, C, separator, disabled E, F give targets 0, 3
        /// and 6, with F at index 6 the last enabled entry. From B at index 1, PageDown gives C and
        /// PageUp gives A. Without a focused MenuItem, or with no target in that direction, the
        /// result is null.
        /// </summary>
        private MenuItem GetNextIndexForSpeedMenuPagination(bool isPageDown)
        {
            var visibleIndexes = new List<int>();
            var focusedMenuItemIndex = -1;
            // Starts true, so the first enabled entry of the list counts as a section start.
            var prevMenuItemWasSeparator = true;
            var lastEnabledMenuItemIndex = -1;

            for (int i = 0; i < _speedMenuItem.Items.Count; i++)
            {
                var item = _speedMenuItem.Items[i];

                if (item is Separator)
                {
                    prevMenuItemWasSeparator = true;
                }
                else
                {
                    var menuItem = item as MenuItem;
                    if (menuItem != null)
                    {
                        if (menuItem.IsEnabled)
                        {
                            lastEnabledMenuItemIndex = i;
                        }

                        if (menuItem.IsFocused)
                        {
                            focusedMenuItemIndex = i;
                        }

                        // A disabled entry after a separator keeps the flag set, so the next
                        // enabled entry of that section becomes the target.
                        if (prevMenuItemWasSeparator && menuItem.IsEnabled)
                        {
                            prevMenuItemWasSeparator = false;
                            visibleIndexes.Add(i);
                        }
                    }
                }
            }
            // Appends the last enabled entry when it is not already the final target, so PageDown
            // can reach the end of the list.
            if (lastEnabledMenuItemIndex >= 0 && visibleIndexes.Count > 0 && visibleIndexes[visibleIndexes.Count - 1] != lastEnabledMenuItemIndex)
            {
                visibleIndexes.Add(lastEnabledMenuItemIndex);
            }

            if (focusedMenuItemIndex < 0)
            {
                return null;
            }

            if (isPageDown)
            {
                //On Windows, Page up/down works this way:
                //The last Separator before an menu item defines a section and the first usable (enabled) menu entry of a section
                //is the paging destination.
                //Last user enabled menu item of the speed menu is another such a destination.
                for (var i = 0; i < visibleIndexes.Count; i++)
                {
                    if (visibleIndexes[i] > focusedMenuItemIndex)
                    {
                        return (MenuItem)_speedMenuItem.Items[visibleIndexes[i]];
                    }
                }
            }
            else
            {
                for (var i = visibleIndexes.Count - 1; i >= 0; i--)
                {
                    if (visibleIndexes[i] < focusedMenuItemIndex)
                    {
                        return (MenuItem)_speedMenuItem.Items[visibleIndexes[i]];
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// The CanvasWindow this control sits in, looked up through the visual ancestors on each
        /// call.
        /// </summary>
        internal CanvasWindow ParentWindow
        {
            get { return this.Ancestor<CanvasWindow>(); }
        }

        /// <summary>
        /// Sets the text without starting a search; the next TextChanged sees the cleared flag,
        /// skips population and turns the flag back on.
        /// </summary>
        internal void ChangeTextWithoutSearch(string newText)
        {
            _shouldSearchOnTextChange = false;
            _speedText.Text = newText;
        }

        #endregion

        #endregion

        #region event handler

        /// <summary>
        /// Repopulates the drop-down for the new text unless ChangeTextWithoutSearch has just
        /// suppressed it; a pending forced population is used up here.
        /// </summary>
        private void OnSpeedTextTextChanged(object sender, TextChangedEventArgs e)
        {
            using (new Footprint())
            {
                if (_shouldSearchOnTextChange)
                {
                    _population.PopulateResults((TextBox)sender, _forceNewPoulation);
                    _forceNewPoulation = false;
                }
                _shouldSearchOnTextChange = true;
            }
        }

        /// <summary>
        /// Acts on a chosen drop-down entry according to the type of its Tag. It is reached by a
        /// menu click or, with null args, from StartFirstDropdownEntry. When the keyboard is used
        /// and the text box has focus, a click only goes through if the source entry carries the
        /// EnterPressed mark set by OnSpeedMenuItemPreviewKeyDown, and the mark is cleared on the
        /// way; any other such click starts the first entry instead.
        /// </summary>
        internal void OnGenericMenuItemClicked(object sender, RoutedEventArgs e)
        {
            var menuItem = (MenuItem)sender;
            var tag = menuItem.Tag;

            var recentInputDevice = NWBCFocusManager.MostRecentInputDevice;
            if (recentInputDevice == RecentInputDevice.Keyboard && _speedText.IsKeyboardFocused && e != null && e.OriginalSource is MenuItem)
            {
                // This is Enter-key case
                var emi = e.OriginalSource as MenuItem;
                if (GetEnterPressed(emi))
                {
                    // Skip click on Enter key
                    SetEnterPressed(emi, false);
                }
                else
                {
                    StartFirstDropdownEntry();
                    return;
                }
            }

            using (new Footprint(null, tag))
            {
                // The drop-down is closed before the entry's action runs.
                if (_speedMenu.IsMouseCaptured)
                {
                    _speedMenu.ReleaseMouseCapture();
                }

                _speedMenuItem.IsSubmenuOpen = false;

                // sapbc://settings names the personalize page: it opens in the settings dialog, as Settings > Personalize does.
                if (tag is NavigationContext && ((NavigationContext)tag).Node.Url == typeof(SettingsDialog.ViewModels.PersonalizePageViewModel).FullName)
                {
                    if (e != null)
                    {
                        e.Handled = true;
                    }
                    ShellMenu.ShowPersonalizeDialog();
                }
                else if (tag is NavigationContext)
                {
                    if (e != null)
                    {
                        e.Handled = true;
                    }
                    var ctx = (NavigationContext)tag;
                    // Ctrl or Shift held at click time may change the navigation mode.
                    ctx.NavigationMode = NavigationController.CheckCtrlShiftKey(ctx.NavigationMode);

                    if (FederatedRuntime.INSTANCE.ActivePrimaryConnection is HttpConnection && ctx.Node is PortalNode)
                    {
                        // On an HTTP connection, a classical portal node is resolved by its URL
                        // and opened in the default window; every other node goes through the
                        // navigation controller.
                        if (ctx.Node.CanvAppType.Equals(CanvasAppType.CANVAPP_TYPE_CLASSICAL))
                        {
                            var resolvingContext = new NavTargetResolvingRequest(ctx.Node.Url, LsapiNavMode.DEFAULT_WINDOW);
                            ((HttpConnection)FederatedRuntime.INSTANCE.ActivePrimaryConnection).ResolveAndNavigate(resolvingContext);
                        }
                        else
                        {
                            App.Current.NavigationController.Navigate(ctx);
                        }
                    }
                    else
                    {
                        App.Current.NavigationController.Navigate(ctx);
                    }
                }
                else if (tag is dramevel.nw.nwbc.util.Tuple<SingleSearchService, string>)
                {
                    // The tuple holds the search service and the query to run with it.
                    var tuple = (dramevel.nw.nwbc.util.Tuple<SingleSearchService, string>)tag;
                    var searchService = tuple.first;
                    if (e != null)
                    {
                        e.Handled = true;
                    }
                    OnSearchItemClicked(searchService, tuple.second);
                }
                // A quick URL of a tool page (sapbc://history, edgeextensions, sqliteviewer) holds its command, which opens the page.
                else if (tag is RoutedNwbcUiCommand)
                {
                    if (e != null)
                    {
                        e.Handled = true;
                    }
                    ((RoutedNwbcUiCommand)tag).Execute(null, this);
                }
                else
                {
                    // An unknown tag is only logged; the text is still cleared below.
                    Log.Error("Unknown tag: " + tag);
                }
                // Clearing the text raises TextChanged, and so the drop-down is repopulated for
                // the empty text.
                _speedText.Text = "";
            }
        }

        /// <summary>
        /// Runs the chosen search in the session of the enclosing CanvasWindow and records the
        /// service as the last used static one in the population.
        /// </summary>
        private void OnSearchItemClicked(SingleSearchService searchService, string query)
        {
            using (new Footprint())
            {
                CanvasWindow cw = this.Ancestor<CanvasWindow>();
                Session session = cw.CanvasContainer.SessionInfo.Session;

                _population.LastUsedStaticSearchService = searchService;
                Search(session, searchService, query.Trim());
            }
        }

        /// <summary>
        /// Closes a search provider submenu when the mouse leaves it.
        /// </summary>
        internal void OnSearchSubMenuMouseLeave(object sender, MouseEventArgs e)
        {
            var menuItem = (MenuItem)sender;
            menuItem.IsSubmenuOpen = false;
        }

        /// <summary>
        /// Keeps a search provider submenu open when it is clicked.
        /// </summary>
        internal void OnSearchSubMenuPreviewMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            var menuItem = (MenuItem)sender;
            menuItem.IsSubmenuOpen = true;
        }

        /// <summary>
        /// Down, Right, Enter or Space on the provider entry itself opens its submenu and focuses
        /// its first item. Keys bubbling up from a child are ignored, and the key is marked handled
        /// even when the submenu is empty.
        /// </summary>
        public void OnSearchSubMenuKeyDown(object sender, KeyEventArgs e)
        {
            if (sender == e.OriginalSource)
            {
                if ((e.Key == Key.Down) || (e.Key == Key.Right) || (e.Key == Key.Return) || (e.Key == Key.Space))
                {
                    var menuItem = (MenuItem)sender;
                    if (menuItem.Items.Count > 0)
                    {
                        menuItem.IsSubmenuOpen = true;
                        var menuItemToFocus = menuItem.Items[0] as IInputElement;
                        if (menuItemToFocus != null)
                        {
                            Keyboard.Focus(menuItemToFocus);
                        }
                    }
                    e.Handled = true;
                }
            }
        }

        /// <summary>
        /// Opens the search provider settings dialog and forces the search results
        /// to be populated anew.
        /// </summary>
        /// <param name="sender">the object that created the event</param>
        /// <param name="e">the events arguments</param>
        private void OnOptionsButtonClick(object sender, RoutedEventArgs e)
        {
            // Open a dialog to set search provider settings
            ShellMenu.ShowSearchproviderConfigDialog();

            // reload search providers
            _forceNewPoulation = true;
        }

        /// <summary>
        /// Both cases mark the event handled; they differ only in the scope written to the log.
        /// </summary>
        private void OnSpeedMenuItemSubmenuClosed(object sender, RoutedEventArgs e)
        {
            if (e.OriginalSource != _speedMenuItem)
            {
                SetHandled("smi.SubmenuClosed(nested)", e);
            }
            else
            {
                SetHandled("smi.SubmenuClosed", e);
            }
        }

        /// <summary>
        /// Entering the search box populates the drop-down at once, so results appear without
        /// typing.
        /// </summary>
        private void OnSpeedTextGotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            using (new Footprint())
            {
                _population.PopulateResults(_speedText, _forceNewPoulation);
                _forceNewPoulation = false;
            }
        }

        private void OnSpeedTextGotFocus(object sender, RoutedEventArgs e)
        {
            using (new Footprint())
            {
                _population.PopulateResults(_speedText, _forceNewPoulation);
                _forceNewPoulation = false;
            }
        }

        /// <summary>
        /// Attached flag on a MenuItem that records that Enter was pressed on it while it had
        /// keyboard focus, so OnGenericMenuItemClicked can tell a keyboard Enter from another
        /// click.
        /// </summary>
        public static readonly DependencyProperty EnterPressedProperty =
            DependencyProperty.RegisterAttached("EnterPressed", typeof(bool), typeof(SpeedBar), new PropertyMetadata(false));

        public static bool GetEnterPressed(DependencyObject obj)
        {
            return (bool)obj.GetValue(EnterPressedProperty);
        }

        public static void SetEnterPressed(DependencyObject obj, bool value)
        {
            obj.SetValue(EnterPressedProperty, value);
        }

        /// <summary>
        /// Preview keys of the menu item. Enter marks the focused source entry with EnterPressed.
        /// Up or PageUp on the second entry returns focus to the text box when the first entry is
        /// disabled. Navigation and modifier keys pass unchanged, and any other key from a child
        /// entry sends focus back to the text box, so typing goes on there.
        /// </summary>
        private void OnSpeedMenuItemPreviewKeyDown(object sender, KeyEventArgs e)
        {
            switch (e.Key)
            {
                case Key.Return:
                    if (e.OriginalSource != null && e.OriginalSource is MenuItem && (e.OriginalSource as MenuItem).IsKeyboardFocused)
                    {
                        SetEnterPressed(e.OriginalSource as MenuItem, true);
                    }
                    break;
                case Key.Prior: // page up
                case Key.Up:
                    {
                        try
                        {
                            var items = ((MenuItem)sender).Items;
                            // The first entry is treated as a disabled header, so the second entry
                            // is the first one reachable.
                            if (items.Count > 1 && ((MenuItem)items[1]).IsHighlighted && !((MenuItem)items[0]).IsEnabled)
                            {
                                _speedText.Focus();
                            }
                        }
                        catch (InvalidCastException)
                        { }
                        break;
                    }
                case Key.Tab:
                case Key.Escape:
                case Key.Next:
                case Key.Left:
                case Key.Right:
                case Key.Down:
                case Key.LeftShift:
                case Key.RightShift:
                case Key.LeftCtrl:
                case Key.RightCtrl:
                    break;
                default:
                    if (sender != e.OriginalSource)
                    {
                        _speedText.Focus();
                    }
                    break;

            }
        }

        #region internal speed menu helper

        /// <summary>
        /// Resets the search providers in the runtime and forgets the last used static search
        /// service of the speed bar in the last used shell window, when that window and its tabbed
        /// container exist.
        /// </summary>
        internal static void ResetSearchProvidersUi()
        {
            FederatedRuntime.INSTANCE.ResetSearchProviders();
            if (ShellWindow.LastUsedShellWindow != null &&
                ShellWindow.LastUsedShellWindow._tabbedContainer != null)
            {
                ShellWindow.LastUsedShellWindow._tabbedContainer._speedBar._population._lastUsedStaticSearchService = null;
            }
        }

        #endregion
        #region search helper

        /// <summary>
        /// Runs one query through a search service. The length check uses the text before trimming:
        /// more than 1000 characters shows a tray balloon quoting the first 100 and stops. A null
        /// service or a query that is empty after trimming is only logged. A standalone service
        /// searches directly, and a classic canvas service resolves a navigation node and navigates
        /// to it; other service types do nothing here.
        /// </summary>
        internal static void Search(Session session, SingleSearchService searchService, string searchText)
        {
            if (searchText.Length > 1000 /* max. length supported by NetWeaver system */)
            {
                NwbcTrayIcon.INSTANCE.ShowBalloon(System.Windows.Forms.ToolTipIcon.Info, Translation.Get(NwbcTextID.SH_QUERY_TOO_LONG_TITLE), Translation.Get(NwbcTextID.SH_QUERY_TOO_LONG_TEXT, searchText.TruncateRight(100)), null);
                return;
            }

            if (searchService == null)
            {
                Log.Error("No search service available.");
                return;
            }

            searchText = searchText.Trim();
            if (searchText.Length <= 0)
            {
                Log.Error("Normal search but no search text available.");
                return; // nothing to search for
            }

            if (searchService is StandaloneSearchService)
            {
                ((StandaloneSearchService)searchService).TriggerSearch(searchText);                
            }

            if (searchService is ClassicCanvasSearchService)
            {
                var node = ((ClassicCanvasSearchService)searchService).GetSearchNode(searchText);
                if (node == null)
                {
                    Log.Error("No navigation node for search text '", searchText, "' on search provider '", searchService, "' available.");
                    return; // no node available to search
                }

                // The navigation mode starts as the default window and may be changed by Ctrl or
                // Shift. The calling session is recorded when a session exists.
                NavigationContext context = new NavigationContext(node)
                    {
                        NavigationMode = NavigationController.CheckCtrlShiftKey(LsapiNavMode.DEFAULT_WINDOW),
                        CallingSessionId = session != null ? session.Id : null,
                    };

                // Navigation is queued on the UI thread and is not run inside this call.
                UI.Thread.BeginRun(delegate { App.Current.NavigationController.Navigate(context); });
            }
        }

        #endregion

        #endregion

        #region handle focus

        /// <summary>
        /// Writes the scope to the verbose log and marks the routed event handled, which stops
        /// further routing to handlers that do not ask for handled events.
        /// </summary>
        private static void SetHandled(string scope, RoutedEventArgs e)
        {
            Log.Verbose("Handled: " + scope);
            e.Handled = true;
        }

        #endregion
    }
}
