/*
 * Hosts one swappable canvas (empty, browser, SAPGUI or WPF) inside a WPF Grid and drives
 * navigation into it, along with the tab, taskbar and side-panel state tied to that canvas. The
 * control sits either in a reused WindowsFormsHost or directly as a WPF child. AsyncNavigate first
 * resolves the context. If the canvas kind is unchanged or nothing exists yet, AsyncNavigateLast
 * runs the dirty prompt, the security and session-limit checks, session teardown and creation, URL
 * preparation and the canvas navigation in place. Otherwise the navigation controller takes over
 * and the current canvas is disposed asynchronously; the later OnAsyncSessionDestroyed callback
 * runs PostDispose, which puts an empty canvas back. A static counter shared by all instances
 * tracks BrowserCanvasIEControlExLocal sessions against a configured maximum, and a stack of
 * suspended startup infos lets a later redirect resume an earlier URL.
 */
using dramevel.nw.nwbc.browser.external;
using dramevel.nw.nwbc.browser.ie.controls;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.core.implementation.canvas.browser;
using dramevel.nw.nwbc.core.implementation.canvas.sapgui;
using dramevel.nw.nwbc.core.implementation.canvas.wpf;
using dramevel.nw.nwbc.core.implementation.sapgui;
using dramevel.nw.nwbc.core.implementation.Sidepanel;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Views;
using dramevel.nw.nwbc.core.implementation.Taskbar;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.httpruntime.navigation.core;
using dramevel.nw.nwbc.httpruntime.services;
using dramevel.nw.nwbc.httpruntime.util;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.api.runtime.simulator;
using dramevel.nw.nwbc.model.api.windowexternal;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.runtime.implementation.demo;
using dramevel.nw.nwbc.sapgui_com.api;
using dramevel.nw.nwbc.sapguiruntime.core;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.config;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.win32;
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Forms.Integration;
using System.Windows.Interop;

namespace dramevel.nw.nwbc.core.implementation.canvas
{
    public abstract partial class CanvasContainerBase : System.Windows.Controls.Grid, ICanvasContainer, ICanvasCallback
    {
        #region *** WoodStox ***

        // NOTE: These names must not be changed, since they are part of the wire protocol
        // with all concrete canvi we provide.
        public const string DataContextEvtNamespace = "dramevel.lsapi.dataContext";
        protected const string DataContextChangedWithXmlEventName = "changedWithXML";
        public const string DataContextUpdateEventName = "update";
        public const string DataContextUpdateFinishedEventName = "updateFinished";
        public const string DataContextAsyncRefreshEventName = "asyncRefresh";
        protected const string DataContextLoadFromXmlEventName = "loadFromXML";
        protected const string DataContextMergeWithXmlEventName = "mergeWithXML";

        protected const string SidepanelEvtNamespace = "dramevel.lsapi.sidePanel";
        protected const string SidepanelDisconnectedXmlEventName = "disconnected";
        protected const string SidepanelRefreshEventName = "refresh";

        public const string LsapiServiceEvtNamespace = "dramevel.lsapi.service";
        public const string LsapiServiceScreenshotRequestEventName = "screenshotRequest";
        public const string LsapiServiceScreenshotReceiveEventName = "screenshotReceive";

        /// <summary>
        /// Shared by CloseTab's delayed tab-switch callback and OnAsyncSessionDestructionCanceled.
        /// Together they decide whether a closing tab is still switched away from once a cancel
        /// arrives; volatile because the two run at different times.
        /// </summary>
        volatile AsyncDestructionState _asyncDestructionState = AsyncDestructionState.None;

        /// <summary>
        /// Thrown by CheckWdaSessionsLimit only after the warning dialog has been shown, so the
        /// empty message is never displayed; AsyncNavigateLast catches it to cancel the navigation
        /// and to close or restore the tab.
        /// </summary>
        internal class MaxWdaSessionsReached : NwbcException
        {
            public MaxWdaSessionsReached()
                : base(string.Empty)
            {
                ;
            }
        }

        /// <summary>
        /// Counterpart thrown by CheckMaxSapGuiSessionLimit; like MaxWdaSessionsReached it exists
        /// only to unwind the stack after the user was informed, and it is caught in
        /// AsyncNavigateLast.
        /// </summary>
        internal class MaxSapGuiSessionsReached : NwbcException
        {
            public MaxSapGuiSessionsReached()
                : base(string.Empty)
            {
                ;
            }
        }

        /// <summary>
        /// Process-wide count of live BrowserCanvasIEControlExLocal canvases across every
        /// container. EnsureType adds the delta from AdditionalWdaSessionCount,
        /// Dispose_WdaSessionCount subtracts one and clamps at zero, and CheckWdaSessionsLimit
        /// compares the count against the MaxWdaSessions setting.
        /// </summary>
        volatile static int __wdaSessionCount = 0;

        /// <summary>
        /// Tells whether the current control lives inside the WindowsFormsHost or is a direct WPF
        /// child. Only Create switches it to Wpf, and only PostDispose sets it back to WinForms, so
        /// a dispose must run between two creations.
        /// </summary>
        private enum CanvasControlType
        {
            Wpf = 0,
            WinForms = 1
        }

        #region *** NodeHighlighting ***
        public delegate void NodeHighlightedHandler(Node node);

        public event NodeHighlightedHandler NodeNavigated;

        /// <summary>
        /// Invokes through a local copy of the delegate so an unsubscribe between the null check
        /// and the call cannot leave it null. A failing subscriber is logged and swallowed so
        /// navigation continues. The node may be null, which RestoreLastHighlighting uses to clear
        /// the highlight.
        /// </summary>
        protected void FireNodeHighlighted(Node node)
        {
            using (Footprint _ = new Footprint())
            {
                NodeHighlightedHandler handler = NodeNavigated;
                if (handler != null)
                {
                    try
                    {
                        handler(node);
                    }
                    catch (Exception ex)
                    {
                        Log.LogException(ex, "Failed to fire NodeHighlighted event");
                    }
                }
            }
        }
        #endregion

        /// <summary>
        /// Completion callback of an asynchronous canvas dispose and must run on the UI thread.
        /// PostDispose resets this container to the empty canvas first; then, if the container is
        /// bound to a TabModel, the tab leaves the taskbar and is closed in the enclosing
        /// TabbedContainer with this container's shell window.
        /// </summary>
        public void OnAsyncSessionDestroyed()
        {
            using (Footprint _ = new Footprint())
            {
                CoreUiUtil.AssureUiThread();
                PostDispose();
                // Only containers whose DataContext is a tab remove a tab here; other containers
                // just get the PostDispose reset.
                var tabCtx = DataContext as TabModel;
                if (tabCtx != null)
                {
                    NwbcTaskbar.Instance.RemoveTab(tabCtx);
                    var tabCntr = this.Ancestor<TabbedContainer>();
                    if (tabCntr != null)
                        tabCntr.ViewModel.CloseTab(tabCtx, this.ShellWindow);
                }
            }
        }

        /// <summary>
        /// Counterpart to OnAsyncSessionDestroyed for a dispose that was refused. If CloseTab's
        /// two-second delay is still pending, the state changes so the delayed callback neither
        /// switches tabs and resets to None itself. In every other state it goes straight back to
        /// None. The tab then loses its IsDisposing flag and is reselected.
        /// </summary>
        public void OnAsyncSessionDestructionCanceled()
        {
            using (Footprint _ = new Footprint())
            {
                CoreUiUtil.AssureUiThread();
                // Example: close a tab, then cancel one second later. The state moves from
                // SwitchToNextTabDelayRunning to SessionDestructionCanceledBeforeTabSwitched, and
                // when the two-second callback fires it only resets to None and leaves the user on
                // this tab.
                if (_asyncDestructionState == AsyncDestructionState.SwitchToNextTabDelayRunning)
                {
                    _asyncDestructionState = AsyncDestructionState.SessionDestructionCanceledBeforeTabSwitched;
                }
                else
                {
                    _asyncDestructionState = AsyncDestructionState.None;
                }
                var sw = ShellWindow;
                if (sw != null)
                {
                    var tab = (this as MainCanvasContainer).FetchTab();
                    if (tab != null)
                    {
                        MarkTabAsActive();
                    }
                }
            }
        }

        /// <summary>
        /// Supplies the container's own automation peer so UI Automation clients see it as a
        /// distinct element instead of a plain Grid.
        /// </summary>
        protected override AutomationPeer OnCreateAutomationPeer()
        {
            return new CanvasContainerAutomationPeer(this);
        }

        #endregion

        #region *** Canvas Management ***

        private const string NAV_MODE_PARAMETER = "NavMode";

        /// <summary>
        /// Static switches shared by every container. In this class only ShowUrlOnNavigation is
        /// read, and it gates the navigation balloon in SetLockStatus.
        /// </summary>
        public static readonly NotifyableBool ShowUrlOnNavigation = new NotifyableBool();
        public static readonly NotifyableBool ShowUrlInQuickLaunchOnNavigation = new NotifyableBool();
        public static readonly NotifyableBool ShowJavascriptErrorPopups = new NotifyableBool();

        private CanvasControlType _currentControlType = CanvasControlType.WinForms;
        /// <summary>
        /// Holds the live session and its StartupInfo. DisposeSessionContext clears it, and
        /// AsyncNavigateLast fills StartURL and Node after CreateSessionContext.
        /// </summary>
        public ISessionInfo _sessionInfo = new SessionInfo();
        private WindowsFormsHost _winHost;
        private UIElement _wpfHost;
        /// <summary>
        /// Control object produced by the canvas's Create. It stays the same while EnsureType only
        /// changes the app type within one canvas kind, and PostDispose sets it to null.
        /// </summary>
        private volatile object _currentCanvasControl;
        /// <summary>
        /// The constructor and PostDispose both put an empty canvas here, so between real canvases
        /// the field holds that placeholder rather than null and members such as CurrentUrl or
        /// Content can call into it directly.
        /// </summary>
        internal Canvas _canvas;
        /// <summary>
        /// Translated display name compared in Create with a custom theme's base theme, to treat
        /// custom themes built on Belize like Belize itself.
        /// </summary>
        private string belizeThemeName = Translation.Get(NwbcTextID.SH_BELIZE_THEME_NAME);
        /// <summary>
        /// Last-in first-out store of suspended startup infos. DisposeSessionContext pushes a clone
        /// when asked to suspend, and ResumeLastSuspendedUrl and ResumeSuspendedUrl pop from it, so
        /// the most recently suspended URL is resumed first.
        /// </summary>
        protected readonly Stack<IStartupInfo> _suspendedStartUrlStack = new Stack<IStartupInfo>();

        protected CanvasContainerBase()
        {
            // Starts with the empty canvas from the factory map so that _canvas is usable before
            // any navigation.
            _canvas = CANVAS_TYPE_TO_HANDLER_FACTORY[CanvasType.CanvasEmpty].Create(this, CanvasType.CanvasEmpty, this);
            // The size handler is attached only once the element is loaded, and UpdateSize runs
            // once right then, because UpdateSize does nothing while IsLoaded is false.
            Loaded += delegate(object sender, RoutedEventArgs e)
            {
                SizeChanged += CanvasContainer_SizeChanged;
                UpdateSize();
            };
        }

        /// <summary>
        /// Idempotent: the host is built only when none exists and is then reused by every later
        /// WinForms canvas until DisposeCore drops it. It receives the current canvas, clips to its
        /// bounds, gets an automation id and is added as a Grid child.
        /// </summary>
        private void CreateNewWindowHost()
        {
            if (_winHost != null)
                return;

            _winHost = new WindowsFormsHostExtended(ParentWindow);
            if (_winHost != null)
            {
                ((WindowsFormsHostExtended)_winHost).SetCanvas(_canvas);

                _winHost.ClipToBounds = true;
                _winHost.SetValue(System.Windows.Automation.AutomationProperties.AutomationIdProperty, "CanvasWinFormsHost");

                // Dynamic resource reference, so the host background follows a theme switch
                // without being rebuilt.
                _winHost.SetResourceReference(WindowsFormsHost.BackgroundProperty, "sapCanvasBackground");

                this.Children.Add(_winHost);
            }
        }

        /// <summary>
        /// Hook run by AsyncNavigateLast right after EnsureType and CreateSessionContext, when both
        /// the canvas and the session exist.
        /// </summary>
        protected virtual void CanvasAndSessionCreated()
        {
            // to be overriden if needed
        }

        /// <summary>
        /// CanvasNone means no canvas has been created. Many paths branch on that value:
        /// PostDispose skips cleanup, AsyncNavigate navigates synchronously, and a session-limit
        /// hit closes the tab instead of restoring the highlight.
        /// </summary>
        protected CanvasAppType _currentType;
        /// <summary>
        /// Selects the navigation mode reported to the recorder in AsyncNavigateLast: MODE_777 for
        /// side panels, MODE_1 otherwise.
        /// </summary>
        protected bool IsSidePanel = false;

