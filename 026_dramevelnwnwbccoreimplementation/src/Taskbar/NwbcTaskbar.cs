/*
 * Mirrors the application's tabs into the Windows taskbar. Each tab gets a tabbed-thumbnail
 * preview attached to its shell window, and tab add, remove, activate and title changes are also
 * sent to NdaHandler. A lazily created singleton keeps a dictionary from tab id to TaskbarData
 * (tab, thumbnail, canvas handle, shell window) that nearly every method consults. A tab normally
 * passes through CreateEmptyTab (a dummy thumbnail under a counter-based id), then AddNewTab
 * (bound to the real canvas window), then Update, SetActiveTab and SortTabs as it changes, and
 * finally RemoveTab. Preview bitmaps are grabbed from the shell window when a thumbnail requests
 * one, and a one-second background timer invalidates the previews of active tabs. Thumbnail events
 * (activate, close, minimize, maximize) are routed back to the tab's view model and shell window,
 * and all preview work is gated by a static flag that CheckConfigState recomputes.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using Size = System.Drawing.Size;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.core.implementation.desktopagent;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.core.implementation.Taskbar.api;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.win32;

namespace dramevel.nw.nwbc.core.implementation.Taskbar
{
    public partial class NwbcTaskbar
    {
        //Stores enabled state of tab preview.
        private static bool _tabPreviewEnabled;
        /// <summary>
        /// Holds the singleton that the Instance getter creates on first access.
        /// </summary>
        private static volatile NwbcTaskbar _instance;
        /// <summary>
        /// Keyed by TabModel.Id. Entries are added only by CreateEmptyTab while previews are
        /// enabled and removed only by RemoveTab; disabling previews in CheckConfigState
        /// unregisters the thumbnails but keeps the entries.
        /// </summary>
        private readonly Dictionary<string, TaskbarData> _internalTabList;
        /// <summary>
        /// Invalidates the previews of active tabs once per second. It is started when previews are
        /// enabled and tabs exist, and stopped when the last tab is removed, when previews are
        /// disabled, or after an OutOfMemoryException while refreshing a bitmap.
        /// </summary>
        private readonly DispatcherTimer _timer;
        private readonly NwbcJumplist _jumpList;
        private bool _showSystemInfo;
        /// <summary>
        /// Initial vertical PeekOffset in pixels for dummy thumbnails; RefreshBitmap later replaces
        /// it with an offset computed from the real window and canvas sizes.
        /// </summary>
        private const int TABHEIGHT = 106;
        /// <summary>
        /// Source of ids for dummy thumbnails. It starts at 1000 and grows by one for each
        /// thumbnail created, so the first dummy gets 1000 and the next 1001. The value becomes the
        /// thumbnail's window handle until AddNewTab replaces it with the canvas handle.
        /// </summary>
        private static int _count = 1000;

        // Getter of current instance.
        public static NwbcTaskbar Instance
        {
            get
            {
                // The constructor runs on the first caller's thread, so the DispatcherTimer it
                // creates ticks on that thread's dispatcher.
                return _instance ?? (_instance = new NwbcTaskbar());
            }
        }

        internal static bool TabPreviewEnabled
        {
            // Both the static constructor and CheckConfigState compute this flag with the same
            // expression: RunningOnWin7 and the NWBC_TASKBAR setting must both be true.
            get { return _tabPreviewEnabled; }
        }

        static NwbcTaskbar()
        {
            _tabPreviewEnabled = CoreHelper.RunningOnWin7 &&
                                 (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.NWBC_TASKBAR, false);
        }

        //Initializes taskbar and tab previews.
        private NwbcTaskbar()
        {
            _showSystemInfo = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.RESIZE_SYSTEMINFO_DIALOG, false);

            // Only logs. Construction continues on any OS, and previews stay off there because the
            // static flag also requires RunningOnWin7.
            if (!CoreHelper.RunningOnWin7)
            {
                Log.Verbose("Taskbar feature not supported because OS Version < Win7");
            }

            _internalTabList = new Dictionary<string, TaskbarData>();

            // Background priority lets ticks wait behind higher-priority dispatcher work. The
            // timer starts here only if previews are already enabled; otherwise CreateEmptyTab or
            // CheckConfigState starts it.
            _timer = new DispatcherTimer(DispatcherPriority.Background);
            _timer.Tick += OnTimerTick;
            _timer.Interval = TimeSpan.FromMilliseconds(1000);

            if (TabPreviewEnabled)
            {
                _timer.Start();
            }

            // The jump list is created whatever the preview flag says, so ClearJumpList and
            // RefreshJumpList work even with previews off.
            _jumpList = new NwbcJumplist();
        }

        // Calling this function will make a new empty tab in taskbar.
        public void CreateEmptyTab(TabModel tab)
        {
            if (tab == null)
                return;

            using (new Footprint<Ambits.Taskbar>("NwbcTaskbar.CreateEmptyTab: tab = " + tab + "(Id = " + tab.Id + ")"))
            {
                // The tab's own shell window is preferred, with LastUsedShellWindow as the
                // fallback; if neither exists, nothing is sent and no thumbnail is made.
                MainCanvasContainer container = tab.FetchCanvasContainer();
                ShellWindow sw = container.FetchShellWindow();

                if (sw == null)
                {
                    sw = ShellWindow.LastUsedShellWindow;
                }

                if (sw == null)
                    return;

                IntPtr hwnd = sw.HWND;
                // NdaHandler is told about the tab before the preview check, so it hears about
                // every tab even when previews are disabled.
                NdaHandler.Instance.SendAddTab(hwnd, tab.Id, tab.Title, tab.IsActive);

                if (!TabPreviewEnabled)
                {
                    Log.Verbose("NwbcTaskbar.tabPreviewEnabled = false => return directly");
                    return;
                }

                // The counter value serves as the thumbnail's window handle until AddNewTab reads
                // it back from Thumbnail.WindowHandle to reassign the preview.
                IntPtr uniqueId = new IntPtr(_count);
                _count++;

                TabbedThumbnail thumbnail = new TabbedThumbnail(hwnd, uniqueId)
                {
                    IsDummy = true,
                    // Set PeekOffset, because NwbcWindowBitmapGrabber.NwbcGrabWindowBitmap returns bitmaps with tab height = 106.
                    PeekOffset = new Vector(0, TABHEIGHT)
                };
                // The thumbnail is registered with the taskbar before the dictionary insert. If
                // the id is already present, the earlier entry stays in the dictionary.
                TaskbarManager.Instance.TabbedThumbnail.AddThumbnailPreview(thumbnail);
                TaskbarData taskbarData = new TaskbarData(tab, thumbnail, IntPtr.Zero, sw);

                if (!_internalTabList.ContainsKey(tab.Id))
                {
                    _internalTabList.Add(tab.Id, taskbarData);
                }

                RegisterEventHandler(thumbnail);
                // Must come after the insert because SetActiveTab looks the tab up in the
                // dictionary. It makes the new tab the active one in the taskbar even when
                // tab.IsActive is false, and it sends SendSetActiveTab to NdaHandler.
                SetActiveTab(tab);

                Log.Verbose("Call Update Taskbar from NwbcTaskbar.CreateEmptyTab");
                // While the thumbnail is a dummy, Update sets only the thumbnail title and leaves
                // tabData.Title unchanged. The Update call in AddNewTab therefore still sees a
                // title change and sends it to NdaHandler.
                Update(tab);
                SortTabs();

                _timer.Start();
            }
        }

        // Set parent window handle (taskbar).
        public void AddNewTab(IntPtr parentHwnd, IntPtr canvasHwnd, TabModel tab)
        {
            if (tab == null)
                return;

            using (new Footprint<Ambits.Taskbar>("NwbcTaskbar.AddNewTab: parentHwnd=" + parentHwnd.ToString("X") + " canvasHwnd=" + canvasHwnd.ToString("X") + " tab=" + tab + "(Id=" + tab.Id + ")"))
            {
                // Unlike CreateEmptyTab, this returns without contacting NdaHandler when previews
                // are disabled.
                if (!TabPreviewEnabled)
                {
                    Log.Verbose("NwbcTaskbar.tabPreviewEnabled = false => return directly");
                    return;
                }

                // Creates the entry if it is missing, so the lookup below normally finds one.
                if (!_internalTabList.ContainsKey(tab.Id))
                {
                    CreateEmptyTab(tab);
                }

                TaskbarData taskbarData = _internalTabList[tab.Id];
                if (taskbarData != null)
                {
                    // Keeps the counter-based id, because ReassignThumbnailPreview needs the
                    // previous handle to move the registration to the canvas window.
                    IntPtr uniqueId = taskbarData.Thumbnail.WindowHandle;
                    // Setting Handle enables RefreshBitmap, which grabs nothing while Handle is
                    // IntPtr.Zero. Clearing IsDummy lets Update store titles and notify
                    // NdaHandler.
                    taskbarData.Handle = canvasHwnd;
                    taskbarData.Thumbnail.ParentWindowHandle = parentHwnd;
                    taskbarData.Thumbnail.WindowHandle = canvasHwnd;
                    taskbarData.Thumbnail.IsDummy = false;
                    taskbarData.RegisterShellWndResizeEvent();

                    TaskbarManager.Instance.TabbedThumbnail.ReassignThumbnailPreview(taskbarData.Thumbnail, uniqueId);

                    Log.Verbose("Call Update Taskbar from NwbcTaskbar.AddNewTab");
                    Update(tab);
                    SortTabs();
                }
            }
        }

        // Call this function if you need to remove the tab.
        public void RemoveTab(TabModel tab)
        {
            // tab must not be null; unlike CreateEmptyTab, this method dereferences it without a
            // check.
            using (new Footprint<Ambits.Taskbar>("NwbcTaskbar.RemoveTab: tabId=" + tab.Id))
            {
                var container = tab.FetchCanvasContainer();
                var sw = container.FetchShellWindow();
                if (sw != null)
                {
                    // Only the tab's own shell window is used here, with no LastUsedShellWindow
                    // fallback, so nothing is sent when the tab has no shell window.
                    NdaHandler.Instance.SendRemoveTab(sw.HWND, tab.Id);
                }

                if (!TabPreviewEnabled)
                {
                    return;
                }

                if (_internalTabList.ContainsKey(tab.Id))
                {
                    TaskbarData taskbarData = _internalTabList[tab.Id];
                    if (taskbarData != null)
                    {
                        // Handlers are detached before the thumbnail is unregistered and disposed.
                        // The entry leaves the dictionary before TaskbarData is disposed, so
                        // lookups no longer reach it.
                        UnregisterEventHandler(taskbarData.Thumbnail);
                        TaskbarManager.Instance.TabbedThumbnail.RemoveThumbnailPreview(taskbarData.Thumbnail);

                        taskbarData.Thumbnail.Dispose();
                        taskbarData.UnregisterShellWndResizeEvent();

                        _internalTabList.Remove(tab.Id);

                        taskbarData.Dispose();

                        // Remaining tabs are re-sorted. Once the list is empty the timer stops,
                        // and the next CreateEmptyTab starts it again.
                        if (_internalTabList.Count > 0)
                        {
                            SortTabs();
                        }
                        else
                        {
                            _timer.Stop();
                        }
                    }
                }
                else
                {
                    Log.Verbose("NwbcTaskbar.RemoveTab: Tab with Id=" + tab.Id + " not found.");
                }
            }
        }

        //Must be called when a tab become active.
        public void SetActiveTab(TabModel tab)
        {
            // tab must not be null; it is dereferenced here without a check.
            using (new Footprint<Ambits.Taskbar>("NwbcTaskbar.SetActiveTab: tabId=" + tab.Id))
            {
                var container = tab.FetchCanvasContainer();
                var sw = container.FetchShellWindow();
                if (sw == null)
                {
                    sw = ShellWindow.LastUsedShellWindow;
                }

                if (sw == null)
                    return;

                NdaHandler.Instance.SendSetActiveTab(sw.HWND, tab.Id);

                if (!TabPreviewEnabled)
                {
                    return;
                }

                if (_internalTabList.ContainsKey(tab.Id))
                {
                    TaskbarData activeTab = _internalTabList[tab.Id];
                    if (activeTab != null)
                    {
                        // Active flags change only for tabs on the same shell window, so each
                        // window keeps its own active tab. For example, with window A holding tabs
                        // 1 and 2 and window B holding tab 3, activating tab 2 sets 1 to false and
                        // 2 to true, and 3 keeps its flag. OnTimerTick refreshes only the tabs
                        // flagged active.
                        TaskbarManager.Instance.TabbedThumbnail.SetActiveTab(activeTab.Thumbnail);

                        foreach (var taskbarData in _internalTabList.Values)
                        {
                            if (taskbarData.ShellWindow.Equals(sw))
                            {
                                taskbarData.Active = taskbarData.Tab.Id == tab.Id;
                            }
                        }
                    }
                }
            }
        }

        //Calling this function will update a tab.
        public void Update(TabModel tab)
        {
            using (new Footprint<Ambits.Taskbar>("NwbcTaskbar.Update: tabId=" + tab.Id))
            {
                // Tabs without an entry are ignored, which happens whenever previews were disabled
                // when the tab was created.
                TaskbarData tabData = null;
                if (_internalTabList.ContainsKey(tab.Id))
                {
                    tabData = _internalTabList[tab.Id];
                }

                if (tabData != null)
                {
                    // Pinned tabs show their CustomTitle; all other tabs show their Title.
                    string newTitle = tabData.Tab.IsPinned ? tabData.Tab.CustomTitle : tabData.Tab.Title;
                    // String comparison is by value, so nothing happens while the title is
                    // unchanged.
                    if (tabData.Title != newTitle)
                    {
                        tabData.Thumbnail.Title = newTitle;

                        // For dummies the stored title stays as it was, so the change is detected
                        // again and sent once the thumbnail is bound by AddNewTab.
                        if (!tabData.Thumbnail.IsDummy)
                        {
                            tabData.Title = newTitle;
                            var container = tab.FetchCanvasContainer();
                            var sw = container.FetchShellWindow();
                            if (sw != null)
                            {
                                NdaHandler.Instance.SendTabTitleChanged(sw.HWND, tab.Id, newTitle);
                            }
                        }

                        Log.Verbose("NwbcTaskbar.Update: New Title = " + newTitle);
                    }
                }
            }
        }

        /// <summary>
        /// Sets the taskbar order of the thumbnails to the order of the tabs.
        /// </summary>
        public void SortTabs()
        {
            if (!TabPreviewEnabled)
            {
                return;
            }

            // Create distinct list of shell windows from dictionary values
            List<ShellWindow> swList = new List<ShellWindow>();
            // Builds the distinct shell windows; List.Contains uses Equals, so a window shared by
            // several tabs appears once.
            foreach (KeyValuePair<string, TaskbarData> item in _internalTabList)
            {
                if (!swList.Contains(item.Value.ShellWindow))
                {
                    swList.Add(item.Value.ShellWindow);
                }
            }

            foreach (ShellWindow sw in swList)
            {
                if (sw.TabbedContainer == null)
                    continue;

                TabbedViewModel vm = sw.TabbedContainer.ViewModel;
                if (vm == null)
                    continue;

                // Now set the order again
                foreach (TabModel tab in vm.Tabs)
                {
                    // Check if tab can be found.
                    if (_internalTabList.ContainsKey(tab.Id))
                    {
                        // Tabs are visited in the view model's order, and each one is passed to
                        // SetTabOrder with a null second argument. Tabs without an entry or a
                        // thumbnail are skipped.
                        TaskbarData data = _internalTabList[tab.Id];
                        if (data != null && data.Thumbnail != null)
                        {
                            TaskbarManager.Instance.TabbedThumbnail.SetTabOrder(data.Thumbnail, null);
                        }
                    }
                }
            }
        }

        // Rereads the taskbar setting and registers or unregisters the tab previews.
        public void CheckConfigState()
        {
            // The flag is recomputed before the Footprint, so the trace shows the new value.
            _tabPreviewEnabled = CoreHelper.RunningOnWin7 &&
                                 (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.NWBC_TASKBAR, false);

            using (new Footprint<Ambits.Taskbar>("NwbcTaskbar.CheckConfigState: tabPreviewEnabled=" + TabPreviewEnabled))
            {
                if (TabPreviewEnabled)
                {
                    bool firstTaskbarTab = false;
                    // Shell windows that are closed or have no tabbed container are skipped.
                    foreach (ShellWindow sw in ShellWindow.__openShellWindows)
                    {
                        if (sw.IsClosed || sw.TabbedContainer == null)
                            continue;

                        // The timer is started once, at the first usable window. If no window
                        // qualifies, the timer keeps its current state.
                        if (!firstTaskbarTab)
                        {
                            _timer.Start();
                            firstTaskbarTab = true;
                        }

                        TabbedViewModel viewModel = sw.TabbedContainer.ViewModel;
                        if (viewModel == null)
                            continue;

                        foreach (TabModel tab in viewModel.Tabs)
                        {
                            // Tabs without an entry are left to their container's
                            // UpdateTaskbarTabs.
                            if (!_internalTabList.ContainsKey(tab.Id))
                            {
                                MainCanvasContainer mcc = tab.FetchCanvasContainer();
                                if (mcc != null)
                                {
                                    mcc.UpdateTaskbarTabs();
                                }
                            }
                            else
                            {
                                // Tabs that already have an entry get their thumbnail registered
                                // again, and its title is reset to the plain Title. NeedRefresh
                                // makes the next RefreshBitmap pass null to CurrentBitmap.Update
                                // if no bitmap could be grabbed.
                                TaskbarData taskbarData = _internalTabList[tab.Id];
                                TaskbarManager.Instance.TabbedThumbnail.AddThumbnailPreview(taskbarData.Thumbnail);

                                taskbarData.Thumbnail.Title = taskbarData.Tab.Title;
                                taskbarData.NeedRefresh = true;

                                Log.Verbose("NwbcTaskbar.CheckConfigState: Reactivate tab(" + taskbarData.Tab.Title + "; " + tab.Id + ")");
                            }
                        }

                        // Each window's current tab is made active and its title is brought up to
                        // date.
                        SetActiveTab(viewModel.CurrentTab);
                        Log.Verbose("Call Update Taskbar from NwbcTaskbar.CheckConfigState");
                        Update(viewModel.CurrentTab);
                    }
                }
                else
                {
                    // Disabling stops the timer, unregisters and disposes every thumbnail and
                    // clears its icon. The dictionary entries remain.
                    _timer.Stop();
                    foreach (TaskbarData tabData in _internalTabList.Values)
                    {
                        TaskbarManager.Instance.TabbedThumbnail.RemoveThumbnailPreview(tabData.Thumbnail);

                        tabData.Thumbnail.Dispose();
                        tabData.IconSource = null;

                        Log.Verbose("NwbcTaskbar.CheckConfigState: Unregister tab(" + tabData.Tab.Title + "; " + tabData.Tab.Id + ")");
                    }
                }
            }
        }

        // Must be called after the system info setting changes.
        public void CheckSystemInfoState()
        {
            // Every thumbnail title is then reset to its tab's plain Title, custom titles of
            // pinned tabs included.
            _showSystemInfo = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.SHOW_DEBUG_INFO, false);

            foreach (TaskbarData tabData in _internalTabList.Values)
            {
                tabData.Thumbnail.Title = tabData.Tab.Title;
            }
        }

        // Clears the jump list.
        public void ClearJumpList()
        {
            if (_jumpList != null)
            {
                _jumpList.ClearJumpList();
            }
        }

        // Refreshes the jump list.
        public void RefreshJumpList()
        {
            if (_jumpList != null)
            {
                _jumpList.RefreshJumpList();
            }
        }

        // Gets a bitmap source for the tab with given id.
        public BitmapSource GetBitmapSourceForTab(string tabId, int width, int height)
        {
            BitmapSource source = null;

            Bitmap bitmap = null;
            // Resizing happens only when both sizes are given. For example, (-1, 200) returns the
            // bitmap at its captured size.
            bool resizeBitmap = width != -1 && height != -1;

            TaskbarData data = null;
            if (_internalTabList.ContainsKey(tabId))
            {
                data = _internalTabList[tabId];
                // The cached bitmap is used only while previews are enabled and CurrentBitmap
                // reports the Valid state.
                if (data != null && TabPreviewEnabled && data.Thumbnail.CurrentBitmap.State == CompressedBitmap.States.Valid)
                {
                    bitmap = data.Thumbnail.CurrentBitmap.GetBitmap();
                }
            }

            if (bitmap == null) // Not found, so grab a new
            {
                // Without an entry, the tab is looked for among the tabs of LastUsedShellWindow,
                // which is dereferenced without a null check.
                TabModel tab = data != null ? data.Tab : null;
                if (tab == null)
                {
                    TabbedViewModel viewModel = ShellWindow.LastUsedShellWindow.TabbedContainer.ViewModel;
                    if (viewModel != null)
                    {
                        foreach (TabModel model in viewModel.Tabs)
                        {
                            if (model.Id == tabId)
                            {
                                tab = model;
                                break;
                            }
                        }
                    }
                }

                if (tab == null)
                    return null;

                MainCanvasContainer mcc = tab.FetchCanvasContainer();
                ShellWindow sw = tab.FetchCanvasContainer().FetchShellWindow();
                // Only a visible canvas is captured; otherwise null is returned.
                if (mcc == null || sw == null || mcc.Visibility != System.Windows.Visibility.Visible)
                    return null;

                // The canvas size is converted from device-independent units to device pixels
                // before capture.
                var mainCanvasSize = TransformToDeviceResolution(sw.TabbedContainer.GetMainCanvasAreaSize());
                var windowHandle = sw.HWND;
                bitmap = TabbedThumbnailScreenCapture.NwbcGrabWindowBitmap(windowHandle, mainCanvasSize.Height);
            }

            if (bitmap != null)
            {
                if (resizeBitmap)
                {
                    // GetThumbnailImage makes a scaled copy, which is disposed once it has been
                    // converted.
                    using (Bitmap resizedBitmap = (Bitmap)bitmap.GetThumbnailImage(width, height, null, IntPtr.Zero))
                    {
                        source = CreateBitmapSourceFromBitmap(resizedBitmap);
                    }
                }
                else
                {
                    source = CreateBitmapSourceFromBitmap(bitmap);
                }

                // The bitmap from either path is disposed here, so this method owns it.
                bitmap.Dispose();
            }
            return source;
        }

        // Creates a BitmapSource from the given bitmap.
        private static BitmapSource CreateBitmapSourceFromBitmap(Bitmap bitmap)
        {
            // Warning: BitmapSource.CreateBitmapSourceFromHBitmap should only be called once per Bitmap.
            // Multiple calls to CreateBitmapSourceFromHBitmap will produce AccessViolationExceptions.
            IntPtr bmpIntPtr = bitmap.GetHbitmap();
            BitmapSource source = Imaging.CreateBitmapSourceFromHBitmap(bmpIntPtr, IntPtr.Zero, new Int32Rect(0, 0, bitmap.Width, bitmap.Height), BitmapSizeOptions.FromEmptyOptions());
            Native.DeleteObject(bmpIntPtr); // Delete the GDI object to prevent memory leaks.
            // A frozen BitmapSource is read-only and can be used from threads other than the one
            // that created it.
            source.Freeze();
            return source;
        }

        public TabModel GetTabFromId(string tabId)
        {
            // A linear scan over the values comparing Tab.Id. Only tabs with an entry can be
            // found, and null is returned otherwise.
            foreach (var data in _internalTabList.Values)
            {
                if (data.Tab.Id == tabId)
                {
                    return data.Tab;
                }
            }

            return null;
        }

        public void RefreshBitmap(string tabId)
        {
            // A forced refresh also invalidates the preview once the new bitmap is stored.
            if (TabPreviewEnabled)
            {
                foreach (var data in _internalTabList.Values)
                {
                    if (data.Tab.Id == tabId)
                    {
                        RefreshBitmap(data, true);
                        break;
                    }
                }
            }
        }
        /// <summary>
        /// This function will call if the user activates a window in the taskbar.
        /// </summary>
        private void OnTabbedThumbnailActivated(object sender, TabbedThumbnailEventArgs e)
        {
            TabModel tab = GetTabFromThumbnail(e.TabbedThumbnail);
            if (tab == null)
                return;

            // The tab becomes the view model's current tab before its window is activated, so the
            // window shows the clicked tab.
            TabbedViewModel viewModel = tab.FetchViewModel();
            if (viewModel != null)
            {
                viewModel.CurrentTab = tab;
            }

            ShellWindow sw = tab.FetchCanvasContainer().FetchShellWindow();
            if (sw != null)
            {
                sw.ActivateWindow();
            }

            Log.Verbose("Call Update Taskbar from NwbcTaskbar.OnTabbedThuimbnailActivated");
            Update(tab);
        }

        // This function will call if the user closes a taskbar thumbnail.
        private void OnTabbedThumbnailClosed(object sender, TabbedThumbnailEventArgs e)
        {
            TabModel tab = GetTabFromThumbnail(e.TabbedThumbnail);
            if (tab == null)
                return;
            Log.Verbose("NwbcTaskbar.OnTabbedThumbnailClosed: Tab(" + tab.Title + ", " + tab.Id + ") closed with taskbar thumbnail");

            TabbedViewModel viewModel = tab.FetchViewModel();
            if (viewModel != null)
            {
                // hack to enable closing the tab from non-taskbar menu also from taskbar
                FrameworkElement fel = new FrameworkElement { DataContext = tab };
                // The FrameworkElement exists only to carry the tab as DataContext for the close
                // command.
                TabbedViewModel.CloseTabCommand ctc = viewModel.CloseTabCommandModel as TabbedViewModel.CloseTabCommand;
                if (ctc != null)
                {
                    // If executing the command raises this handler again, the nested call finds
                    // the flag set and does not close a second time.
                    if (!_bCloseBlocked)
                    {
                        _bCloseBlocked = true;
                        ctc.ExecuteWithoutUiElement(fel);
                        _bCloseBlocked = false;
                    }
                    // The taskbar's own close is cancelled whenever the command exists, including
                    // during a nested call, so the thumbnail is not closed directly by the
                    // taskbar.
                    e.Cancel = true;
                }
            }
        }

        private bool _bCloseBlocked = false;  // a Indikator der aktiven Schliessung

        /// <summary>
        /// Minimizes the tab's shell window; unlike the maximize handler, it does not call Update.
        /// </summary>
        private void OnTabbedThumbnailMinimized(object sender, TabbedThumbnailEventArgs e)
        {
            TabModel tab = GetTabFromThumbnail(e.TabbedThumbnail);
            if (tab == null)
                return;

            ShellWindow sw = tab.FetchCanvasContainer().FetchShellWindow();
            if (sw != null)
            {
                sw.WindowState = System.Windows.WindowState.Minimized;
            }
        }

        /// <summary>
        /// Maximizes the tab's shell window and then refreshes the tab's title through Update.
        /// </summary>
        private void OnTabbedThumbnailMaximized(object sender, TabbedThumbnailEventArgs e)
        {
            TabModel tab = GetTabFromThumbnail(e.TabbedThumbnail);
            if (tab == null)
                return;

            ShellWindow sw = tab.FetchCanvasContainer().FetchShellWindow();
            if (sw != null)
            {
                sw.WindowState = System.Windows.WindowState.Maximized;
            }

            Log.Verbose("Call Update Taskbar from NwbcTaskbar.OnTabbedThumbnailMaximized");
            Update(tab);
        }

        // Is called when a thumbnail need to update.
        private void OnTabbedBitmapRequested(object sender, TabbedThumbnailBitmapRequestedEventArgs e)
        {
            TabModel tab = GetTabFromThumbnail(e.TabbedThumbnail);
            if (tab != null)
            {
                if (_internalTabList.ContainsKey(tab.Id))
                {
                    TaskbarData data = _internalTabList[tab.Id];
                    if (data != null)
                    {
                        // This refresh is not forced, so the preview is not invalidated again from
                        // inside the request.
                        RefreshBitmap(data, false);
                    }
                }

                // Update icons of all tabs.
                foreach (TaskbarData data in _internalTabList.Values)
                {
                    // Every request refreshes the icons of all tabs, not only the requested one.
                    data.IconSource = data.Tab.TaskbarIconSource;
                }
            }
        }

        /// <summary>
        /// Called from timer to refresh active tabs every 1000 ms.
        /// </summary>
        private void OnTimerTick(object sender, EventArgs e)
        {
            // Only active tabs with a thumbnail are invalidated, which is one tab per shell window
            // after SetActiveTab.
            foreach (TaskbarData data in _internalTabList.Values)
            {
                if (data.Active && data.Thumbnail != null)
                {
                    data.Thumbnail.InvalidatePreview();
                }
            }
        }

        // Calculate a size for device resolution.
        private static Size TransformToDeviceResolution(Size size)
        {
            // The DPI transform of LastUsedShellWindow is used whichever window the size belongs
            // to. At 150% scaling, 800 x 600 becomes 1200 x 900, and Convert.ToInt32 rounds
            // fractional results.
            Matrix m = PresentationSource.FromVisual(ShellWindow.LastUsedShellWindow).CompositionTarget.TransformToDevice;
            System.Windows.Point p = m.Transform(new System.Windows.Point(size.Width, size.Height));
            return new Size(Convert.ToInt32(p.X), Convert.ToInt32(p.Y));
        }

        //Refreshes a tab bitmap.
        private void RefreshBitmap(TaskbarData data, bool forceUpdate)
        {
            Bitmap bitmap = null;
            try
            {
                // No capture is made until AddNewTab has set the canvas handle.
                if (data.Handle != IntPtr.Zero)
                {
                    MainCanvasContainer container = data.Tab.FetchCanvasContainer();
                    ShellWindow sw = data.Tab.FetchCanvasContainer().FetchShellWindow();
                    if (container != null && sw != null && container.Visibility == System.Windows.Visibility.Visible)
                    {
                        var mainCanvasSize = TransformToDeviceResolution(sw.TabbedContainer.GetMainCanvasAreaSize());
                        var windowHandle = sw.HWND;

                        bitmap = TabbedThumbnailScreenCapture.NwbcGrabWindowBitmap(windowHandle, mainCanvasSize.Height);

                        if (bitmap != null)
                        {
                            Size wndSize;
                            TabbedThumbnailNativeMethods.GetClientSize(windowHandle, out wndSize);

                            Thickness borderSize = TabbedThumbnailScreenCapture.GetWindowBorderSize(windowHandle);

                            // The window's client size minus its border thickness on each side.
                            wndSize.Height -= (int)borderSize.Top + (int)borderSize.Bottom;
                            wndSize.Width -= (int)borderSize.Left + (int)borderSize.Right;

                            // The peek offset's x is the left border and its y is the height above
                            // the canvas. For example, 900 pixels of client height and a canvas
                            // 780 pixels tall give an offset of 120.
                            data.Thumbnail.PeekOffset = new Vector(borderSize.Left, wndSize.Height - mainCanvasSize.Height);
                            data.Thumbnail.CurrentBitmap.Update(bitmap);
                            data.NeedRefresh = false;

                            if (forceUpdate)
                            {
                                data.Thumbnail.InvalidatePreview();
                            }
                        }
                    }
                }

                // If no bitmap was grabbed while NeedRefresh is set, null is passed to
                // CurrentBitmap.Update.
                if (bitmap == null && data.NeedRefresh)
                {
                    data.Thumbnail.CurrentBitmap.Update(bitmap);
                }
            }
            catch (OutOfMemoryException e)
            {
                // Logs private memory divided by 1000; 52,000,000 bytes is logged as 52000.
                // Stopping the timer ends the periodic invalidation until CreateEmptyTab or
                // CheckConfigState starts it again.
                Process currentProcess = Process.GetCurrentProcess();
                long currentPrivateMemorySize = currentProcess.PrivateMemorySize64;
                Log.LogException(e, "NwbcTaskbar.RefreshBitmap: Current private memory size => " + (currentPrivateMemorySize / 1000) + " KB");

                _timer.Stop();

                Log.Verbose("Due to exception in refresh bitmap we stopped the timer and bitmaps will not refreshed any more");
            }
            catch (Exception e)
            {
                // Any other failure is logged at verbose level and swallowed.
                Log.Verbose("NwbcTaskbar.RefreshBitmap: " + e.Message);
            }
            finally
            {
                // The grabbed bitmap is disposed on every path, including after it has been passed
                // to CurrentBitmap.Update.
                if (bitmap != null)
                {
                    bitmap.Dispose();
                }
            }
        }

        // Gets the model for tab with clicked thumbnail.
        private TabModel GetTabFromThumbnail(TabbedThumbnail thumb)
        {
            // A linear scan comparing thumbnails with ==; it returns null for a thumbnail without
            // an entry.
            foreach (TaskbarData data in _internalTabList.Values)
            {
                if (data.Thumbnail == thumb)
                {
                    return data.Tab;
                }
            }

            return null;
        }

        // Calling this function will register tab event handling for given thumbnail.
        private void RegisterEventHandler(TabbedThumbnail thumb)
        {
            // These five subscriptions must match those in UnregisterEventHandler, which RemoveTab
            // calls before disposing a thumbnail.
            thumb.TabbedThumbnailClosed += OnTabbedThumbnailClosed;
            thumb.TabbedThumbnailBitmapRequested += OnTabbedBitmapRequested;
            thumb.TabbedThumbnailActivated += OnTabbedThumbnailActivated;
            thumb.TabbedThumbnailMaximized += OnTabbedThumbnailMaximized;
            thumb.TabbedThumbnailMinimized += OnTabbedThumbnailMinimized;
        }

        // Calling this function unregister given thumbnail from tab event handling.
        private void UnregisterEventHandler(TabbedThumbnail thumb)
        {
            // Removes the same five handlers that RegisterEventHandler adds.
            thumb.TabbedThumbnailClosed -= OnTabbedThumbnailClosed;
            thumb.TabbedThumbnailBitmapRequested -= OnTabbedBitmapRequested;
            thumb.TabbedThumbnailActivated -= OnTabbedThumbnailActivated;
            thumb.TabbedThumbnailMaximized -= OnTabbedThumbnailMaximized;
            thumb.TabbedThumbnailMinimized -= OnTabbedThumbnailMinimized;
        }
    }
}