        /// <summary>
        /// The WDA limit is checked first and can throw MaxWdaSessionsReached before anything
        /// changes. A new canvas is created only when the coarse canvas kind differs. Within the
        /// same kind only _currentType is updated and the existing canvas is reused. Switching
        /// kinds while a canvas exists throws, because that case must go through the asynchronous
        /// dispose in AsyncNavigate.
        /// </summary>
        public void EnsureType(CanvasAppType type)
        {
            CheckWdaSessionsLimit(this, type);

            // Ok: "Dispose then Create" instead of "Update" of existing instance takes a bit more time,
            // however the code is much easier to maintain:
            int extraWdaSessionCount = AdditionalWdaSessionCount(_currentType, type);
            // Example: with _currentType at CanvasNone and type BrowserCanvasIEControlExLocal, the
            // delta is +1; Create runs if their canvas kinds differ, and the counter goes from n
            // to n+1.
            if (_currentType != type && type.ToCanvasType() != _currentType.ToCanvasType())
            {
                if (_currentType != CanvasAppType.CanvasNone)
                {
                    throw new NwbcException("Synchronous Dispose during EnsureType!!!");
                }

                Create(type);
            }

            if (extraWdaSessionCount != 0)
            {
                __wdaSessionCount += extraWdaSessionCount;
                Log.Verbose("WDA Session Count increased to: ", __wdaSessionCount);
            }

            _currentType = type;
        }

        /// <summary>
        /// Returns +1 when switching to BrowserCanvasIEControlExLocal from any other type, −1 when
        /// leaving that type for another one, and 0 when the type is unchanged or neither side is
        /// that type. Example: from BrowserCanvasIEControlExLocal to CanvasTabSAPGUI gives −1.
        /// </summary>
        private static int AdditionalWdaSessionCount(CanvasAppType currentType, CanvasAppType newType)
        {
            bool isSameTypeCreated = currentType != newType;
            if (isSameTypeCreated)
            {
                // Was a new WDA session created?
                bool isNewWdaSession = newType == CanvasAppType.BrowserCanvasIEControlExLocal;
                if (isNewWdaSession) return 1;

                // Was an WDA session disposed? 
                bool isDisposedWdaSession = currentType == CanvasAppType.BrowserCanvasIEControlExLocal;
                if (isDisposedWdaSession) return -1;
            }

            // After of Dispose and before Create => No info, so assume equal
            return 0;
        }

        /// <summary>
        /// A null instance is treated as a container still at CanvasNone, which checks whether a
        /// fresh container would add a session. The configured maximum is read only when the step
        /// would add one. Example: with a maximum of 5 and a count of 5 the dialog appears and the
        /// exception is thrown; with a count of 4 the check passes and EnsureType later raises the
        /// count to 5.
        /// </summary>
        internal static void CheckWdaSessionsLimit(CanvasContainerBase instance, CanvasAppType type)
        {
            using (new Footprint())
            {
                int extraWdaSessionCount = AdditionalWdaSessionCount(instance == null
                    ? CanvasAppType.CanvasNone
                    : instance._currentType, type);

                if (extraWdaSessionCount > 0)
                {
                    int maxWdaSessions = (int)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.MaxWdaSessions, false);
                    if (__wdaSessionCount >= maxWdaSessions)
                    {
                        Log.Warn("Max WDA sessions reached, navigation canceled");
                        String title = Translation.Get(NwbcTextID.SH_MAX_WDA_SESSIONS);
                        String message = Translation.Get(NwbcTextID.SH_MAX_WDA_SESSIONS_MSG, maxWdaSessions);
                        String ok = Translation.Get(NwbcTextID.SH_OK_BUTTON);
                        MessageDialog.Form form = new MessageDialog.Form(title, message, MessageDialogCanvas.Icon.Warning, ok, ok);
                        MessageDialog.Show(form);

                        // Escape current stack
                        throw new MaxWdaSessionsReached();
                    }
                }
            }
        }

        internal static void CheckMaxSapGuiSessionLimit(NavigationContext context, ISessionInfo sessionInfo, CanvasAppType type, SapguiUrl url, Connection connection, RfcDestinationDetails rfcDetails)
        {
            using (new Footprint())
            {
                // The check applies only to CanvasTabSAPGUI targets outside LsapiNavMode.MODE_1
                // and only when this container holds no session yet. IsNewSapGuiSessionPossible
                // fills openSessions by reference, and that number is shown in the message.
                if ((type == CanvasAppType.CanvasTabSAPGUI) &&
                    (context.NavigationMode != LsapiNavMode.MODE_1) &&
                    (sessionInfo.Session == null))
                {
                    int openSessions = 0;
                    if (!SapGuiController.INSTANCE.IsNewSapGuiSessionPossible(url, rfcDetails, ref openSessions))
                    {
                        Log.Warn("Max SAP GUI sessions reached, navigation canceled");
                        // The dialog is suppressed while the backend simulator is active, but the
                        // exception is still thrown, so the navigation is cancelled either way.
                        if (!BackendSimulator.Instance.UseBackendSimulator)
                        {
                            string title = Translation.Get(NwbcTextID.SH_MAX_WDA_SESSIONS);
                            string message = Translation.Get(NwbcTextID.SH_MAX_SAPGUI_SESSIONS_MSG, openSessions);
                            string ok = Translation.Get(NwbcTextID.SH_OK_BUTTON);
                            MessageDialog.Form form = new MessageDialog.Form(title, message, MessageDialogCanvas.Icon.Warning, ok, ok);
                            MessageDialog.Show(form);
                        }

                        // Escape current stack
                        throw new MaxSapGuiSessionsReached();
                    }
                }
            }
        }

        /// <summary>
        /// Builds the canvas for the given app type and wires it into this Grid. Browser canvases
        /// create their control up front, because the control's kind decides the host. Other kinds
        /// create the canvas after the host decision and their control afterwards. The method ends
        /// by initializing the canvas, subscribing ScreenComplete, resizing, and refreshing the
        /// canvas-type text and taskbar entry.
        /// </summary>
        private void Create(CanvasAppType type)
        {
            using (new Footprint<Ambits.Canvas>())
            {
                _currentType = type;
                Canvas newCanvas = null;
                Object control = null;

                if (type.ToCanvasType() == CanvasType.BrowserCanvas)
                {
                    newCanvas = CANVAS_TYPE_TO_HANDLER_FACTORY[
                        type.ToCanvasType()].Create(this, type.ToCanvasType(), this);
                    control = newCanvas.Create();
                }


                // WPF hosting is chosen for WpfCanvasWebdynproLocal or whenever the created
                // control is a UIElement; every other case keeps the WinForms setting left by
                // PostDispose.
                if (_currentType == CanvasAppType.WpfCanvasWebdynproLocal || control is UIElement)
                {
                    _currentControlType = CanvasControlType.Wpf;
                }


                // A WinForms canvas needs the host to exist and be visible. For a WPF canvas an
                // existing host is only hidden, not removed, so it can be reused later.
                if (_currentControlType == CanvasControlType.WinForms)
                {
                    CreateNewWindowHost();
                    _winHost.Visibility = Visibility.Visible;
                }
                else if (_winHost != null)
                {
                    _winHost.Visibility = Visibility.Hidden;
                }

                _canvas = newCanvas != null
                    ? newCanvas
                    : CANVAS_TYPE_TO_HANDLER_FACTORY[type.ToCanvasType()].Create(this, type.ToCanvasType(), this);

                // The host is reused across canvases, so it must be pointed at the canvas just
                // created.
                if (_winHost != null)
                    ((WindowsFormsHostExtended)_winHost).SetCanvas(_canvas);
                control = control ?? _canvas.Create();
                if (control is System.Windows.Forms.Control &&
                        _winHost != null)
                {
                    _winHost.Child = (System.Windows.Forms.Control)control;

                    // Only a SapguiContainerControl gets inset margins of 20, 8, 20 and 6, except
                    // under the Belize theme or a custom theme based on it, where it fills edge to
                    // edge. Every other WinForms control uses zero margins. UpdateSize subtracts
                    // these margins from the available size.
                    if (control is SapguiContainerControl)
                    {
                        if (ThemeManager.CurrentInstance.CurrentTheme.ThemeId.Equals(NwbcThemeID.Belize) ||
                           (ThemeManager.CurrentInstance.IsCustomThemeTheCurrentTheme &&
                             (ThemeManager.CurrentInstance.CustomTheme.BaseTheme != null &&
                              ThemeManager.CurrentInstance.CustomTheme.BaseTheme.DisplayName.Equals(belizeThemeName))))
                        {
                            _winHost.Margin = new System.Windows.Thickness(0, 0, 0, 0);
                        }
                        else
                        {
                            _winHost.Margin = new System.Windows.Thickness(20, 8, 20, 6);
                        }
                    }
                    else
                    {
                        _winHost.Margin = new System.Windows.Thickness(0, 0, 0, 0);
                    }
               
                }
                else if (control is UIElement)
                {
                    // Only one WPF child is kept: the previous one is removed before the new
                    // control is added.
                    if (_wpfHost != null)
                    {
                        Children.Remove(_wpfHost);
                    }

                    _wpfHost = control as UIElement;

                    Children.Add(_wpfHost);

                    // RemoteBrowserHost is non-null only when the new WPF child is of that type;
                    // it is then told which window it belongs to.
                    if (RemoteBrowserHost != null)
                    {
                        RemoteBrowserHost.ParentWindow = ParentWindow;
                    }
                }

// Set up only for WinForms hosting; PostDispose calls ClearControlSite under the same condition.
if (_currentControlType == CanvasControlType.WinForms && _winHost is WindowsFormsHostExtended)
                {
                    (_winHost as WindowsFormsHostExtended).InitControlSite();
                }

                if (_winHost != null && _winHost.Child != null)
                {
                    // Logs the child window handle in hex together with its window class name, to
                    // trace which native window now backs the canvas.
                    Log<Ambits.Canvas>.Debug(string.Format(
                        "-----> New WinForms canvas child: {0:x4} {1}",
                            (uint)(int)_winHost.Child.Handle,
                        Native.GetWindowClassName(_winHost.Child.Handle)));
                }
                else if (_wpfHost != null)
                {
                    Log<Ambits.Canvas>.Debug(string.Format(
                        "-----> New WPF canvas child: " + _wpfHost.GetType()));
                }
                else
                {
                    Log<Ambits.Canvas>.Debug("-----> New canvas child: <empty>");
                }

                // Initialize runs after the control is attached. The ScreenComplete handler
                // subscribed here is removed again in PostDispose, so each created canvas has
                // exactly one subscription.
                _canvas.Initialize();

                _canvas.ScreenComplete += OnCanvasScreenComplete;
                _currentCanvasControl = control;

                // Resize
                UpdateSize();

                // In full-screen mode with visible headers the shell window must re-cut the canvas
                // area, because the new control has just been sized to the whole container.
                if (ShellWindow != null
                    && ShellWindow.IsFullScreenMode
                    && ShellWindow.ShowHeadersInFullScreenMode)
                {
                    ShellWindow.CutCanvas(this);
                }

                UpdateCanvasTypeInfo();
                UpdateTaskbarTabs();
            }
        }

        /// <summary>
        /// Only main containers inside a ShellWindow register with the taskbar. The registered
        /// handle is the WinForms host when one exists, otherwise the canvas's own handle, and
        /// nothing is added when the container has no tab.
        /// </summary>
        internal void UpdateTaskbarTabs()
        {
            if (this is MainCanvasContainer
                  && ShellWindow != null)
            {
                IntPtr winHwnd = _winHost != null
                        ? _winHost.Handle
                        : _canvas.GetCanvasHandle();
                TabModel tab = ((MainCanvasContainer)this).FetchTab();
                if (tab != null)
                    NwbcTaskbar.Instance.AddNewTab(ShellWindow.HWND, winHwnd, tab);
            }
        }

        /// <summary>
        /// Runs when the canvas reports a finished screen. Side-panel browser canvases first copy
        /// zoom from the main canvas: the browser zoom when the main canvas is a browser, or the
        /// tab's optical zoom when it is a SapGuiCanvas, skipped when that zoom is 0. The tab then
        /// gets a snapshot, its favicon and a taskbar update, and LastNavigatedPoint is rebuilt
        /// with the current URL and title.
        /// </summary>
        void OnCanvasScreenComplete(object sender, EventArgs e)
        {
            var wnd = this.VisualAncestor<CanvasWindow>() ?? CoreUiUtil.GetParentWindow(this);
            if (wnd != null)
            {
                if (_canvas is ISapBrowserCanvas && this is PanelCanvasContainer)
                {
                    if (wnd.CanvasContainer?.Canvas is ISapBrowserCanvas)
                    {
                        try
                        {
                            ((ISapBrowserCanvas)_canvas).BrowserZoom = ((ISapBrowserCanvas)ShellWindow.CanvasContainer.Canvas).BrowserZoom;
                        }
                        catch (Exception ex)
                        {
                            Log.LogException(ex, "Failed to set Browser Zoom for SidePanel");
                        }
                    }
                    else if (wnd.CanvasContainer != null && wnd.CanvasContainer.Canvas != null
                            && wnd.CanvasContainer.Canvas != null && wnd.CanvasContainer.Canvas is SapGuiCanvas)
                    {
                        ShellWindow swnd = wnd as ShellWindow;
                        if (swnd != null)
                        {
                            int cur = swnd.TabbedContainer.ViewModel.CurrentTab.OpticalZoom;
                            if (cur != 0)
                            {
                                ((ISapBrowserCanvas)_canvas).BrowserZoom = cur;
                            }
                        }
                    }
                }

                TabModel tab = (this as MainCanvasContainer).FetchTab();
                // Tabs already flagged by MarkTabAsDisposing are skipped, so a closing tab does
                // not refresh its snapshot, icon or node.
                if (tab != null && !tab.IsDisposing)
                {
                    ScreenManager.ScreenManager.DoSnapshot(wnd, false, 1000);

                    tab.IconPath = Canvas.FavIconUrl;
                    Log.Verbose("Call Update Taskbar from CnavasContainerBase.OnCanvasScreenComplete");
                    NwbcTaskbar.Instance.Update(tab);
                    // Refresh navNode (id, url, name(?))
                    if (sender is Canvas)
                    {
                        // Falls back to the startup URL when the canvas does not report a current
                        // one.
                        string url = _canvas.CurrentUrl ?? _sessionInfo.StartupInfo.StartURL;

                        string displayName = tab.Title;
                        // A canvas title that contains "://" is taken to be a URL and ignored. For
                        // example, a CurrentTitle that is a full address keeps the previous tab
                        // title, while "Orders" replaces it.
                        if (!String.IsNullOrEmpty(_canvas.CurrentTitle) &&
                            !_canvas.CurrentTitle.Contains("://"))
                        {
                            displayName = _canvas.CurrentTitle;
                        }

                        var sessionInfo = SessionInfo;
                        SessionId callingSessionId = sessionInfo.Session != null
                            ? sessionInfo.Session.Id
                            : null;


                        // The node is copied rather than changed in place. A node without a parent
                        // (the home node) keeps its display name. A trailing "#" is cut, so a URL
                        // ending in "page#" is stored as ending in "page". The rebuilt parameters
                        // keep the post body, suspend flag and termination key but take this
                        // container's current session id.
                        if (LastNavigatedPoint?._node != null)
                        {
                            var mutableNode = new MutableNode(LastNavigatedPoint._node);

                            // Only if it is not the home node
                            if (mutableNode.Parent != null)
                                ((IMutableNode2) mutableNode).DisplayName = displayName;

                            if (url.IsSet() && url.GetLast(1).Equals("#"))
                                url = url.Remove(url.Length - 1, 1);
                            ((IMutableNode2) mutableNode).Url = url;

                            LastNavigatedPoint = new LastNavigationParameters(mutableNode, callingSessionId,
                                LastNavigatedPoint._postBody, LastNavigatedPoint._suspend,
                                LastNavigatedPoint._terminationAttrKey);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Computed on every access from the visual tree; it is null when the hosting window is not
        /// a ShellWindow, for example a popup window.
        /// </summary>
        protected ShellWindow ShellWindow
        {
            get
            {
                var window = this.VisualAncestor<CanvasWindow>() ?? CoreUiUtil.GetParentWindow(this);
                return window as ShellWindow;
            }
        }

        /// <summary>
        /// Does anything only when the demo configuration flag is on and the container sits in a
        /// ShellWindow. The text is the app type, followed, when a start URL is set, by " | IE" or
        /// " | WebkitSharp" for SapBrowserCanvas2 and then " | " plus the security zone of the
        /// start URL.
        /// </summary>
        internal void UpdateCanvasTypeInfo()
        {
            bool demoShowCanvasType = Demo_ShowCanvasType();
            var wnd = ShellWindow;
            string textDisplayed = _currentType.ToString();
            if (wnd != null)
            {
                if (demoShowCanvasType)
                {
                    if (_sessionInfo.StartupInfo != null && _sessionInfo.StartupInfo.StartURL.IsSet())
                    {
                        String browserDetails = "";
                        if (this._canvas as SapBrowserCanvas2 != null)
                        {
                            BrowserType browserType = BrowserType.WebkitSharp;
                            if ((this._canvas as SapBrowserCanvas2).SapBrowserControl as IeBrowserCtrl != null)
                            {
                                browserType = BrowserType.IE;
                            }

                            browserDetails = " | " + browserType;
                        }
                        SecurityUtil.Zone zone = SecurityUtil.GetZone(_sessionInfo.StartupInfo.StartURL);
                        textDisplayed += browserDetails + " | " + zone;
                    }

                    wnd._canvasTypeInfo.Text = textDisplayed;
                }
            }
        }

        private static bool Demo_ShowCanvasType()
        {
            // Read from configuration on every call, so toggling the setting takes effect at the
            // next update without a restart.
            return ConfigManager.Instance.ReadValue<bool>(ConfigEntry.DemoShowCanvasType);
        }

        #endregion

        #region AsyncDisposing

        /// <summary>
        /// The flag makes OnCanvasScreenComplete ignore late screen events from this tab while its
        /// canvas is being torn down.
        /// </summary>
        private void MarkTabAsDisposing()
        {
            using (new Footprint())
            {
                var tab = (this as MainCanvasContainer).FetchTab();
                if (tab != null)
                {
                    tab.IsDisposing = true;
                }
            }
        }

        /// <summary>
        /// Reverses MarkTabAsDisposing and makes the tab the current one again; used when a
        /// destruction was cancelled.
        /// </summary>
        private void MarkTabAsActive()
        {
            var shellWnd = ShellWindow;
            if (shellWnd != null)
            {
                var tab = (this as MainCanvasContainer).FetchTab();
                if (tab != null)
                {
                    tab.IsDisposing = false;

                    (shellWnd)._tabbedContainer.ViewModel.CurrentTab = tab;
                }
            }
        }

        /// <summary>
        /// When nothing was created, the empty canvas is disposed synchronously and true is
        /// returned. Otherwise, on the UI thread, the dirty prompt decides: if the user continues,
        /// the tab is flagged as disposing and the canvas's AsyncDispose result is returned; if the
        /// user refuses, false is returned and nothing happens. CloseTab uses a false result to
        /// skip its delayed tab switch.
        /// </summary>
        private bool AsyncDisposeCurrent()
        {
            if (CanvasAppType == CanvasAppType.CanvasNone)
            {
                _canvas.Dispose();
                return true;
            }

            return (bool)UI.Thread.Run(delegate(TaskState a, object[] b)
            {
                using (new Footprint<Ambits.Canvas>())
                {
                    if (DoContinueAfterCheckDirty())
                    {
                        MarkTabAsDisposing();
                        return _canvas.AsyncDispose();
                    }

                    return false; // Nothing done!
                }
            });
        }

        #endregion

        #region *** Dispose ***

        /// <summary>
        /// Final cleanup after an asynchronous dispose. The session context is always cleared, even
        /// when no canvas was created. Otherwise the steps run in this order: lower the WDA count,
        /// unhook ScreenComplete, clear the control site, detach the WinForms child or remove the
        /// WPF child, then install a fresh empty canvas and reset the type fields. DisposeCore runs
        /// last, so the next WinForms canvas builds a new host.
        /// </summary>
        private void PostDispose()
        {
            using (new Footprint())
            {
                DisposeSessionContext(false, CurrentCanvasDescriptor);

                if (_currentType == CanvasAppType.CanvasNone)
                    return; // Never created anything => ignore

                Dispose_WdaSessionCount();

                _canvas.ScreenComplete -= OnCanvasScreenComplete;

                // Clear WinForms Remote UI
                if (_winHost is WindowsFormsHostExtended &&
                    _currentControlType != CanvasControlType.Wpf)
                {
                    (_winHost as WindowsFormsHostExtended).ClearControlSite();
                }

                // clean  abstract ICanvasControl instance
                if (_canvas is SapGuiCanvas && _winHost != null)
                {
                    // A SAPGUI canvas's control is detached from the host before the generic
                    // cleanup below, which only detaches when the control type is WinForms.
                    _winHost.Child = null;
                }

                // Clean WinControl instance
                if (_currentControlType == CanvasControlType.WinForms &&
                    _winHost != null &&
                    _winHost.Child != null)
                {
                    _winHost.Child = null;
                }
                else if (_currentControlType == CanvasControlType.Wpf
                         && _wpfHost != null)
                {
                    Children.Remove(_wpfHost);
                }

                _canvas = CANVAS_TYPE_TO_HANDLER_FACTORY[CanvasType.CanvasEmpty].Create(this, CanvasType.CanvasEmpty, this);
                _currentCanvasControl = null;

                _currentType = CanvasAppType.CanvasNone;
                _currentControlType = CanvasControlType.WinForms;

                DisposeCore();
            }
        }

        /// <summary>
        /// Only BrowserCanvasIEControlExLocal releases a slot. The count is clamped: at 0 it would
        /// become −1, is reset to 0 and logged as an error, so later limit checks never see a
        /// negative value.
        /// </summary>
        internal void Dispose_WdaSessionCount()
        {
            if (_currentType == CanvasAppType.BrowserCanvasIEControlExLocal)
            {
                --__wdaSessionCount;
                if (__wdaSessionCount < 0)
                {
                    __wdaSessionCount = 0;
                    Log.Error("WDA Session Count underflow occurred!");
                }

                Log.Verbose("WDA Session Count decreased to: ", __wdaSessionCount);
            }
        }

        /// <summary>
        /// Disposes and forgets the WindowsFormsHost. CreateNewWindowHost builds a new one on its
        /// next call because the field is null again.
        /// </summary>
        public void DisposeCore()
        {
            if (_winHost != null)
            {
                _winHost.Dispose();
                _winHost = null;
            }
        }

        /// <summary>
        /// Maps each coarse canvas kind to its factory. The static constructor fills four entries,
        /// and looking up any other kind with the indexer throws KeyNotFoundException.
        /// </summary>
        private static readonly Dictionary<CanvasType, CanvasFactory> CANVAS_TYPE_TO_HANDLER_FACTORY =
            new Dictionary<CanvasType, CanvasFactory>();

        static CanvasContainerBase()
        {
            CANVAS_TYPE_TO_HANDLER_FACTORY[CanvasType.CanvasEmpty] = new EmptyCanvas.EmptyCanvasFactory();
            CANVAS_TYPE_TO_HANDLER_FACTORY[CanvasType.BrowserCanvas] = new SapBrowserCanvas2.SapBrowserCanvas2Factory();
            CANVAS_TYPE_TO_HANDLER_FACTORY[CanvasType.SapGuiCanvas] = new SapGuiCanvas.SapGuiCanvasFactory();
            CANVAS_TYPE_TO_HANDLER_FACTORY[CanvasType.WpfCanvas] = new WpfCanvas.WpfCanvasFactory();
        }

        #endregion

        #region *** SHORTCUT / CLIP ***
        /// <summary>
        /// Replays the last navigation only when one has been recorded with a node. Session
        /// parameters are stripped from the URL, and the node is rebuilt, keeping its children when
        /// it has any. The calling session, post body, suspend flag and termination key come back
        /// from LastNavigatedPoint, and the result goes through the normal AsyncNavigate path.
        /// </summary>
        public void Renavigate()
        {
            if (LastNavigatedPoint != null && LastNavigatedPoint._isInitialized && LastNavigatedPoint._node != null)
            {
                string url = LastNavigatedPoint._node.Url;
                URLTools.RemoveSessionParams(ref url);
                MutableNode node;
                if (LastNavigatedPoint._node.HasChildren)
                {
                    node = new MutableNode(
                       LastNavigatedPoint._node.Connection,
                       LastNavigatedPoint._node.Parent,
                       LastNavigatedPoint._node.DisplayName,
                       LastNavigatedPoint._node.Id,
                       url,
                       LastNavigatedPoint._node.CanvAppType,
                       true,
                       LastNavigatedPoint._node.Children
                   );
                }
                else
                {
                    node = new MutableNode(
                       LastNavigatedPoint._node.Connection,
                       LastNavigatedPoint._node.Parent,
                       LastNavigatedPoint._node.DisplayName,
                       LastNavigatedPoint._node.Id,
                       url,
                       LastNavigatedPoint._node.CanvAppType,
                       true);
                }
                var context = new NavigationContext(node)
                {
                    CallingSessionId = LastNavigatedPoint._callingSessionId,
                    Postbody = LastNavigatedPoint._postBody,
                    SuspendCurrentSession = LastNavigatedPoint._suspend,
                    TerminationAttrKey = LastNavigatedPoint._terminationAttrKey
                };
                AsyncNavigate(context);
            }
        }

        /// <summary>
        /// True means no dirty prompt is needed. AsyncNavigateLast sets it to false right before
        /// each canvas navigation, so the next navigation or dispose checks again unless
        /// SetCheckedDirty or a prompt answer sets it back.
        /// </summary>
        private bool _checkedDirty = true;

        internal void SetCheckedDirty()
        {
            _checkedDirty = true;
        }

        /// <summary>
        /// Check if the current session is dirty before navigation. If it is show a message box.
        /// </summary>
        protected bool DoContinueAfterCheckDirty()
        {
            using (var _ = new Footprint<Ambits.Canvas>())
            {
                // Three outcomes: an earlier decision is reused; a clean canvas passes and is
                // remembered as checked; a dirty one shows the dialog. Only the discard button
                // returns true and marks the state as checked; any other answer returns false and
                // leaves the flag cleared, so the next attempt asks again.
                if (_checkedDirty)
                {
                    // The user has confirmed navigation before
                    _.SetResult("User already decided to drop changes");
                    return true;
                }
                else if (!IsDirty())
                {
                    _checkedDirty = true;
                    _.SetResult("Not dirty");
                    return true;
                }
                else
                {
                    String message = Translation.Get(NwbcTextID.SH_CANVAS_DIRTY);
                    String title = Translation.Get(NwbcTextID.SH_CONFIRM_NAVIGATION);
                    String discardLbl = Translation.Get(NwbcTextID.SH_CONFIRM_DISCARD_BUTTON);
                    String cancelLbl = Translation.Get(NwbcTextID.SH_CANCEL_BUTTON);
                    var result = MessageDialog.Show(new MessageDialog.Form(title, message, MessageDialogCanvas.Icon.Warning, cancelLbl, discardLbl, cancelLbl));
                    var doContinue = result == discardLbl;
                    if (doContinue)
                        _checkedDirty = true;
                    _.SetResult("Drop changes and continue=" + doContinue);
                    return doContinue;
                }
            }
        }

        /// <summary>
        /// Only a browser canvas with a live session can report dirty; every other canvas kind, or
        /// a container without a session, counts as clean.
        /// </summary>
        public bool IsDirty()
        {
            var wnd = this.VisualAncestor<CanvasWindow>() ?? CoreUiUtil.GetParentWindow(this);
            using (var footprint = new Footprint(null, wnd))
            {
                bool isDirty = false;
                CanvasType canvasType = _currentType.ToCanvasType();
                if (_sessionInfo.Session != null && canvasType == CanvasType.BrowserCanvas)
                {
                    isDirty = _sessionInfo.Session.IsDirty();
                }
                footprint.SetResult(isDirty);
                return isDirty;
            }
        }

        #endregion

        #region *** UiElement ***

        public abstract ICanvasContainer AsyncNavigate(Node node);

        /// <summary>
        /// Resumes from a stored startup info: the node is copied, its URL is replaced by the
        /// startup URL, and the post body is passed on through the regular AsyncNavigate path.
        /// </summary>
        private void AsyncNavigate(IStartupInfo info, Postbody postBody)
        {
            using (new Footprint<Ambits.Canvas>(null, "(startupInfo,postBody)"))
            {
                var node = new MutableNode(info.Node);
                node.Change.Url = info.StartURL;
                var context = new NavigationContext(node)
                {
                    Postbody = postBody
                };
                AsyncNavigate(context);
            }
        }

        /// <summary>
        /// Only HttpConnection targets whose context is not yet resolved are resolved, and Resolve
        /// may replace the context through the reference. Returns true when it did. AsyncNavigate
        /// ignores the result and simply continues with the possibly replaced context.
        /// </summary>
        internal bool ResolveNavigation(ref NavigationContext context)
        {
            using (new Footprint())
            {
                var conn = context.Node.Connection as HttpConnection;
                // optional navigation (JAVA-style)
                if (conn != null && !context.IsResolved && conn.Resolve(ref context))
                {
                    Log.Verbose("Resolving of navigation target done. NavigationContext changed !!!");
                    return true;
                }

                return false;
            }
        }

        /// <summary>
        /// Picks between two paths by the coarse canvas kind. With the same kind, or no canvas yet,
        /// AsyncNavigateLast renders here and the method returns this, or null when the navigation
        /// was cancelled. With a different kind, the context is switched to MODE_2 and the
        /// navigation controller navigates first and returns its target container. Only after that
        /// is the current canvas disposed asynchronously, leaving this container to be cleaned up
        /// in OnAsyncSessionDestroyed.
        /// </summary>
        public virtual ICanvasContainer AsyncNavigate(NavigationContext context)
        {
            ResolveNavigation(ref context);

            // before async navigation
            CanvasAppType type = context.Node.CanvAppType;
            bool doAsyncDispose = type.ToCanvasType() != _currentType.ToCanvasType();

            // sync
            if (!doAsyncDispose || _currentType == CanvasAppType.CanvasNone)
            {
                bool isContinueSynchronously = AsyncNavigateLast(context);
                if (!isContinueSynchronously)
                {
                    return null; // Navigation Canceled (to any tab of main canvases)
                }

                return this; // Render in current tab (either main canvas or side panel)
            }

            // async
            Log.Debug("\\/\\/\\/ AsyncDispose \\/\\/\\/: ", _sessionInfo.StartupInfo.StartURL);
            context.NavigationMode = LsapiNavMode.MODE_2;
            var canvas = App.Current.NavigationController.NavigateNow(context);
            AsyncDisposeCurrent();
            return canvas;
        }

        private bool AsyncNavigateLast(NavigationContext context)
        {
            // These values are captured up front so they can be written back into the context just
            // before the canvas navigates and recorded unchanged in LastNavigatedPoint.
            var node = context.Node;
            // Bookmark variables for AsyncDispose
            var suspendCurrentSession = context.SuspendCurrentSession;
            SessionId callingSessionId = context.CallingSessionId;
            Postbody postBody = context.Postbody;
            RfcDestinationDetails rfcDetails = null;
            string terminationAttrKey = context.TerminationAttrKey;

            using (new Footprint<Ambits.Canvas>())
            {
                // Navigating in a window that has already closed is cancelled, and the previous
                // highlight is restored.
                if (ParentWindow != null && ParentWindow.IsClosed)
                {
                    Log.Warn("Window already closed. Skipped navigation to '", node);
                    RestoreLastHighlighting();
                    return false; // Navigation Canceled
                }

                if (! DoContinueAfterCheckDirty())
                {
                    RestoreLastHighlighting();
                    return false; // Navigation Canceled
                }

                CanvasAppType canvasAppType = node.CanvAppType;
                String url = node.Url;

                // RFC destination details are fetched when the context has a destination, or when
                // the node has one on an HttpConnection. They are stored on the context and later
                // supply the language and client URL parameters.
                if (context.HasRfcDestination || (context.Node != null && context.Node.HasRfcDestination &&
                                                  node.Connection is HttpConnection)) // in the app to service context the system name is not set in context but in the node
                {
                    rfcDetails = HttpRuntimeUtil.GetRfcDestinationDetails(
                        node.Connection as HttpConnection,
                        context.Node.RfcDestinationSystemName);
                    context.RfcDestinationDetails = rfcDetails;
                }

                // Remote navigation detection is skipped only for a SAPGUI connection whose
                // context tag is a SapGuiShortcutSession. When a sub-connection is found, it
                // becomes the active remote connection, its providers are added, and side panels
                // are recomputed for the active tab's node.
                if (!node.Connection.Type.Equals(ConnectionType.SAPGUI) || !(context.Tag is SapGuiShortcutSession))
                {
                    WebUtil.AsyncDelegateSubConnection onSubConnection = delegate(Connection subConnection)
                    {
                        ShellWindow shellWindow = ShellWindow;
                        if (shellWindow != null && subConnection != null)
                        {
                            TabModel activeTab = shellWindow._tabbedContainer.ViewModel.CurrentTab;
                            NavigationContext activeContext = activeTab.NavigationContext;
                            FederatedRuntime.INSTANCE.ActiveRemoteConnection = subConnection;
                            FederatedRuntime.INSTANCE.AddProvidersByRemoteConnection(0, subConnection);
                            CheckForSidePanel(activeContext.Node);
                        }
                        return null;
                    };
                    FederatedRuntimeUtil.DetectRemoteNavigation(context, onSubConnection);
                }

                SapguiEnvironment.WinguiProblem problem;
                // When a SAPGUI target cannot open in the Windows GUI, the app type is switched to
                // BrowserCanvasIeWdaLocal. A warning dialog appears only for the Os64Bit problem;
                // other problems fall back silently.
                if ((canvasAppType == CanvasAppType.CanvasTabSAPGUI) && !SapGuiController.CanBeOpenedInWinGui(new SapguiUrl(url), rfcDetails, true, out problem))
                {
                    if (problem == SapguiEnvironment.WinguiProblem.Os64Bit)
                        SapGuiController.ShowFallbackToWebguiWarningDialog(null, "https://support.example/notes/1638715");
                    canvasAppType = CanvasAppType.BrowserCanvasIeWdaLocal;
                }

                Connection connection = node.Connection;

                // The security check runs against the active primary connection rather than the
                // node's own connection; a block shows its own dialog and cancels.
                if (!IsSecurityCheckPassed(FederatedRuntime.INSTANCE.ActivePrimaryConnection, url, canvasAppType))
                {
                    RestoreLastHighlighting();
                    return false; // Navigation Canceled
                }

                // check the max WDA session count
                try
                {
                    CheckWdaSessionsLimit(this, canvasAppType);
                    CheckMaxSapGuiSessionLimit(context, SessionInfo, canvasAppType, new SapguiUrl(url), connection, rfcDetails);
                }
                catch (Exception e)
                {
                    if (e is MaxWdaSessionsReached || e is MaxSapGuiSessionsReached)
                    {
                        // A brand-new tab with no canvas is closed outright, while an existing tab
                        // keeps its content and only gets its previous highlight back.
                        if (_currentType == CanvasAppType.CanvasNone)
                            CloseTab(); // Close since this is the new-tab, on old-tabs only restore the highlighting
                        else
                            RestoreLastHighlighting(); // Browsing currently not possible

                        return false; // Navigation Canceled
                    }
                }

                // focus the new node in the navigation tree
                String nodeId = node.Id;
                // Raised before the canvas changes so the navigation tree follows right away; a
                // context with KeepCurrentHighlighting leaves the tree alone.
                if (!context.KeepCurrentHighlighting)
                {
                    FireNodeHighlighted(node); // fired before changing to the new canvas.
                }

                _nodeId = nodeId;

                // Hold variables for later Dispose&Creation
                LastNavigatedPoint = new LastNavigationParameters(node, callingSessionId,
                    postBody, suspendCurrentSession, terminationAttrKey);

                using (new Footprint<Ambits.Canvas>(
                    null,
                    "\r\n=== AsyncNavigateLast:",
                    "\r\n\tcanvasAppType=", canvasAppType,
                    "\r\n\tsuspendCurrentSession=", suspendCurrentSession,
                    "\r\n\turl=", url,
                    "\r\n\tconnectionName=", connection,
                    "\r\n\tnodeId=", node.Id,
                    callingSessionId == null ? "" : "\r\n\tcallingSessionId=", callingSessionId,
                    postBody.IsSet() ? "\r\n\tpostBody=" : "", postBody.IsSet() ? postBody.AsStringQuery : "",
                    terminationAttrKey.IsSet() ? "\r\n\tterminationAttrKey=" : "", terminationAttrKey,
                    "\r\n\tDisplayName=", node.DisplayName
                    , "\r\n\twindow=", ParentWindow
                    ))
                {
                    // Hides the tray icon before the new canvas is navigated.
                    NwbcTrayIcon.INSTANCE.Hide();

                    // A calling session that is this container's own session is dropped, because
                    // that session is disposed on the next line.
                    if (callingSessionId != null && _sessionInfo.Session != null
                        && callingSessionId == _sessionInfo.Session.Id)
                        callingSessionId = null;
                    // This order is needed: the old session context is released (and maybe
                    // suspended), the URL is adjusted, EnsureType may create the canvas, and only
                    // then is the new session context created for it.
                    DisposeSessionContext(suspendCurrentSession, CurrentCanvasDescriptor);
                    URLTools.PimpSapUrl(ref url, canvasAppType, connection);
                    EnsureType(canvasAppType);
                    CreateSessionContext(node, callingSessionId, url);
                    CanvasAndSessionCreated();

                    // The NavMode parameter is appended only for SITE connections whose runtime is
                    // not the CustomWorkcenters instance.
                    bool personaWorkcenter = CustomWorkcenters.INSTANCE == connection.Runtime;
                    if (url == null)
                    {
                        url = "";
                    }

                    if (!personaWorkcenter && connection.Type == ConnectionType.SITE)
                    {
                        AppendNavMode(ref url);
                    }

                    // PrepareUrlForAcc gets true only for the two special page ids, the index page
                    // and the new-tab page.
                    url = URLTools.PrepareUrlForAcc(url, canvasAppType, connection, "__INDEX_PAGE__".Equals(nodeId)
                                                                                     || "__NEW_TAB_PAGE__".Equals(nodeId));

                    //Add language parameter to the URL
                    String language = null;
                    // The language comes only from RFC destination details; otherwise null is
                    // passed and AddLanguageToUrl decides alone.
                    if (node.HasRfcDestination && rfcDetails != null && rfcDetails.Language.IsSet())
                    {
                        language = rfcDetails.Language;
                    }

                    url = URLTools.AddLanguageToUrl(url, canvasAppType, connection, language);

                    //Add client parameter to the URL
                    if (node.HasRfcDestination && rfcDetails != null && rfcDetails.Client.IsSet())
                    {
                        // The client from the RFC destination overrides any sap-client value
                        // already in the URL.
                        RuntimeUtil.AddOrReplaceUrlParameter(ref url,
                            "sap-client",
                            rfcDetails.Client);
                    }

                    // An explicit start URL on the context wins over the prepared URL as the
                    // recorded startup URL.
                    _sessionInfo.StartupInfo.StartURL = (context.StartUrl.IsSet()) ? context.StartUrl : url;
                    _sessionInfo.StartupInfo.Node = node;

                    UpdateCanvasTypeInfo(); // before setting tab node (NavigationController.NavigateInternal().setTabNode())

                    SetTabNode(context);

                    WindowId windowId = context.WindowAttributes.WindowId;
                    // The window id is copied to the tab only when the tab has none, so the first
                    // id assigned to a tab stays.
                    if (windowId.IsSet())
                    {
                        TabModel currentTab = (this as MainCanvasContainer).FetchTab();
                        if (currentTab != null && !currentTab.WindowId.IsSet())
                        {
                            currentTab.WindowId = windowId;
                        }
                    }
                    var cw = this.Ancestor<CanvasWindow>();
                    cw?.ClearPendingStatuses();

                    // During recording, the navigation is reported with MODE_777 for side panels
                    // and MODE_1 for main containers.
                    if (App.Current.IsRecording)
                    {
                        App.Current.NavigationEvent(node, IsSidePanel ? LsapiNavMode.MODE_777 : LsapiNavMode.MODE_1);
                    }

                    try
                    {
                        // Passing null resets the tab's SNC flag from its tab type and may show
                        // the URL balloon; the dirty flag is then cleared so the next navigation
                        // prompts again.
                        SetLockStatus(null);
                        _checkedDirty = false;

                        // restore for another navigation
                        context.Postbody = postBody;
                        context.TerminationAttrKey = terminationAttrKey;

                        // When the simulator stores contexts, it receives the final context and
                        // URL exactly as passed to the canvas.
                        if (NavigationSimulator.Instance.StoreNavigationContext)
                        {
                            NavigationSimulator.Instance.NavigationContext = context;
                            NavigationSimulator.Instance.NavigationUrl = url;
                        }

                        // The canvas navigation runs last. A COMException here still cancels with
                        // false, even though the session, the canvas and LastNavigatedPoint have
                        // already been switched.
                        _canvas.AsyncNavigate(url, context);
                    }
                    catch (COMException ex)
                    {
                        // For example: 'No such interface supported' when browser is not installed (at all).
                        Log<Ambits.Canvas>.LogException(ex, "Failed to navigate");
                        return false; // Navigation Canceled
                    }
                }
            }
            // True tells AsyncNavigate that the content is rendered in this container.
            return true;
        }

        private void RestoreLastHighlighting()
        {
            // Side panels never touch the navigation tree. A main container with no canvas is
            // closed instead of staying empty. Otherwise the last navigated node is highlighted
            // again, or the highlight is cleared when none was recorded.
            if (!(this is MainCanvasContainer))
                return;
            if (CanvasAppType == CanvasAppType.CanvasNone)
            {
                CloseTab(); // Do not stay on broken tab!
                return;
            }
            if (LastNavigatedPoint._node != null) // Renavigation
            {
                FireNodeHighlighted(LastNavigatedPoint._node);
            }
            else
            {
                FireNodeHighlighted(null);
            }
        }

        #endregion
        #region ** SidePanel    Routines

        /// <summary>
        ///Provides the IContainSidePanel from current parent window 
        /// </summary>
        IContainSidePanel SidepanelWindow
        {
            get
            {
                // Null when the hosting window does not implement IContainSidePanel, in which case
                // side-panel work is skipped.
                var parentWnd = this.VisualAncestor<CanvasWindow>() ?? CoreUiUtil.GetParentWindow(this);
                IContainSidePanel sidepanelWindow = null;
                if (parentWnd is IContainSidePanel)
                {
                    sidepanelWindow = parentWnd as IContainSidePanel;
                }
                return sidepanelWindow;
            }

        }

        /// <summary>
        /// Display or hide sidepanels according to navigation and navigated node
        /// </summary>
        internal void UpdateSidePanelContent(Node node)
        {
            // Side panels are updated only after this container has navigated at least once.
            if (LastNavigatedPoint != null && LastNavigatedPoint._isInitialized)
            {
                CheckForSidePanel(node);
            }
        }

        protected internal void OnStartupNodeChanged()
        {
            using (new Footprint())
            {
                // When the session's startup node no longer matches the tab's navigation context,
                // the context is replaced. Side panels are recomputed only if this tab is the
                // current one, so a background session does not reshuffle the visible panels.
                TabModel tabModel = SessionInfo.Session.Id.FetchTab();
                if (tabModel.NavigationContext != null && SessionInfo.StartupInfo.Node != tabModel.NavigationContext.Node)
                {
                    tabModel.NavigationContext = new NavigationContext(SessionInfo.StartupInfo.Node);
                    TabbedContainer tabContainer = this.Ancestor<TabbedContainer>();
                    if (tabContainer.ViewModel.CurrentTab.Id == tabModel.Id)
                    {
                        CheckForSidePanel(_sessionInfo.StartupInfo.Node);
                    }
                    else
                    {
                        Log.Debug("Background session => sidepanel update skipped");
                    }
                }
            }
        }

        /// <summary>
        /// The most recent background search. A new search marks it interrupted, so a slow, stale
        /// result is discarded in its Finished handler instead of overwriting newer panels.
        /// </summary>
        private TaskState _lastBackgroundState;

        /// <summary>
        /// Display all associated Sidepanels of current Node
        /// </summary>
        protected internal virtual void CheckForSidePanel(Node node)
        {
            // Works only in windows that host side panels and re-initializes a disposed side-panel
            // container first. With a node, the node's URL decides: a connection that offers a
            // side-panel service, on a main container and not on the index or new-tab page, starts
            // a background search that updates the panels later; every other case uses the node's
            // own SidePanelApplications right away. Without a node, panel visibility is recomputed
            // and a remembered local panel is selected.
            using (new Footprint("CheckForSidePanel: ", node != null ? node.ToString() : "<null>"))
            {
                IContainSidePanel sidepanelWindow = SidepanelWindow;

                if (sidepanelWindow == null)
                {
                    return;
                }
                SidepanelContainer SPC = sidepanelWindow.GetSidePanelContainer();
                if (SPC.IsDisposed)
                {
                    SPC.init();
                }
                var viewModel = sidepanelWindow.GetSidePanelViewModel();
                if (node != null && viewModel != null)
                {
                    viewModel.CurrentNavigatioNode = node;

                    IList<Node> sidePanels = null;

                    Connection con = FederatedRuntime.INSTANCE.FindConnectionByContext(RuntimeContextKey.URL, node.Url);
                    if (con is HttpConnection)
                    {
                        string sidePanelServiceName = (con as HttpConnection).GetSysParamValue(SystemInfoParamT.SidePanelServiceName);
                        if (sidePanelServiceName.IsSet())
                        {
                            if (this is MainCanvasContainer
                                && viewModel != null && viewModel.CurrentNavigatioNode != null
                                && !viewModel.CurrentNavigatioNode.Id.Equals("__NEW_TAB_PAGE__")
                                && !viewModel.CurrentNavigatioNode.Id.Equals("__INDEX_PAGE__"))
                            {

                                // Evaluate whether the NodeId is set and no other parameter
                                var navnode = viewModel.CurrentNavigatioNode;
                                SearchParams query = new SearchParams();
                                query.Connection = con;
                                // The service name is read again and, when missing, the method
                                // returns without touching the panels.
                                if (con is HttpConnection && (con as HttpConnection).GetSysParamValue(SystemInfoParamT.SidePanelServiceName) != null && !(con as HttpConnection).GetSysParamValue(SystemInfoParamT.SidePanelServiceName).Equals(string.Empty))
                                {

                                    query.Service = (con as HttpConnection).GetSysParamValue(SystemInfoParamT.SidePanelServiceName);
                                    query = EnhanceQueryByParamters(node, navnode, query, con as HttpConnection);
                                    // Expand is requested only when the active primary connection
                                    // is a FioriConnection.
                                    query.Expand = (FederatedRuntime.INSTANCE.ActivePrimaryConnection is FioriConnection);
                                }
                                else
                                {
                                    return;
                                }

                                if (_lastBackgroundState != null)
                                    _lastBackgroundState.IsInterupted = true;

                                // The search runs on the service's own thread; its result is
                                // applied later through UpdateViewModel on the UI thread.
                                TaskState backgroundState =//service directly targeted
                                   Async_BackgroundWebserviceSearchForAssociatedApps(
                                        query.Service.FetchThread(),
                                        query, navnode,
                                        sidepanelWindow, SPC, viewModel);

                                if (backgroundState != null)
                                    _lastBackgroundState = backgroundState;
                            }
                            else
                            {
                                sidePanels = node.SidePanelApplications;
                            }
                        }
                        else
                        {
                            sidePanels = node.SidePanelApplications;
                        }
                    }
                    else
                    {
                        sidePanels = node.SidePanelApplications;
                    }
                    // --- Sync/direct execution ---
                    if (sidePanels != null)
                    {
                        UpdateViewModel(node, sidepanelWindow, SPC, viewModel, sidePanels);
                        UpdateSidePanelVisibility(sidepanelWindow, SPC, viewModel);
                    }
                }
                else
                {
                    using (new SuspendSelection(SPC._suspendableSelection, viewModel))
                    {
                        if (viewModel != null)
                        {
                            viewModel.UpdatePanelsVisibility(this);

                            if (viewModel.HasVisiblePanels)
                            {
                                // Remove older nodePanels
                                viewModel.RemoveNodePanels();

                                // for newTab and startPage SidePanel is not necessarily hide so we have check if LocalPanel is exists.
                                string hashedNodeId = "LocalSidePanel".Sha3Hash();
                                string currPanelId = App.SETTINGS.Fetch("SidePanelAppID" + hashedNodeId, SidePanelViewModel.SidepanelSettingsScope);
                                SidePanelModel panel = viewModel.GetLocalPanelById(currPanelId);

                                // A disconnected current panel is never replaced. Otherwise the
                                // remembered local panel is selected, or the first panel in the
                                // list when none is remembered.
                                if (viewModel.CurrentPanel == null || !viewModel.CurrentPanel.IsDisconnected)
                                {
                                    viewModel.CurrentPanel = panel != null ? panel : viewModel.Panels[0] as SidePanelModel;
                                }
                            }
                        }
                    }
                }
            }
        }

        private static SearchParams EnhanceQueryByParamters(Node node, Node navnode, SearchParams query, Connection connection)
        {
            // Branches are tried in order. A local navigation node (judged with the favorite flag
            // of the navigated node) sends only its id. A favorite or remote bookmark sends its id
            // plus URL. A navigation node found in the connection's tree sends its id. A
            // transaction node or SAPGUI target sends a transaction code plus URL. Anything else
            // sends just the URL.
            bool isNavigationNode = navnode is NavigationNode && ((NavigationNode)navnode).NodeType.Equals(NavigationNodeType.NODE_LOCAL_NAVIGATION);
            bool isConBookmark = navnode is NavigationNode && ((NavigationNode)navnode).NodeType.Equals(NavigationNodeType.NODE_REMOTE_BOOKMARK);
            if (navnode is NavigationNode && isNavigationNode && !node.IsFavorite)//context node
            {
                query.NodeId = navnode.Id;
            }
            else if (navnode.IsFavorite || isConBookmark)//fav
            {
                query.NodeId = navnode.Id;
                if (navnode.Url.IsSet()) query.Url = navnode.Url;
            }
            else if (navnode is MutableNode && (navnode as MutableNode).IsNavigationNode &&
                connection is HttpConnection && (connection as HttpConnection).Root != null && (connection as HttpConnection).Root.GetNodeById(navnode.Id) != null)//folder
            {
                query.NodeId = navnode.Id;
            }
            else if (navnode is AbapTransactionNode || navnode.CanvAppType == CanvasAppType.CanvasTabSAPGUI)//sapgui
            {
                if (navnode is AbapTransactionNode)
                {
                    query.Transaction = (navnode as AbapTransactionNode).TransactionCode;
                    query.Url = navnode.Url;
                }
                else
                {
                    // For a plain SAPGUI-typed node, the transaction code is parsed out of its URL
                    // by SapguiUrl.
                    SapguiUrl sapgui = new SapguiUrl(navnode.Url);
                    query.Transaction = sapgui.Transaction;
                    query.Url = navnode.Url;
                }
            }
            else//url
            {
                query.Url = navnode.Url;
            }
            return query;
        }

        /// <summary>
        /// Update viewmodel with results from HTTP request 
        /// </summary>
        private void UpdateViewModel(Node node, IContainSidePanel sidepanelWindow, SidepanelContainer SPC, SidePanelViewModel viewModel, IList<Node> sidePanels)
        {
            // With panels, node panels are added or replaced, local panels are reparented to the
            // node, and the panel last chosen for this node is restored. The settings key hashes
            // the connection plus the node id. Without panels, node panels are removed and the
            // per-node or new-tab choice is restored from local panels; when nothing stays
            // visible, an opened or collapsed side panel is closed.
            if (sidePanels != null && sidePanels.Count > 0)
            {
                using (new SuspendSelection(SPC._suspendableSelection, viewModel))
                {
                    // Add/replace newNodePanels or keep oldNodePanels
                    viewModel.AddNodePanels(sidePanels, node, this);

                    foreach (SidePanelModel panel in viewModel.LocalPanels)
                    {
                        panel.SetParentNode(node);
                    }

                    string idOfNode = (node.Connection + node.Id).Sha3Hash();
                    bool applySPVis = false;
                    string action = App.SETTINGS.Fetch("SidePanelAppID" + idOfNode, "", SidePanelViewModel.SidepanelSettingsScope);
                    SidePanelModel sidePanel = viewModel.GetPanelById(action, this);
                    if (sidePanel == null)
                    {
                        sidePanel = viewModel.GetLocalPanelById(action);
                    }

                    if (sidePanel != null)
                    {
                        // A disconnected current panel keeps the selection even when a remembered
                        // panel exists.
                        if (viewModel.CurrentPanel == null || !viewModel.CurrentPanel.IsDisconnected)
                        {
                            viewModel.CurrentPanel = sidePanel;
                        }
                    }
                    else if (viewModel.HasVisiblePanels)
                    {
                        // not found, select another panel
                        if (viewModel.CurrentPanel == null || !viewModel.CurrentPanel.IsDisconnected || !viewModel.CurrentPanel.IsVisible)
                        {
                            // The loop keeps overwriting the selection, so the last visible panel
                            // wins. Example: A visible, B hidden, C visible selects C.
                            foreach (Object o in viewModel.Panels)
                            {
                                if (o is SidePanelModel)
                                {
                                    if ((o as SidePanelModel).IsVisible)
                                    {
                                        viewModel.CurrentPanel = (o as SidePanelModel);
                                    }
                                }
                            }
                            applySPVis = true;
                        }
                    }

                    if (applySPVis)
                    {
                        bool keepSideOpened = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.KeepSidePanelOpened, false);
                        if (!keepSideOpened)
                        {
                            sidepanelWindow.CollapseSidePanel();
                        }
                        else
                        {
                            sidepanelWindow.ExpandSidePanel(false);
                        }
                    }
                }
            }
            else
            {
                viewModel.UpdatePanelsVisibility(this);
                // No panels available send to last know visibility statistic and the user selection
                if (viewModel.HasVisiblePanels)
                {
                    using (new SuspendSelection(SPC._suspendableSelection, viewModel))
                    {
                        viewModel.RemoveNodePanelsOnTabClosing(this);

                        // In case of newTab and startpage is not necessarily to hide the sidepanel so we have check currentpanel exists.
                        foreach (SidePanelModel localPanel in viewModel.LocalPanels)
                        {
                            localPanel.SetParentNode((Node)node);
                        }

                        string newtab = "LocalSidePanel".Sha3Hash();
                        string idOfNode = (node.Connection + node.Id).Sha3Hash();
                        string currPanelId = App.SETTINGS.Fetch("SidePanelAppID" + idOfNode, "", SidePanelViewModel.SidepanelSettingsScope);
                        string newlastItem = App.SETTINGS.Fetch("SidePanelAppID" + newtab, "", SidePanelViewModel.SidepanelSettingsScope);
                        SidePanelModel panel = viewModel.GetLocalPanelById(currPanelId);
                        if (panel == null)
                        {
                            panel = viewModel.GetLocalPanelById(newlastItem);
                        }

                        if (panel != null)
                        {
                            if (viewModel.CurrentPanel == null || !viewModel.CurrentPanel.IsDisconnected)
                            {
                                viewModel.CurrentPanel = panel;
                            }
                        }
                        else
                        {
                            if (viewModel.CurrentPanel == null || !viewModel.CurrentPanel.IsDisconnected)
                            {
                                // As above, the last visible local panel in the list ends up
                                // selected.
                                foreach (SidePanelModel spm in viewModel.LocalPanels)
                                {
                                    if (spm.IsVisible)
                                    {
                                        viewModel.CurrentPanel = spm;
                                    }
                                }
                            }
                        }
                    }
                }

                if (!viewModel.HasVisiblePanels)
                {
                    if (sidepanelWindow.SidePanelState == SidePanelVisualState.Opened ||
                        sidepanelWindow.SidePanelState == SidePanelVisualState.Collapsed)
                    {
                        sidepanelWindow.CloseSidePanel();
                    }
                }
            }
        }

        /// <summary>
        /// Update sidepanel visibility
        /// </summary>
        internal void UpdateSidePanelVisibility(IContainSidePanel sidepanelWindow, SidepanelContainer SPC, SidePanelViewModel viewModel)
        {
            // Expand or collapse rules: if the user has not collapsed the side panel on this tab,
            // it expands when the tab's state is Opened, the current panel is disconnected or the
            // configuration keeps it open, and collapses otherwise. Outside a ShellWindow it
            // always collapses. The container data is then refreshed and the panels are loaded for
            // the canvas.
            try
            {
                if (viewModel != null && viewModel.HasVisiblePanels)
                {
                    ShellWindow sWnd = sidepanelWindow as ShellWindow;

                    if (sWnd != null && sWnd.TabbedContainer != null)
                    {
                        bool keepSideOpened = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.KeepSidePanelOpened, false);

                        if (!sWnd.TabbedContainer.ViewModel.CurrentTab.SidePanelCollapsedByUser)
                        {
                            if (sWnd.TabbedContainer.ViewModel.CurrentTab.SidePanelState == SidePanelVisualState.Opened ||
                                (viewModel.CurrentPanel != null && viewModel.CurrentPanel.IsDisconnected) ||
                                keepSideOpened)
                            {
                                sidepanelWindow.ExpandSidePanel(false);
                            }
                            else
                            {
                                sidepanelWindow.CollapseSidePanel();
                            }
                        }
                        else
                        {
                            sidepanelWindow.CollapseSidePanel();
                        }
                    }
                    else
                    {
                        sidepanelWindow.CollapseSidePanel();
                    }
                    SPC.UpdateMainCanvasRelatedData(viewModel);
                    // Load sidepanels according to canvas
                    sidepanelWindow.LoadSidePanel();

                    // A browser main canvas passes its zoom to every side-panel browser canvas
                    // that the user has not zoomed with the mouse wheel, then the method returns.
                    var browserCanvas = (this as MainCanvasContainer)?.Canvas as ISapBrowserCanvas;
                    if (browserCanvas != null)
                    {
                        IList<SidePanelModel> sidePanelModels = viewModel.GetSidePanelsForCanvas(this as MainCanvasContainer, true);
                        foreach (SidePanelModel spm in sidePanelModels)
                        {
                            var sidePanelContainer = spm.FetchPanelCanvasContainer();
                            //UpdateSIdePanelVisibility could be called from UI and Silverlight threads at almost the same time so it's hard to say if sidePanelContainer is initialized already
                            if (sidePanelContainer != null)
                            {
                                var sidePanelCanvas = sidePanelContainer.Canvas as ISapBrowserCanvas;
                                if (sidePanelCanvas != null && !sidePanelCanvas.IsZoomChangedByMouseWheel)
                                {
                                    //Note: For sidepanels window with IE control Zoom would always return 100 unless real page is loaded and TC88 command executed
                                    sidePanelCanvas.BrowserZoom = browserCanvas.BrowserZoom;
                                }
                            }
                        }

                        return;
                    }

                    if (this is MainCanvasContainer && (this as MainCanvasContainer).Canvas is SapGuiCanvas && sWnd != null && sWnd.TabbedContainer != null && sWnd.TabbedContainer.ViewModel.CurrentTab != null)
                    {
                        // A SAPGUI main canvas passes the tab's optical zoom instead; a zoom of 0
                        // resets the side panels to their default zoom.
                        var opticalZoom = sWnd.TabbedContainer.ViewModel.CurrentTab.OpticalZoom;
                        IList<SidePanelModel> sidePanelModels = viewModel.GetSidePanelsForCanvas(this as MainCanvasContainer, true);

                        foreach (var spm in sidePanelModels)
                        {
                            var sidePanelContainer = spm.FetchPanelCanvasContainer();
                            //UpdateSIdePanelVisibility could be called from UI and Silverlight threads at almost the same time so it's hard to say if sidePanelContainer is initialized already
                            var sidePanelCanvas = sidePanelContainer?.Canvas as ISapBrowserCanvas;
                            if (sidePanelCanvas != null && !sidePanelCanvas.IsZoomChangedByMouseWheel)
                            {
                                if (opticalZoom != 0)
                                {
                                    sidePanelCanvas.BrowserZoom = opticalZoom;
                                }
                                else
                                {
                                    sidePanelCanvas.ResetZoomToDefault();
                                }
                            }
                        }
                    }
                }
                else if ((viewModel != null && !viewModel.HasVisiblePanels))
                {
                    // Closes the side panel only from the Opened or Collapsed states when no panel
                    // is visible.
                    if (sidepanelWindow.SidePanelState == SidePanelVisualState.Opened ||
                        sidepanelWindow.SidePanelState == SidePanelVisualState.Collapsed)
                    {
                        sidepanelWindow.CloseSidePanel();
                    }
                }
            }
            catch (Exception)
            {
            }
        }
        #endregion

        #region *** Webservice ***

        /// <summary>
        /// Starts the search on the given thread, delayed by the value passed to BeginRun. The
        /// background delegate checks for interruption first, then queries AssociatedWebservice.
        /// The Finished handler reads the result, which throws TaskInterruptedException for an
        /// interrupted task, and saves found apps on the node. It always posts the view-model and
        /// visibility update to the UI thread, so even an empty result hides outdated panels.
        /// </summary>
        private TaskState Async_BackgroundWebserviceSearchForAssociatedApps(StaThread backgroundThread, SearchParams query,
            Node navnode,
            IContainSidePanel sidepanelWindow, SidepanelContainer SPC, SidePanelViewModel viewModel)
        {
            // context: UiThread
            TaskState backgroundState = backgroundThread.BeginRun(
                delegate (TaskState abapServiceInnerState, object[] args)
                {
                    // context: Background Thread
                    Log.Verbose("Starting search for: ", query);
                    if (abapServiceInnerState.IsInterupted)
                        throw new TaskInterruptedException();

                    List<Node> sidePanels = AssociatedWebservice.GetAssociated(query);

                    return sidePanels;
                }
                , 10, "Delay WS to prevent DDOS"
            );

            // called from: Background Thread, after task run
            backgroundState.Finished += delegate (System.Object a, System.EventArgs b)
            {
                // context: Outer Thread.
                List<Node> sidePanels;

                Log.Verbose("Finished Associated apps search for: ", query.GenerateKey());
                try
                {
                    sidePanels = (List<Node>)backgroundState.Result;
                    Log.Verbose("Found associated apps (caller thread): ", sidePanels.Count);

                    // Found apps are stored on the navigated node: a mutable node gets the list
                    // replaced, any other node has its existing list cleared and refilled.
                    if (sidePanels.Count > 0)
                    {
                        // -->> AutoLearning here
                        IMutableNode2 newNav = navnode as IMutableNode2;
                        if (newNav != null)
                        {
                            newNav.SidePanelApplications = sidePanels;
                        }
                        else
                        {
                            navnode.SidePanelApplications.Clear();
                            foreach (Node node in sidePanels)
                            {
                                navnode.SidePanelApplications.Add(node);
                            }
                        }
                        // <<--
                    }
                }
                catch (TaskInterruptedException te)
                {
                    // Silence compiler warning about unused variable 'te'.
                    DebugUtil.PreventCompilerWarningForUnusedObject(te);
                    Log.Verbose("Search for associated apps was interrupted.");
                    return;
                }

                UI.Thread.BeginRun(delegate (TaskState abapServiceOuterState, object[] args)
                {
                    // context: UiThread
                    UpdateViewModel(navnode, sidepanelWindow, SPC, viewModel, sidePanels);
                    UpdateSidePanelVisibility(sidepanelWindow, SPC, viewModel);
                });
            };

            return backgroundState;
        }

        #endregion

        public abstract void PersonalizeWorkArea();

        public abstract void Help();

        /// <summary>
        /// Called by AsyncNavigateLast after EnsureType, so the canvas type is already set when the
        /// session context is created.
        /// </summary>
        public abstract void CreateSessionContext(Node node, SessionId callingSessionId, String url);

        /// <summary>
        /// A SapGuiConnection always passes. The IE-zone check applies only when the connection's
        /// whitelist is empty and the target is a SAPGUI canvas; the NWBC whitelist is always
        /// checked. On a block, the dialog shows the URL without its query, for example "a/b?x=1"
        /// appears as "a/b", and false is returned.
        /// </summary>
        internal static bool IsSecurityCheckPassed(Connection connection, string url, CanvasAppType type)
        {
            if (connection is SapGuiConnection)
                return true;

            bool ieZoneBlocked = false;
            if (SecurityUtil.IsWhiteListEmpty(connection))
            {
                ieZoneBlocked = (type == CanvasAppType.CanvasTabSAPGUI) &&
                                !SecurityUtil.IsSapguiUrlOkUsingIeZoneModel(connection, url);
            }

            bool nwbcBlocked = !SecurityUtil.IsUrlOkUsingNwbcWhitelist(url, connection);

            // Now check whether the request was blocked.
            if (ieZoneBlocked || nwbcBlocked)
            {

                Log.Warn("URL blocked by " + (ieZoneBlocked ? "IE zone" : "NWBC") + " whitelist: ", url);

                String title = Translation.Get(NwbcTextID.SH_SECURITY_WARNING);
                String displayUrl = url;
                if (displayUrl.IsSet())
                {
                    int index = displayUrl.IndexOf("?");
                    if (index >= 0)
                    {
                        displayUrl = displayUrl.Substring(0, index);
                    }
                }
                String message = ieZoneBlocked
                    ? Translation.Get(NwbcTextID.SH_SECURITY_IEZONEBLOCKED_MSG, displayUrl)
                    : Translation.Get(NwbcTextID.SH_SECURITY_WARNING_MSG, displayUrl);
                String ok = Translation.Get(NwbcTextID.SH_OK_BUTTON);

                MessageDialog.Form form = new MessageDialog.Form(title, message, MessageDialogCanvas.Icon.Warning, ok, ok);
                MessageDialog.Show(form);

                return false;
            }
            return true;
        }

        private void AppendNavMode(ref string url)
        {
            // Changes only absolute URLs on the same host and port as the active primary
            // connection URL, and never that URL itself. NavMode=3 is appended with "?" or "&" as
            // the URL requires, unless a NavMode parameter is already present; for example "p?x=1"
            // becomes "p?x=1&NavMode=3". A URL that fails to parse is logged and left unchanged.
            if (!url.IsSet()) return;
            string host = null;
            try
            {
                Uri tmp = new Uri(url);
                host = App.FederatedRuntime.ActivePrimaryConnectionUrl;
                Uri con = new Uri(host);
                if (con.Host != tmp.Host || con.Port != tmp.Port || host.Equals(url)) return;
            }
            catch (Exception ex)
            {
                Log<Ambits.Canvas>.Error("Invalid URL (" + ex.Message + "): url=", url.ToDebugString(), " activePrimaryConnectionUrl=", host.ToDebugString());
                return;
            }


            int mode = 3;
            bool containsNavMode = url.IndexOf("NavMode=") >= 0;
            if (!containsNavMode)
            {
                bool containsQuestionmark = url.IndexOf('?') >= 0;
                url += (containsQuestionmark ? "&" : "?") + "NavMode=" + mode;
            }
        }

        #region *** Gui Stuff ***

        private void UpdateSize()
        {
            // Sizes the host only when loaded and visible. Width and height are the truncated
            // actual size minus the margins. Example: width 1000 with margins 20 and 20 gives 960.
            // When the result is not positive, the full size is used, so width 30 with margins 40
            // gives 30.
            if (this.IsLoaded &&
                _winHost != null &&
                _winHost.Visibility == Visibility.Visible)
            {
                double width = (int)ActualWidthWnd - (_winHost.Margin.Left + _winHost.Margin.Right);
                double height = (int)ActualHeightWnd - (_winHost.Margin.Top + _winHost.Margin.Bottom);

                _winHost.Width = width > 0 ? width : (int)ActualWidthWnd;
                _winHost.Height = height > 0 ? height : (int)ActualHeightWnd;
            }
        }

        public virtual void DisposeSessionContext(bool suspend)
        {
            // With a live session, a clone of the startup info is pushed when suspending, and the
            // canvas is told about the disposal. The session info is cleared in every case,
            // including when there was no session.
            using (new Footprint(null, "session=", _sessionInfo.Session))
            {
                if (_sessionInfo.Session != null)
                {
                    if (suspend)
                    {
                        var cl = _sessionInfo.StartupInfo.Clone() as StartupInfo;
                        if (cl != null)
                        {
                            _suspendedStartUrlStack.Push(cl);
                            Log.Debug("Remember suspended URL at [", _suspendedStartUrlStack.Count - 1, "]: ", cl.StartURL);
                        }
                    }

                    if (_canvas != null)
                    {
                        _canvas.OnDisposeSessionContext(suspend);
                    }
                }
                _sessionInfo.Clear();
            }
        }

        #endregion

        #region ** Info/SessionInfo stuff

        public String StartUrl { get { return _sessionInfo.StartupInfo.StartURL; } }

        public ISessionInfo SessionInfo { get { return _sessionInfo; } }

        /// <summary>
        /// Aliases of the Grid's actual size, read by UpdateSize when sizing the WinForms host.
        /// </summary>
        public double ActualWidthWnd { get { return ActualWidth; } }
        public double ActualHeightWnd { get { return ActualHeight; } }



        public Canvas Canvas
        {
            get
            {
                return _canvas;
            }
        }

        public RemoteBrowserHost RemoteBrowserHost
        {
            get
            {
                // Non-null only while the WPF child is a RemoteBrowserHost.
                return _wpfHost as RemoteBrowserHost;
            }
        }

        /// <summary>
        /// Get the type of the current canvas.
        /// </summary>
        public CanvasAppType CanvasAppType
        {
            get
            {
                return _currentType;
            }
        }

        /// <summary>
        /// Return the currenlty active control
        /// </summary>
        public object CurrentCanvasControl
        {
            get
            {
                return _currentCanvasControl;
            }
        }

        /// <summary>
        /// Return the current node id
        /// </summary>
        private string _nodeId;
        public string NodeId
        {
            get
            {
                return _nodeId;
            }
        }

        /// <summary>
        /// Provides the current (first unambiguously found) parent window
        /// </summary>
        public CanvasWindow ParentWindow
        {
            get
            {
                // The same lookup as ShellWindow, but any CanvasWindow is accepted, including
                // windows that are not shell windows.
                return this.VisualAncestor<CanvasWindow>() ?? CoreUiUtil.GetParentWindow(this);
            }
        }

        public object CanvasControlActiveX
        {
            get
            {
                // Prefers the ActiveX object of the control itself, then that of a browser canvas,
                // and returns null for any other canvas.
                if (_currentCanvasControl is ICanvasControl)
                {
                    return (_currentCanvasControl as ICanvasControl).ActiveX;
                }
                else if (_canvas is ISapBrowserCanvas)
                {
                    return _canvas.ActiveX;
                }
                else
                {
                    return null;
                }
            }
        }

        public object SelectedSidepanelCanvasControlActiveX
        {
            get
            {
                // The ActiveX object of the side-panel canvas that is currently visible, or null
                // when the window has no side panels or none is visible.
                IContainSidePanel sidepanelWindow = SidepanelWindow;

                if (sidepanelWindow != null)
                {
                    SidepanelContainer SPC = sidepanelWindow.GetSidePanelContainer();

                    if (SPC != null)
                    {
                        if (SPC.VisibleCanvasContainer != null)
                        {
                            return SPC.VisibleCanvasContainer.CanvasControlActiveX;
                        }
                    }
                }
                return null;
            }
        }

        public int NumberOfSidepanels
        {
            get
            {
                // Returns 0 unless a side-panel canvas is visible; only then is the visible-panel
                // count of the view read.
                IContainSidePanel sidepanelWindow = SidepanelWindow;

                if (sidepanelWindow != null)
                {
                    SidepanelContainer SPC = sidepanelWindow.GetSidePanelContainer();

                    if (SPC != null)
                    {
                        if (SPC.VisibleCanvasContainer != null)
                        {
                            return SPC.View.CountVisiblePanels;
                        }
                    }
                }
                return 0;
            }
        }

        public void OpenSidepanel()
        {
            IContainSidePanel sidepanelWindow = SidepanelWindow;

            if (sidepanelWindow != null)
            {
                sidepanelWindow.ExpandSidePanel(false);
            }
        }

        #endregion

        #region *** SidePanel Stuff

        void CanvasContainer_SizeChanged(object sender, System.Windows.SizeChangedEventArgs e)
        {
            UpdateSize();
        }

        #endregion

        public void ResumeLastSuspendedUrl()
        {
            // An empty stack is logged and ignored. Otherwise the newest entry is popped, and a
            // node is rebuilt from its connection, id, URL and type plus its navigation mode,
            // since the stored info may lack other details.
            if (_suspendedStartUrlStack.Count == 0)
            {
                Log<Ambits.Canvas>.Error("Cannot resume last supsended URL because suspended stack is empty");
                return;
            }

            var startupInfo = _suspendedStartUrlStack.Pop();
            Log<Ambits.Canvas>.Debug("Resuming last suspended URL: ", startupInfo.StartURL);

            /* "startupInfo" may not have enough information to create the node.
             * E.g. it may miss about all navigationMode etc.
             * Therefore create one as good as we can.
             */
            var node = new MutableNode(
                startupInfo.Node.Connection,
                (string)null,
                startupInfo.Node.Id,
                startupInfo.StartURL,
                startupInfo.Node.CanvAppType);
            node.Change.NavigationMode = startupInfo.Node.NavigationMode;

            AsyncNavigate(new NavigationContext(node));
        }

        /// <summary>
        /// Resumes the URL. Note that this resumes the requested link in
        /// the new window/tab which was started by the URL redirect. It will
        /// not restore the window which was the redirect source.
        /// </summary>
        /// <param name="url2Resume">URL that should be resumed</param>
        public void ResumeSuspendedUrl(Connection connection, String url2Resume, bool toHistory, Postbody postBody)
        {
            // Entries are popped until one matches the requested URL; every non-matching entry
            // above it is discarded. Example: stack A, B, C with C on top and B requested: C is
            // dropped, B is used, A stays. If nothing matches, the stack ends empty and a new
            // startup info is built. Its type is BrowserCanvasIEControlExLocal when the URL
            // contains "/webdynpro/" and BrowserCanvasIEControlExUrl otherwise.
            if (_suspendedStartUrlStack.Count == 0)
            {
                Log<Ambits.Canvas>.Error("Expected suspended stack not to be empty");
            }

            IStartupInfo startupInfo = null;
            Log<Ambits.Canvas>.Debug("Searching URL to resume on stack of suspended URLs[", _suspendedStartUrlStack.Count, "]: ", url2Resume);
            string suspendedConnectionName = "";
            while (_suspendedStartUrlStack.Count > 0)
            {
                startupInfo = _suspendedStartUrlStack.Pop();
                if (IsSuspendUrlMatching(startupInfo.StartURL, url2Resume))
                {
                    break;
                }

                Log<Ambits.Canvas>.Debug("Skipping and removing suspended URL ", startupInfo.StartURL);
                if (!suspendedConnectionName.IsSet())
                {
                    suspendedConnectionName = startupInfo.Node.Connection.Name;
                }
                startupInfo = null;
            }

            if (startupInfo == null)
            {
                startupInfo = new StartupInfo() { StartURL = url2Resume };

                CanvasAppType cCanvasAppType = url2Resume.Contains("/webdynpro/")
                    ? CanvasAppType.BrowserCanvasIEControlExLocal
                    : CanvasAppType.BrowserCanvasIEControlExUrl;

                startupInfo.Node = new MutableNode(
                    connection,
                        "",
                        (string)null,
                        url2Resume,
                        cCanvasAppType);

                Log<Ambits.Canvas>.Warn("Did not find matching suspended URL on stack, navigating to given url, stack emptied.");
            }

            Log<Ambits.Canvas>.Debug("Resuming suspended URL: ", startupInfo.StartURL);
            AsyncNavigate(startupInfo, postBody);
        }

        /// <summary>
        /// We'll usually compare only the absolute path because 
        /// the browser will pass the suspendable URL from the
        /// sap-suspend=X&sap-url:https% hyperlink to the page
        /// as page URL.
        /// </summary>
        private static bool IsSuspendUrlMatching(string strClientUrl, string strServerUrl)
        {
            // Identical strings match at once. Otherwise both are parsed as absolute Uri values,
            // which throws for unparsable input, and only the path, scheme, host and port are
            // compared. Query and fragment are ignored, so two URLs that differ only in "?x=1"
            // versus "?y=2" match.
            if (strClientUrl == strServerUrl)
            {
                return true;
            }

            Uri clientUrl = new Uri(strClientUrl);
            Uri serverUrl = new Uri(strServerUrl);

            if (clientUrl.AbsolutePath != serverUrl.AbsolutePath)
            {
                return false;
            }

            if (clientUrl.Scheme != serverUrl.Scheme)
            {
                return false;
            }

            if (clientUrl.Host != serverUrl.Host)
            {
                return false;
            }

            if (clientUrl.Port != serverUrl.Port)
            {
                return false;
            }

            if (clientUrl.Scheme != serverUrl.Scheme)
            {
                return false;
            }

            // consider the rest as equal
            return true;
        }

        /// <summary>
        /// Returns the current control after EnsureType; when only the app type changed within the
        /// same canvas kind, this is the control that already existed.
        /// </summary>
        public object EnsureTypeAndReturnCanvasControl(CanvasAppType type)
        {
            EnsureType(type);
            return _currentCanvasControl;
        }

        public String CurrentUrl
        {
            get
            {
                return _canvas.CurrentUrl;
            }
        }

        #region navigation stuff

        /// <summary>
        /// Snapshot of the last navigation, used to replay or refresh it. Only the node can change
        /// later, through SetNode or by replacing the whole instance; the other values are
        /// read-only. The single constructor sets _isInitialized to true.
        /// </summary>
        public class LastNavigationParameters
        {
            public Node _node; // may have been CheckForNodeChange'd
            public readonly SessionId _callingSessionId;
            public readonly Postbody _postBody;
            public readonly String _terminationAttrKey;
            public readonly bool _suspend;
            public readonly bool _isInitialized;

            public LastNavigationParameters(Node node, SessionId pcallingSessionId, Postbody ppostBody, Boolean psuspend
                , string pterminationAttrKey = null)
            {
                _node = node;
                _callingSessionId = pcallingSessionId;
                _postBody = ppostBody;
                _terminationAttrKey = pterminationAttrKey;

                _isInitialized = true;

                _suspend = psuspend;
            }

            internal void SetNode(Node node)
            {
                _node = node;
            }

            public string NodeId
            {
                get
                {
                    // Reads the id of _node, so it must not be called before a node is set.
                    return _node.Id;
                }
            }
        }

        /// <summary>
        /// Null until the first navigation. It is written by AsyncNavigateLast,
        /// OnCanvasScreenComplete and SetTabTitle, and read by Renavigate, RestoreLastHighlighting
        /// and UpdateSidePanelContent.
        /// </summary>
        public LastNavigationParameters LastNavigatedPoint { get; set; }
        #endregion

        public string Content
        {
            get { return _canvas.GetContent(); }
        }

        public string FileExtension
        {
            get { return _canvas.GetFileExtension(); }
        }

        #region *** close ***
        /// <summary>
        /// States of a tab close: CloseTab moves None to SwitchToNextTabDelayRunning. The delayed
        /// callback then moves it to SwitchToNextTabDelayFinished, unless a cancel arrived first
        /// and set SessionDestructionCanceledBeforeTabSwitched, which the callback turns back into
        /// None.
        /// </summary>
        private enum AsyncDestructionState
        {
            None,
            SwitchToNextTabDelayRunning,
            SwitchToNextTabDelayFinished,
            SessionDestructionCanceledBeforeTabSwitched
        }

        /// <summary>
        /// With a canvas present, AsyncDisposeCurrent may prompt and decides whether the delayed
        /// switch happens. With no canvas, the empty canvas is disposed on the UI thread, and the
        /// switch still follows. The switch to the next best tab runs after 2000 ms and only if no
        /// cancel came in meanwhile, so the old content stays in place until then.
        /// </summary>
        public void CloseTab()
        {
            using (new Footprint())
            {
                var cc = this as MainCanvasContainer;
                var wnd = cc.FetchShellWindow();
                var tab = cc.FetchTab();
                bool wasSapGui = false;
                if (CanvasAppType != CanvasAppType.CanvasNone)
                {
                    wasSapGui = !AsyncDisposeCurrent();
                }
                else
                {
                    UI.Thread.Run(delegate(TaskState state, Object[] returnValue)
                    {
                        using (new Footprint<Ambits.Canvas>())
                        {
                            MarkTabAsDisposing();

                            _canvas.AsyncDispose();
                        }
                    });
                }

                if (!wasSapGui)
                {
                    //the idea to prevent mixture of content during tab closing
                    //we switch to next tab only when the current tab was really killed or
                    //we have passed 2 secs

                    _asyncDestructionState = AsyncDestructionState.SwitchToNextTabDelayRunning;
                    UI.Thread.BeginRun(delegate(TaskState state, Object[] returnValue)
                    {
                        if (_asyncDestructionState == AsyncDestructionState.SwitchToNextTabDelayRunning)
                        {
                            if (wnd != null)
                                wnd._tabbedContainer.ViewModel.SwitchToNextBestTab(tab);
                            _asyncDestructionState = AsyncDestructionState.SwitchToNextTabDelayFinished;
                        }
                        else
                        {
                            if (_asyncDestructionState == AsyncDestructionState.SessionDestructionCanceledBeforeTabSwitched)
                            {
                                _asyncDestructionState = AsyncDestructionState.None;
                            }
                        }
                    }, 2000, "keep dying tab for 2secs");
                }
            }
        }
        #endregion // close

        public virtual void SetBusy()
        {
            // Falls back to the selected tab when this container has no tab of its own; without
            // either, nothing changes.
            var tab = this.FetchTab() ?? this.FetchSelectedTab();
            if (tab != null)
            {
                tab.IsBusyOrLoading = true;
            }
        }

        public virtual void SetIdle()
        {
            var tab = this.FetchTab() ?? this.FetchSelectedTab();
            if (tab != null)
            {
                tab.IsBusyOrLoading = false;
            }
        }

        public override string ToString()
        {
            // Example output: "[Main] BrowserCanvasIEControlExUrl: " followed by the session info
            // text; side panels show "SideP".
            return String.Format("[{0}] {1}: {2}",
                this is MainCanvasContainer ? "Main" : "SideP",
                _currentType,
                _sessionInfo
            );
        }

        public System.Windows.Forms.Integration.WindowsFormsHost WinHost
        {
            get
            {
                return _winHost;
            }
            set
            {
                _winHost = value;
            }
        }

        internal IntPtr CanvasHWnd
        {
            get
            {
                // Returns IntPtr.Zero before loading or when no visible host exists. A visible
                // WinForms child takes precedence over a visible WPF HwndHost.
                if (IsLoaded)
                {
                    if (_winHost != null &&
                        _winHost.Visibility == Visibility.Visible &&
                        _winHost.Child != null)
                    {
                        return (IntPtr)_winHost.Child.Handle;
                    }
                    else if (_wpfHost != null &&
                             _wpfHost.Visibility == Visibility.Visible &&
                             _wpfHost is HwndHost)
                    {
                        return (IntPtr)((HwndHost)_wpfHost).Handle;
                    }
                }

                return IntPtr.Zero;
            }
        }

        public FrameworkElement FrameworkElement
        {
            get
            {
                return this;
            }
        }

        public virtual void AsyncEmpty()
        {
            using (new Footprint<Ambits.Canvas>())
            {
                // Releases the current canvas through the same asynchronous dispose as a kind
                // change, including the dirty prompt.
                AsyncDisposeCurrent(); // remove the problem at the source
            }
        }

        #region *** GecMigarion ***
        private void SetTabNode(NavigationContext context)
        {
            // Stores the context on the tab and marks the title as explicitly set; containers
            // without a tab are ignored.
            TabModel tab = (this as MainCanvasContainer).FetchTab();
            if (tab == null)
            {
                return;
            }

            tab.NavigationContext = context;
            _explicitlySetTitle = true;
        }

        /// <summary>
        /// Written by SetTabNode and by SetTabTitle, which sets it only for titles other than
        /// UNTITLED.
        /// </summary>
        private volatile bool _explicitlySetTitle = false;

        private const string UNTITLED = "Untitled";

        ///<summary>
        /// Canonicalizes a tab title. An empty or page builder title is replaced by the display name of the
        /// given node, or by the default title. A portal prefix in the title is replaced by the default title.
        /// </summary>
        /// <returns>Canonicalized title</returns>
        internal static String CanonicalizeTabTitle(String title, String optionalNodeId)
        {
            // An empty or "PageBuilder" title takes the display name of the node with the given
            // id, or the default title when the node or its name is missing. Without an id an
            // empty string stays empty, and only null becomes the default. The portal phrase is
            // found in any casing, and that exact substring is replaced by the default title.
            String defaultTitle = Translation.Get(NwbcTextID.SH_NWBC);
            if (!title.IsSet() || title == "PageBuilder")
            {
                if (optionalNodeId.IsSet())
                {
                    var nodeId = optionalNodeId;
                    Node node = App.FederatedRuntime.GetNavigationNode(nodeId, true);
                    title = node != null
                        ? node.DisplayName ?? defaultTitle
                        : defaultTitle;
                }
            }

            if (title != null)
            {
                title = title.Trim();
                int indexOfSearch = title.ToLower().IndexOf("sap netweaver portal");
                if (indexOfSearch >= 0)
                {
                    String foundText = title.Substring(indexOfSearch, "sap netweaver portal".Length);
                    title = title.Replace(foundText, defaultTitle);
                }
            }
            else
            {
                title = defaultTitle;
            }
            return title;
        }

        /// <summary>
        /// Does nothing when this container has no tab.
        /// </summary>
        public void SetTabAppClosed(bool value = true)
        {
            var tab = (this as MainCanvasContainer).FetchTab();
            if (tab != null)
            {
                tab.AppClosed = value;
            }
        }

        public bool ContainsOverlayPopup
        {
            get { return this.Canvas.ContainsOverlayPopup; }
        }

        public void SetTabSystemInfo(SystemInfoData systemData)
        {
            using(new Footprint("SetTabSystemInfo ('"+systemData+"')"))
            {
                // Runs on the UI thread, directly when already there, otherwise queued.
                UI.Thread.RunOrBeginRun(delegate(TaskState state, Object[] returnValue)
                {
                    TabModel tab = (this as MainCanvasContainer).FetchTab();
                    if (tab != null)
                    {
                        tab.SystemInfo= systemData;
                    }
                });
            }
        }

        public void SetTabTitle(String title, bool? explicitly, string optionalNodeId)
        {
            // Titles containing "://" are treated as URLs and dropped. A null title cannot be
            // explicit, so that case becomes null. The canonical title is then applied on the UI
            // thread. A tab gets the title, and for browser canvases LastNavigatedPoint is rebuilt
            // with it as display name unless that is unchanged. Without a tab, the session's popup
            // window, if any, gets the title.
            if (title.IsSet() && title.Contains("://")) return;

            /* Do not allow implicit setting of the title after
             * it has been set explicitly downstream.
             */
            if (title == null && explicitly == true)
            {
                explicitly = null;
            }

            title = CanonicalizeTabTitle(title, optionalNodeId);

            using (new Footprint("SetWindowTitle ('" + title + "')"))
            {
                /* This may be called from the IE thread when
                 * using IE, so then we'll must communicate
                 * with the WPF thread
                 */
                UI.Thread.RunOrBeginRun(delegate(TaskState state, Object[] returnValue)
                    {
                        if (title != UNTITLED)
                        {
                            _explicitlySetTitle = explicitly == true;
                        }
                        var tab = (this as MainCanvasContainer).FetchTab();
                        if (tab != null)
                        {
                            tab.Title = title;
                            /* it happens that our MutableNode wins the race over the OnNodeChangedListOrdering so we'll submit Node differently */
                            if (this.Canvas is ISapBrowserCanvas && LastNavigatedPoint != null)
                            {
                                if (title != LastNavigatedPoint._node?.DisplayName)
                                {
                                    SessionId callingSessionId = SessionInfo.Session != null
                                        ? SessionInfo.Session.Id
                                        : null;

                                    string displayName = tab.Title;

                                    var mutableNode = new MutableNode(LastNavigatedPoint._node);

                                    // Only if it is not the home node
                                    if (mutableNode.Parent != null)
                                        ((IMutableNode2) mutableNode).DisplayName = displayName;

                                    LastNavigatedPoint = new LastNavigationParameters(mutableNode, callingSessionId,
                                        LastNavigatedPoint._postBody, LastNavigatedPoint._suspend,
                                        LastNavigatedPoint._terminationAttrKey);
                                }
                            }
                        }
                        else
                        {
                            var window = SessionInfo.Session != null
                                ? SessionInfo.Session.Id.TryFindPopupWindow()
                                : null;
                            if (window != null)
                            {
                                window.SetWindowTitle(title, explicitly);
                            }
                        }
                    });
            }
        }

        /// <summary>
        /// The tab is marked SNC-enabled when a tooltip is given or the tab type is SapGuiTab,
        /// SapMyUuiTab or DebugTab, and unmarked otherwise. With ShowUrlOnNavigation on, a balloon
        /// shows the URL shortened to 80 characters plus the tooltip, and clicking it copies the
        /// navigation details to the clipboard.
        /// </summary>
        public void SetLockStatus(String tooltip)
        {
            UI.Thread.RunOrBeginRun(delegate(TaskState state, Object[] returnValue)
            {
                ShellWindow wnd = (this as MainCanvasContainer).FetchShellWindow();
                if (wnd != null)
                {
                    if (tooltip != null || wnd.TabbedContainer.ViewModel.CurrentTab.TabType == TabType.SapGuiTab || wnd.TabbedContainer.ViewModel.CurrentTab.TabType == TabType.SapMyUuiTab || wnd.TabbedContainer.ViewModel.CurrentTab.TabType == TabType.DebugTab)
                    {
                        wnd.TabbedContainer.ViewModel.CurrentTab.IsSncEnabled = true;
                    }
                    else
                    {
                        wnd.TabbedContainer.ViewModel.CurrentTab.IsSncEnabled = false;
                    }
                }
            });

            if (ShowUrlOnNavigation.Value == false)
                return;

            string url = _canvas.CurrentUrl ?? _sessionInfo.StartupInfo.StartURL;
            CanvasAppType type = _currentType;

            UI.Thread.RunOrBeginRun(delegate(TaskState state, Object[] returnValue)
            {
                // Checked again inside the callback, because the setting may have been switched
                // off before the queued call runs.
                if (ShowUrlOnNavigation.Value == false)
                    return;

                String message = url.TruncateMiddle(80) + "\r\n" + tooltip;

                NwbcTrayIcon.INSTANCE.ShowBalloon(System.Windows.Forms.ToolTipIcon.Info, type.ToString(), message,
                    delegate
                    {
                        StringBuilder sb = new StringBuilder();
                        sb.Append("Navigation at ").Append(LogInfrastructure.Time).AppendLine();
                        sb.Append("CanvasType: ").Append(type).AppendLine();
                        sb.Append("URL: ").AppendLine(url);
                        sb.AppendLine(tooltip);
                        Clipboard.SetText(sb.ToString());
                    });
            });
        }
        #endregion
    }
}
