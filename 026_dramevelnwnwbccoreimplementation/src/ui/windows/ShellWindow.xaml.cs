using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Interop;
using System.Windows.Media;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.desktopagent;
using dramevel.nw.nwbc.core.implementation.Sidepanel;
using dramevel.nw.nwbc.core.implementation.sapgui;
using dramevel.nw.nwbc.core.implementation.SettingsDialog;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Views;
using dramevel.nw.nwbc.core.implementation.Taskbar;
using dramevel.nw.nwbc.core.implementation.ui.controls;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.core.implementation.canvas.browser;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.settings;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.win32;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using Native = dramevel.nw.nwbc.util.win32.Native;
using Canvas = dramevel.nw.nwbc.core.implementation.canvas.Canvas;
using Point = System.Windows.Point;

namespace dramevel.nw.nwbc.core.implementation.ui.windows
{
  public class ShellWindow : CanvasWindow, IContainSidePanel, System.Windows.Markup.IComponentConnector
  {
    public static readonly DependencyProperty IsStrecthedScreenModeProperty = DependencyProperty.Register(
        "IsStrecthedScreenMode", typeof(bool), typeof(ShellWindow), new PropertyMetadata(false, OnIsStretchedScreenModeChanged));

    internal bool _isInitialShellWindow;
    internal TabbedContainer _tabbedContainer;
    internal static List<ShellWindow> __openShellWindows = new List<ShellWindow>();

    public TabbedContainer TabbedContainer
    {
      get
      {
        return _tabbedContainer;
      }
    }

    /// <summary>The window's keyboard navigation groups (menu, speed bar, tabs), which F6 and Shift+F6 move between.</summary>
    internal readonly FocusHandling.GroupNavigationManager GroupNavigation;

    public ShellWindow()
    {
      InitializeComponent();
      GroupNavigation = new FocusHandling.GroupNavigationManager(this);

      _allowsDoubleClickMaximize = true;
      
      Name = "ShellWindow" + (_count == 1 ? "" : "_" + _count);

      Activated += new System.EventHandler((sender, args) =>
      {
        if (!isInitialSet)
        {
          _isInitialShellWindow = true;
          isInitialSet = true;
        }
              
        LastUsedShellWindow = this;
        ScreenManager.ScreenManager.AddRoot(this);

        // Signal activation of new shell window to Nda.
        NdaHandler.Instance.SendWndActivated(HWND);
      });
      
      lt = LayoutRoot;
      Loaded += (sender, args) =>
        {
          //Initialize command bindings
          NWBCCommands.RefreshCommand.Executed += new EventHandler(OnRefreshCommandExecuted);
          NWBCCommands.NewWindowCommand.Executed += new EventHandler(OnNewWindowCommandExecuted);
          NWBCCommands.StrecthScreenCommand.Executed += new EventHandler(OnStrecthScreenCommandExecuted);

          // Signal creation of new shell window to Nda.
          NdaHandler.Instance.SendWndCreated(HWND);

          // Keep track of shell windows.
          __openShellWindows.Add(this);
          
          // Signal new shell window to Nda,
          if( __openShellWindows.Count > 0 )
          {
            NdaHandler.Instance.SendSetConnection(HWND);
          }
          else
          {
            App.RuntimeUI.UpdateDesktopAgent();
          }
        };

      // Restore old position of shell window.
      RestoreWindowState("ShellWindow");

      this.Closing += ShellWindow_OnClosing;
      this.Closed += ShellWindow_OnClosed;

      bool defaultHeaderInFullscreenMode = NwbcConfiguration.Instance.GetSinglePropertyValue<bool>(CfgEnums.FULLSCREEN_HDR_HIDE_ALWAYS_ENABLED, false);
      if (defaultHeaderInFullscreenMode)
      {
        IsCombinedHeaderOn = !NwbcConfig.INSTANCE.GetSinglePropertyValue<bool>(CfgEnums.NWBC_GUI_MENU_TOP_RENDER, false);
      }
      else
      {
        IsCombinedHeaderOn = true;
      }
    }

    protected override void OnSourceInitialized(EventArgs e)
    {
      App.FederatedRuntime.RuntimeContentChanged += OnRuntimeContentChanged_PopulateUi;
      base.OnSourceInitialized(e);
    }

    protected override void OnPreviewKeyDown(System.Windows.Input.KeyEventArgs e)
    {
      base.OnPreviewKeyDown(e);
      if (e.Key == System.Windows.Input.Key.F6)
      {
        if (System.Windows.Input.Keyboard.Modifiers == System.Windows.Input.ModifierKeys.Shift)
        {
          GroupNavigation.FocusPreviousGroup();
        }
        else
        {
          GroupNavigation.FocusNextGroup();
        }
        e.Handled = true;
      }
    }

    protected override void OnStateChanged(EventArgs e)
    {
      base.OnStateChanged(e);
      if (WindowState == System.Windows.WindowState.Normal && IsFullScreenMode && !IsStrecthedScreenMode)
      {
        IsFullScreenMode = false;
      }
      if (WindowState == System.Windows.WindowState.Maximized || WindowState == System.Windows.WindowState.Minimized)
      {
        IsStrecthedScreenMode = false;
      }
    }

    void ShellWindow_OnClosing(object sender, CancelEventArgs args)
    {
      using (new Footprint())
      {
        if (_closingState == ClosingStateType.WaitingForAsyncTabsToBeClosed)
        {
          return;
        }

        if (_tabbedContainer != null && _closingState == ClosingStateType.None)
        {
          int count = SubscribeCanvasDisposeStateChanged();
          Log.Verbose("count of canvas dipose state subscriptions = " + count);

          if (count > 0)
          {
            args.Cancel = true; // cancel shell window close because of waiting for finally blocks
            Log.Verbose("ShelWindow_OnClosing is cancelled. Waiting for tabs finally are closed."); // Log only, message to user already shown
          }
          else
          {
            DestroyCachedSapGuiSessions();
          }
        }
      }
    }

    public void SubscribeTerminatorCanvasDisposeStateChanged(Canvas termCanvas)
    {
      if (!_terminatorCanvasList.Contains(termCanvas))
      {
        termCanvas._onDisposeStateChanged += Canvas_OnDisposeStateChanged;
        _terminatorCanvasList.Add(termCanvas);
      }
    }

    int SubscribeCanvasDisposeStateChanged()
    {
      int cnt = 0;
      foreach (TabModel tm in _tabbedContainer.ViewModel.Tabs)
      {
        MainCanvasContainer cc = tm.FetchCanvasContainer();

        if (cc != null)
        {
          Canvas canvas = cc.Canvas; // will be null when cc has already been disposed

          if (canvas != null)
          {
            if (canvas.DisposeState == Canvas.DisposeStateType.AsynchronouslyDisposeCalled
              || canvas.DisposeState == Canvas.DisposeStateType.DestructionOnHold)
            {
              Log.Verbose("SubscribeCanvasDisposeStateChanged: Dispose State of canvas (" + canvas.CurrentTitle + "/" + canvas.CurrentUrl + ") = " + canvas.DisposeState + "==> Wait for async/holding tabs to be closed");
              canvas._onDisposeStateChanged += Canvas_OnDisposeStateChanged;
              _closingState = ClosingStateType.WaitingForAsyncTabsToBeClosed;
              cnt++;
            }
            else if (canvas.DisposeState == Canvas.DisposeStateType.DestructionCancelled)
            {
              _closingState = ClosingStateType.None;
              __lastUsedShellWindow._isClosed = false;
              canvas.DisposeState = Canvas.DisposeStateType.None;

              App.Current.ResetAnimationLock();

              // Remove event handlers registered for other tabs
              if (canvas._onDisposeStateChanged != null)
              {
                canvas._onDisposeStateChanged -= Canvas_OnDisposeStateChanged;
              }

              cnt++;
              break;
            }
            else
            {
              // Unexpected dispose state in canvas
              Log.Warn("Unexpected dispose state in canvas: ", canvas.DisposeState, "\nDisposeState=", canvas.DisposeState);
            }
          }
        }
      }
      return cnt;
    }

    void UnsubscribeCanvasDisposeStateChanged()
    {
      foreach (TabModel tm in _tabbedContainer.ViewModel.Tabs)
      {
        MainCanvasContainer cc = tm.FetchCanvasContainer();
        if (cc != null && cc.Canvas != null)
        {
          cc.Canvas._onDisposeStateChanged -= Canvas_OnDisposeStateChanged;
        }
      }

      foreach (Canvas terminatorCanvas in _terminatorCanvasList)
      {
        if (terminatorCanvas != null)
          terminatorCanvas._onDisposeStateChanged -= Canvas_OnDisposeStateChanged;
      }
      _terminatorCanvasList.Clear();
    }

    bool AreAllCanvassesDestroyed()
    {
      foreach (TabModel tm in _tabbedContainer.ViewModel.Tabs)
      {
        MainCanvasContainer cc = tm.FetchCanvasContainer();

        if (cc != null)
        {
          Canvas canvas = cc.Canvas; // will be null when cc has already been disposed

          if (canvas != null && canvas.DisposeState != Canvas.DisposeStateType.Destroyed)
          {
            return false;
          }
        }
      }

      foreach (Canvas terminatorCanvas in _terminatorCanvasList)
      {
        if (terminatorCanvas != null && terminatorCanvas.DisposeState != Canvas.DisposeStateType.Destroyed)
        {
          return false;
        }
      }
      return true;
    }

    void DestroyCachedSapGuiSessions()
    {
      if (__openShellWindows.Count == 1)
      {
        Log.Verbose("The last window was closed and all canvasses are completely destroyed => Destroy cached gui session(s)");
        SapGuiController.INSTANCE.DestroyCachedSessions();
      }
    }

    void Canvas_OnDisposeStateChanged(Canvas canvas, Canvas.DisposeStateType oldState, Canvas.DisposeStateType newState)
    {
      using (new Footprint("Canvas_OnDisposeStateChanged: ", oldState, "=>", newState))
      {
        switch (newState)
        {
          // Destructor completely run => shell window can be closed
          case Canvas.DisposeStateType.Destroyed:

            // Unsubscribe event handler - has only to be subscribed once!
            canvas._onDisposeStateChanged -= Canvas_OnDisposeStateChanged;

            // Test whether all asynchronous destructors run completely
            if (AreAllCanvassesDestroyed())
            {
              Log.Debug("All canvasses are destroyed now => close ShellWindow");

              // Close shell window because all asynchronous destructors ran completely.
              DestroyCachedSapGuiSessions();
              Close();
            }
            break;

          // The asynchronous destruction is on hold due to a modal dialog which needs user decision.
          // => Stop listening for async dispose event because otherwise a user interaction window opens after every event
          case Canvas.DisposeStateType.DestructionOnHold:

            Log.Debug("The asynchronous destruction is on hold due to a modal dialog which needs user decision. Waiting for user input...");
            _closingState = ClosingStateType.None;

            break;

          // The asynchronous destruction was cancelled
          case Canvas.DisposeStateType.DestructionCancelled:

            UnsubscribeCanvasDisposeStateChanged();
            _closingState = ClosingStateType.None;
            __lastUsedShellWindow._isClosed = false;
            if (canvas != null)
            {
              canvas.DisposeState = Canvas.DisposeStateType.None;
            }
            App.Current.ResetAnimationLock();

            break;

          // Ignore all other states
          case Canvas.DisposeStateType.None:
          case Canvas.DisposeStateType.SynchronouslyDisposeCalled:
          case Canvas.DisposeStateType.AsynchronouslyDisposeCalled:
            break;

          // Should never been triggered, because there can't be defined further values in enumeration
          default:
            Log.Error("Unknown DisposeState");
            break;
        }
      }
    }

    void ShellWindow_OnClosed(object sender, EventArgs e)
    {
      using (var ft = new Footprint("ShellWindow.Closed", this))
      {
        // Permanently keep track of created and closed shell windows.
        __openShellWindows.Remove(this);

        // Signal closing of shell window to Nda
        NdaHandler.Instance.SendWndClosed(HWND);

        
        //Deregister handlers
        NWBCCommands.RefreshCommand.Executed -= new EventHandler(OnRefreshCommandExecuted);
        NWBCCommands.NewWindowCommand.Executed -= new EventHandler(OnNewWindowCommandExecuted);
        NWBCCommands.StrecthScreenCommand.Executed -= new EventHandler(OnStrecthScreenCommandExecuted);
        App.FederatedRuntime.RuntimeContentChanged -= OnRuntimeContentChanged_PopulateUi;

        // The rest is only important if the last main window is closing
        if (__openShellWindows.Count == 0)
        {
          // Delete the whole jumplist for this app
          try
          {
            NwbcTaskbar.Instance.ClearJumpList();
          }
          catch (Exception ex)
          {
            Log.Debug("Could not clear jumplist: " + ex.Message);
          }

          // reset flag
          isInitialSet = false;

          // App shutdown handling
          App.ProcessLifecycle.LastShellWindowClosed();
        }

        // Just to prevent an exceptional state when the main window is being closed
        // and a child window is moved to the foreground.
        else if (App.Current.MainWindow == this)
        {
          App.Current.MainWindow = __openShellWindows[0];
        }
        ft.SetResult(__openShellWindows.Count + " ShellWindows still open");
      }
    }

    internal override WindowRestoreState DefaultWindowRestoreState()
    {
      WindowRestoreState windowRestoreState = new WindowRestoreState();

      System.Windows.Forms.Screen currentScreen = GetCurrentScreen();
      if (currentScreen == null)
      {
        return null;
      }

      System.Drawing.Rectangle workingArea = currentScreen.WorkingArea;
      windowRestoreState.width = workingArea.Width * .9;
      windowRestoreState.height = workingArea.Height * .9;
      windowRestoreState.left = workingArea.Left + (workingArea.Width - windowRestoreState.width) / 2;
      windowRestoreState.top = workingArea.Top + (workingArea.Height - windowRestoreState.height) / 2;
      windowRestoreState.windowState = System.Windows.WindowState.Normal;

      return windowRestoreState;
    }

    protected virtual void OnRefreshCommandExecuted(object sender, EventArgs e)
    {
      if (IsActive != true) return;

      SidepanelContainer sidepanelContainer = ((IContainSidePanel) this).GetSidePanelContainer();

      if (sidepanelContainer != null && sidepanelContainer.GetCanvasContainer() != null && sidepanelContainer.GetCanvasContainer().WinHost != null)
      {
        if (sidepanelContainer.IsFocused || sidepanelContainer.IsKeyboardFocusWithin || sidepanelContainer.IsKeyboardFocused
         || sidepanelContainer.GetCanvasContainer().WinHost.IsFocused || sidepanelContainer.GetCanvasContainer().WinHost.IsKeyboardFocused || sidepanelContainer.GetCanvasContainer().WinHost.IsKeyboardFocusWithin)
        {
          sidepanelContainer.GetCanvasContainer().Renavigate();
          return;
        }
      }

      if (CanvasContainer != null)
      {
        CanvasContainer.Renavigate();
      }
    }

    /// <summary>Stretches the active window over the screens, or ends the stretched mode.</summary>
    protected virtual void OnStrecthScreenCommandExecuted(object sender, EventArgs e)
    {
      if (IsActive != true) return;

      IsStrecthedScreenMode = !IsStrecthedScreenMode;
    }

    protected virtual void OnNewWindowCommandExecuted(object sender, EventArgs e)
    {
      if (IsActive != true) return;

      SidepanelContainer sidepanelContainer = ((IContainSidePanel)this).GetSidePanelContainer();

      if (sidepanelContainer != null && sidepanelContainer.GetCanvasContainer() != null)
      {
        if (sidepanelContainer.IsFocused || sidepanelContainer.IsKeyboardFocusWithin || sidepanelContainer.IsKeyboardFocused
          || sidepanelContainer.GetCanvasContainer().WinHost.IsFocused || sidepanelContainer.GetCanvasContainer().WinHost.IsKeyboardFocused || sidepanelContainer.GetCanvasContainer().WinHost.IsKeyboardFocusWithin)
        {
          if (sidepanelContainer.GetCanvasContainer().LastNavigatedPoint._node != null)
          {
            NavigationContext sidePanelNavContext = new NavigationContext(sidepanelContainer.GetCanvasContainer().LastNavigatedPoint._node) { NavigationMode = LsapiNavMode.NEW_WINDOW };
            App.Current.NavigationController.Navigate(sidePanelNavContext);
          }
          return;
        }
      }

      if (CanvasContainer != null && CanvasContainer.LastNavigatedPoint._node != null)
      {
        string url = CanvasContainer.LastNavigatedPoint._node.Url;
        URLTools.RemoveSessionParams(ref url);
        MutableNode node = new MutableNode(CanvasContainer.LastNavigatedPoint._node.Connection, CanvasContainer.LastNavigatedPoint._node.DisplayName, CanvasContainer.LastNavigatedPoint._node.Id, url, CanvasContainer.LastNavigatedPoint._node.CanvAppType);
        NavigationContext navContext = new NavigationContext(node) { NavigationMode = LsapiNavMode.NEW_WINDOW };
        App.Current.NavigationController.Navigate(navContext);
      }
    }

    public override ShellMenu TopMenu
    {
      get
      {
        return _topMenu;
      }
    }

    static private ShellWindow __lastUsedShellWindow;
    static public ShellWindow LastUsedShellWindow
    {
      get
      {
        if(__lastUsedShellWindow != null && !__lastUsedShellWindow.IsClosed)
        {
          return __lastUsedShellWindow;
        }
        else
        {
          try
          {
            App.Current.VerifyAccess();
            if (App.Current != null)
            {
              App.Current.MainWindow.VerifyAccess();
              Window topLevelWindow = App.Current.MainWindow;
              if (topLevelWindow != null && topLevelWindow is ShellWindow)
              {
                Log.Verbose("===> LastUsedShellWindow already closed. Using: ", topLevelWindow);
                return topLevelWindow as ShellWindow;
              }
            }
          }
          catch (Exception)
          {
            return null;
          }
        }

        return null;
      }

      private set
      {
        if(value == null)
        {
          throw new ArgumentNullException("value", "LastUsedShellWindow cannot be reset!");
        }
        Log.Verbose("===> LastUsedShellWindow=", value);
        __lastUsedShellWindow = value;
      }
    }

    protected override void OnContentRendered(EventArgs e)
    {
      //set the first shell window as MainWindow and activated shell window
      if (_isInitialShellWindow)
      {
        App.Current.MainWindow = this;
      }

      _configListener = new ShellWindowConfigListener(this);
      _configListener.Install();

      if (_isInitialShellWindow)
      {
        Activate();
        //show warning message when NWBC is running with debug or verbose mode
        App.WarnAboutTraceLevel();
        AutomationHelper.Register();
      }
      base.OnContentRendered(e);
    }

    void OnRuntimeContentChanged_PopulateUi(object sender, EventArgs e)
    {
      //switch to main thread
      UI.Thread.RunOrBeginRun(new Task((state, taskParam) =>
      {
        InitTabContainer();
        RefreshOpenOverviewPages();
      }));
    }

    void RefreshOpenOverviewPages()
    {
      foreach (TabModel tab in _tabbedContainer.ViewModel.Tabs)
      {
        if (tab.TabType == TabType.ITEM || tab.TabType == TabType.OVERVIEWPAGE)
        {
          //current Tab  will be renavigated if possible
          if (tab == _tabbedContainer.ViewModel.Tabs.CurrentTab)
          {
            if (CanvasContainer != null)
            {
              CanvasContainer.Renavigate();
            }
          }
          else
          {
            tab.TabState = TabState.ReadyToNavigate;
          }
        }
      }
    }

    void InitTabContainer()
    {
      if (_tabbedContainer == null)
      {
        _tabbedContainer = new TabbedContainer(this);
        _canvasGrid.Children.Add(_tabbedContainer);
        _canvasGrid.Visibility = Visibility.Visible;
      }
    }

    void InitTabContainer(NavigationContext navigationContext)
    {
      if (_tabbedContainer == null)
      {
        _tabbedContainer = new TabbedContainer(this, navigationContext);
        _canvasGrid.Children.Add(_tabbedContainer);
        _canvasGrid.Visibility = Visibility.Visible;
      }
    }

    public override ICanvasContainer CanvasContainer
    {
      get
      {
        if (_tabbedContainer != null)
        {
          return _tabbedContainer.GetCanvasContainer();
        }
        return null;
      }
    }

    internal override Grid _documentRoot
    {
      get
      {
        return this.DocumentRoot;
      }
    }

    internal override System.Windows.Media.Geometry GetWindowRegionsGeometry()
    {
      // Remove the regions if the window is maximized.
      if (WindowState == System.Windows.WindowState.Maximized)
      {
        return null;
      }

      // Create a union of a rectangle and a round rect to create the window shape
      Native.RECT r = Native.GetWindowRect(_hwndSource.Handle);
      RectangleGeometry roundRect = new RectangleGeometry();
      roundRect.Rect = new System.Windows.Rect(0, 0, r.Width, r.Height);
      roundRect.RadiusX = UiUtil.ToDevicePixels(2);
      roundRect.RadiusY = UiUtil.ToDevicePixels(2);
      RectangleGeometry rect = new RectangleGeometry();
      rect.Rect = new System.Windows.Rect(0, UiUtil.ToDevicePixels(5), r.Width, r.Height - UiUtil.ToDevicePixels(5));
      return new CombinedGeometry(GeometryCombineMode.Union, roundRect, rect);
    }

    internal override void SetWindowRegions(HwndSource hwndSource, int width, int height, bool maximized)
    {
      using (Footprint ft = new Footprint())
      {
        if (!UiUtil.IsOSVistaOrNewer)
        {
          if (maximized)
          {
            base.SetWindowRegions(hwndSource, width, height, maximized);
          }
          else
          {
            // Create a union of a  round rect and a rectangle to create the shape
            IntPtr roundRectRgn = Native.CreateRoundedRectangleRegion(0, 0, width, height, UiUtil.ToDevicePixels(2), UiUtil.ToDevicePixels(2));
            IntPtr rectRgn = Native.CreateRectangleRegion(0, UiUtil.ToDevicePixels(5), width, height);
            Native.CombineRegion(roundRectRgn, rectRgn, roundRectRgn, Native.RGN.OR);
            Native.DeleteObject(rectRgn);
            Native.SetWindowRegion(hwndSource.Handle, roundRectRgn, 1);
          }
        }
      }
    }

    public static readonly DependencyProperty IsFullScreenModeProperty = DependencyProperty.Register(
           "IsFullScreenMode", typeof(bool), typeof(ShellWindow), new UIPropertyMetadata(false, OnIsFullScreenChanged));

    internal Border LayoutRoot;
    internal Grid DocumentRoot;
    internal RowDefinition rowTopHeader;
    internal RowDefinition rowCanvas;
    internal WindowMoveHelperControl _header;
    internal TextBlock _canvasTypeInfo;
    new internal ShellMenu _topMenu;
    internal ShellWindowButtons _windowButtons;
    internal Grid _canvasGrid;
    internal FullScreenEnabler _fullscreenHeaderEnabler;
    internal Grid _winSizing;
    internal ColumnDefinition edge;
    private bool _contentLoaded;

    private static bool isInitialSet;
    //Margin of _canvasGrid

    private static Thickness _canvasGridMarginOld;

    private CompositionTargetRenderingListener m_renderingListener;
    private System.Windows.WindowState _lastStateBeforeFullScreen;
    private System.Windows.WindowState _lastStateBeforeStrechedMode;
    private ClosingStateType _closingState;
    private ConfigListener _configListener;
    private bool _activateMouseMoveHandler;

    public bool IsStrecthedScreenMode
    {
      get
      {
        return (bool)GetValue(IsStrecthedScreenModeProperty);
      }
      set
      {
        SetValue(IsStrecthedScreenModeProperty, value);
      }
    }

    public bool CanStretch
    {
      get
      {
        System.Drawing.Rectangle workingArea = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea;
        if (System.Windows.Forms.Screen.AllScreens.Length == 1)
        {
          return false;
        }
        else
        {
          foreach (System.Windows.Forms.Screen screen in System.Windows.Forms.Screen.AllScreens)
          {
            if (!screen.Primary)
            {
              if (!screen.WorkingArea.Size.Equals(workingArea.Size))
              {
                return false;
              }
            }
          }
          return true;
        }
      }
    }

    private static void OnIsStretchedScreenModeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      ShellWindow shellWindow = d as ShellWindow;
      if (shellWindow != null)
      {
        if ((bool)e.NewValue)
        {
          if (!shellWindow.IsFullScreenMode)
          {
            shellWindow._lastStateBeforeStrechedMode = shellWindow.WindowState;
          }
          else
          {
            shellWindow._lastStateBeforeStrechedMode = shellWindow._lastStateBeforeFullScreen;
          }
          if (shellWindow.WindowState == System.Windows.WindowState.Maximized || shellWindow.WindowState == System.Windows.WindowState.Minimized)
          {
            shellWindow.WindowState = System.Windows.WindowState.Normal;
          }
          var r = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea;
          foreach (System.Windows.Forms.Screen screen in System.Windows.Forms.Screen.AllScreens)
          {
            if (!screen.Primary)
            {
              r = System.Drawing.Rectangle.Union(screen.WorkingArea, r);
            }
          }
          shellWindow.RestoreBoundsBeforeStretched = shellWindow.RestoreBounds;
          shellWindow.Top = r.Top;
          shellWindow.Left = r.Left;
          shellWindow.Width = r.Width;
          shellWindow.Height = r.Height;
        }
        else
        {
          if (!shellWindow.IsFullScreenMode)
          {
            if (!(shellWindow.WindowState == System.Windows.WindowState.Maximized || shellWindow.WindowState == System.Windows.WindowState.Minimized))
            {
              shellWindow.Top = shellWindow.RestoreBoundsBeforeStretched.Top;
              shellWindow.Left = shellWindow.RestoreBoundsBeforeStretched.Left;
              shellWindow.Width = shellWindow.RestoreBoundsBeforeStretched.Width;
              shellWindow.Height = shellWindow.RestoreBoundsBeforeStretched.Height;
            }
            shellWindow.WindowState = shellWindow._lastStateBeforeStrechedMode;
          }
          else
          {
            shellWindow.Top = shellWindow.RestoreBoundsBeforeStretched.Top;
            shellWindow.Left = shellWindow.RestoreBoundsBeforeStretched.Left;
            shellWindow.Width = shellWindow.RestoreBoundsBeforeStretched.Width;
            shellWindow.Height = shellWindow.RestoreBoundsBeforeStretched.Height;
            shellWindow.WindowState = System.Windows.WindowState.Maximized;
          }
        }
      }
    }

    private Rect RestoreBoundsBeforeStretched { get; set; }

    public bool IsFullScreenMode
    {
      get
      {
        return (bool)GetValue(IsFullScreenModeProperty);
      }
      set
      {
        SetValue(IsFullScreenModeProperty, value);
      }
    }

    private static void OnIsFullScreenChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      ShellWindow shellWindow = d as ShellWindow;
      if (shellWindow != null)
      {
        if ((bool)e.NewValue)
        {
          // Delay Move to FullScreen Mode until you get the rendering event
          // as this way we can see the buttons move.
          UI.Thread.BeginRun(new Task((state, taskParam) =>
          {
            shellWindow._lastStateBeforeFullScreen = shellWindow.WindowState;
            if (!shellWindow.IsStrecthedScreenMode)
            {
              shellWindow.WindowState = System.Windows.WindowState.Maximized;
            }
            shellWindow.rowTopHeader.Height = new GridLength(0);
            _canvasGridMarginOld = shellWindow._canvasGrid.Margin;
            shellWindow._canvasGrid.Margin = new Thickness(0, 3, 0, 0);
            shellWindow._fullscreenHeaderEnabler.Visibility = Visibility.Visible;
            shellWindow.ShowHeadersInFullScreenMode = false;
            shellWindow.m_renderingListener = new CompositionTargetRenderingListener();
            shellWindow.m_renderingListener.Rendering += shellWindow.m_renderingListener_Rendering;
          }), 15, "Delay Move WIndow to FullScreen Mode");
        }
        else
        {
          // exit fullscreen and exit our special usecase which didn't end our fullscreen
          if (!shellWindow.IsStrecthedScreenMode && shellWindow.WindowState == System.Windows.WindowState.Maximized && shellWindow._lastStateBeforeFullScreen != System.Windows.WindowState.Maximized)
          {
            shellWindow.OnMaximizeClicked(shellWindow, null);
          }
          shellWindow.rowTopHeader.Height = new GridLength(1, GridUnitType.Auto);
          if (!shellWindow.ShowHeadersInFullScreenMode)
          {
            shellWindow.ShowHeadersInFullScreenMode = true;
          }
          else
          {
            shellWindow.TabbedContainer.MainAreaGrid.Margin = new Thickness(0, 0, 0, 0);
            System.Windows.Controls.Panel.SetZIndex(shellWindow.TabbedContainer.MainAreaGrid, 5);
            shellWindow.TabbedContainer.MainAreaGrid.Clip = null;
            shellWindow.RevertCanvasCutForFullscreenWithoutShownTabs();
          }

          shellWindow._canvasGrid.Margin = _canvasGridMarginOld;
          shellWindow._fullscreenHeaderEnabler.Visibility = Visibility.Collapsed;

          if (shellWindow.m_renderingListener != null)
            shellWindow.m_renderingListener.Dispose();
        }
      }
    }

    public static readonly DependencyProperty ShowHeadersInFullScreenModeProperty = DependencyProperty.Register(
           "ShowHeadersInFullScreenMode", typeof(bool), typeof(ShellWindow), new UIPropertyMetadata(true, OnShowHeadersChanged));

    public bool ShowHeadersInFullScreenMode
    {
      get
      {
        return (bool)GetValue(ShowHeadersInFullScreenModeProperty);
      }
      set
      {
        SetValue(ShowHeadersInFullScreenModeProperty, value);
      }
    }
    internal void CutCanvas(CanvasContainerBase cc)
    {
      int offset = UiUtil.ToDevicePixels(IsCombinedHeaderOn ? 70 : 103);
      if (cc is MainCanvasContainer)
      {
        double width = _tabbedContainer._canvasItemsContainer.ActualWidth;
        double height = _tabbedContainer._canvasItemsContainer.ActualHeight;
        if (cc.WinHost != null)
        {
          Native.SetWindowRegion(cc.WinHost.Handle, Native.CreateRectangleRegion(0, (int)(offset - cc.WinHost.Margin.Top), (int)width, (int)height), 1);
        }
      }
      else if (cc is PanelCanvasContainer)
      {
        double width = ((IContainSidePanel)_tabbedContainer).GetSidePanelContainer().ActualWidth;
        double height = ((IContainSidePanel)_tabbedContainer).GetSidePanelContainer().ActualHeight;
        if (cc.WinHost != null)
        {
          Native.SetWindowRegion(cc.WinHost.Handle, Native.CreateRectangleRegion(0, (int)(offset - (cc.WinHost.Margin.Top + 40)), (int)width, (int)height), 1);
        }
      }
    }

    internal void RevertCanvasCut(CanvasContainerBase cc)
    {
      if (cc.WinHost != null)
      {
        Native.SetWindowRegion(cc.WinHost.Handle, IntPtr.Zero, 1);
      }
    }

    internal void CutCanvasForFullscreenWithShownTabs()
    {
      ShellWindow shellWindow = this;
      var tabbedVM = shellWindow.TabbedContainer.ViewModel;
      foreach (TabModel tab in tabbedVM.Tabs)
      {
        MainCanvasContainer cc = tab.FetchCanvasContainer();
        if (cc != null)
        {
          CutCanvas(cc);
        }
      }


      SidePanelViewModel sidePanelViewModel = ((IContainSidePanel)shellWindow.TabbedContainer).GetSidePanelViewModel();
      foreach (object tabObj in sidePanelViewModel.SidePanelModels)
      {
        SidePanelModel model = tabObj as SidePanelModel;
        if (model != null && model.IsVisible)
        {
          try
          {
            PanelCanvasContainer cc = model.FetchPanelCanvasContainer();
            if (cc != null)
            {
              CutCanvas(cc);
            }
          }
          catch (Exception)
          {
            // Ignore placeholder tab container (CE/PP module)
          }
        }
      }
    }

    internal void RevertCanvasCutForFullscreenWithoutShownTabs()
    {
      ShellWindow shellWindow = this;
      var tabbedVM = shellWindow.TabbedContainer.ViewModel;


      foreach (TabModel tab in tabbedVM.Tabs)
      {
        MainCanvasContainer cc = tab.FetchCanvasContainer();
        if (cc != null)
        {
          RevertCanvasCut(cc);
        }
      }


      SidePanelViewModel sidePanelViewModel = ((IContainSidePanel)shellWindow.TabbedContainer).GetSidePanelViewModel();
      foreach (object tabObj in sidePanelViewModel.SidePanelModels)
      {
        SidePanelModel model = tabObj as SidePanelModel;
        if (model != null && model.IsVisible)
        {
          try
          {
            PanelCanvasContainer cc = model.FetchPanelCanvasContainer();
            if (cc != null)
            {
              RevertCanvasCut(cc);
            }
          }
          catch (Exception)
          {
            // Ignore placeholder tab container (CE/PP module)
          }
        }
      }
    }

    private static void OnShowHeadersChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      ShellWindow shellWindow = d as ShellWindow;
      if (shellWindow != null)
      {
        int offset = UiUtil.ToDevicePixels(shellWindow.IsCombinedHeaderOn ? 67 : 103);
        if ((shellWindow.WindowState == System.Windows.WindowState.Maximized && shellWindow.IsFullScreenMode)
        || (shellWindow.IsStrecthedScreenMode && shellWindow.IsFullScreenMode))
        {
          if ((bool)e.NewValue) //Show Headers
          {
            shellWindow._canvasGrid.Margin = new Thickness(0, 0, 0, 0);
            shellWindow.rowTopHeader.Height = new GridLength(1, GridUnitType.Auto);
            shellWindow._fullscreenHeaderEnabler.Visibility = Visibility.Collapsed;

            // Move the complete content area down so that the clip on the canvas is not visible
            shellWindow.TabbedContainer.MainAreaGrid.Margin = new Thickness(0, -offset,
              0, 0);
            System.Windows.Controls.Panel.SetZIndex(shellWindow.TabbedContainer.MainAreaGrid, 1);

            // Remark: There is a bug in .NET: When root canvas has only a clip and no margin or width set then actual width and
            //         height are always zero. As it's a little bit angerly to set margin or width with every canvas that's the reason why
            //         clips here have to be retangles and not complete canvas containers
            var rect1 = new RectangleGeometry(new Rect(0, offset,
              shellWindow.TabbedContainer.MainAreaGrid.ActualWidth, shellWindow.TabbedContainer.MainAreaGrid.ActualHeight));
            var rect2 = new RectangleGeometry(new Rect(shellWindow.TabbedContainer.MainAreaGrid.ActualWidth - 500, 0, 500, 30));
            var pg = Geometry.Combine(rect1, rect2, GeometryCombineMode.Union, Transform.Identity);
            shellWindow.TabbedContainer.MainAreaGrid.Clip = pg;

            if (((IContainSidePanel)shellWindow.TabbedContainer).SidePanelState == SidePanelVisualState.Loaded)
            {
              SidepanelContainer sidePanelContainer = ((IContainSidePanel)shellWindow.TabbedContainer).GetSidePanelContainer();
              sidePanelContainer.Clip = new RectangleGeometry(new Rect(0, offset, sidePanelContainer.ActualWidth,
                  sidePanelContainer.ActualHeight - offset));
            }

            StackedCanvasContainer canvasItemContainer = shellWindow.TabbedContainer._canvasItemsContainer;
            canvasItemContainer.Clip = new RectangleGeometry(new Rect(0, offset, canvasItemContainer.ActualWidth,
                canvasItemContainer.ActualHeight - offset));

            shellWindow.CutCanvasForFullscreenWithShownTabs();
          }
          else //Hide Headers
          {
            shellWindow.rowTopHeader.Height = new GridLength(0);
            shellWindow._canvasGrid.Margin = new Thickness(0, 3, 0, 0);
            shellWindow._fullscreenHeaderEnabler.Visibility = Visibility.Visible;


            shellWindow.TabbedContainer.MainAreaGrid.Margin = new Thickness(0, 0, 0, 0);
            System.Windows.Controls.Panel.SetZIndex(shellWindow.TabbedContainer.MainAreaGrid, 5);
            shellWindow.TabbedContainer.MainAreaGrid.Clip = null;

            SidepanelContainer sidePanelContainer = ((IContainSidePanel)shellWindow.TabbedContainer).GetSidePanelContainer();
            sidePanelContainer.Clip = null;

            StackedCanvasContainer canvasItemContainer = shellWindow.TabbedContainer._canvasItemsContainer;
            canvasItemContainer.Clip = null;

            shellWindow.RevertCanvasCutForFullscreenWithoutShownTabs();
          }
        }
      }
    }

    private void OnFullscreenHeaderEnablerMouseOverChanged(object sender, DependencyPropertyChangedEventArgs e)
    {
      UIElement fseHeader = (sender as UIElement);
      if (fseHeader.IsMouseDirectlyOver)
      {
        ShowHeadersInFullScreenMode = true;

        // We have to layout the healer after rendering the new shell buttons because otherwise switching between fullscreen and restore will be flacky.
        m_renderingListener.StartListening();
      }
    }

    private void m_renderingListener_Rendering(object sender, EventArgs e)
    {
      Point mp = UiUtil.GetMousePosition(this);
      double fullscreenMenuOnlyHeight = UiUtil.ToDevicePixels(IsCombinedHeaderOn ? 70 : 105);
      if (mp.Y > fullscreenMenuOnlyHeight)
      {
        if ((WindowState == System.Windows.WindowState.Maximized && IsFullScreenMode)
          || (IsStrecthedScreenMode && IsFullScreenMode))
        {
          if (ShowHeadersInFullScreenMode)
          {
            _activateMouseMoveHandler = false;
            ShowHeadersInFullScreenMode = false;
            m_renderingListener.StopListening();
          }
        }
      }
    }

    public static readonly DependencyProperty IsCombinedHeaderOnProperty = DependencyProperty.Register(
     "IsCombinedHeaderOn", typeof(bool), typeof(ShellWindow), new UIPropertyMetadata(true, OnIsCombinedHeaderOnChanged));

    public bool IsCombinedHeaderOn
    {
      get
      {
        return (bool)GetValue(IsCombinedHeaderOnProperty);
      }
      set
      {
        SetValue(IsCombinedHeaderOnProperty, value);
      }
    }

    private static void OnIsCombinedHeaderOnChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
    }

    private int _count = __nextFreeCount++;
    private static int __nextFreeCount = 1;

    private ArrayList _terminatorCanvasList = new ArrayList();

    private enum ClosingStateType
    {
      None = 0,
      WaitingForAsyncTabsToBeClosed,
    };

    protected override CanvasWindow[] WindowsToClose()
    {
      List<CanvasWindow> win = new List<CanvasWindow>();

      if (__openShellWindows.Count > 1)
      {
        return win.ToArray();
      }

      win.AddRange(PopupWindow.OPEN_PopupWindows.ToArray());
      win.Add(this);

      return win.ToArray();
    }

    #region IContainSidePanel

    void IContainSidePanel.ExpandSidePanel(bool reload)
    {
      if (null != _tabbedContainer)
      {
        ((IContainSidePanel)_tabbedContainer).ExpandSidePanel(reload);
      }
    }

    void IContainSidePanel.CollapseSidePanel()
    {
      if (null != _tabbedContainer)
      {
        ((IContainSidePanel)_tabbedContainer).CollapseSidePanel();
      }
    }

    void IContainSidePanel.LoadSidePanel()
    {
      if (null != _tabbedContainer)
      {
        ((IContainSidePanel)_tabbedContainer).LoadSidePanel();
      }
    }

    void IContainSidePanel.CloseSidePanel()
    {
      if (null != _tabbedContainer)
      {
        ((IContainSidePanel)_tabbedContainer).CloseSidePanel();
      }
    }

    SidePanelVisualState IContainSidePanel.SidePanelState
    {
      get
      {
        if (null != _tabbedContainer)
        {
          return ((IContainSidePanel)_tabbedContainer).SidePanelState;
        }
        return SidePanelVisualState.Closed;
      }
      set
      {
        if (null != _tabbedContainer)
        {
          ((IContainSidePanel)_tabbedContainer).SidePanelState = value;
        }
      }
    }

    SidePanelViewModel IContainSidePanel.GetSidePanelViewModel()
    {
      if (null != _tabbedContainer)
      {
        return ((IContainSidePanel)_tabbedContainer).GetSidePanelViewModel();
      }
      return null;
    }

    SidepanelContainer IContainSidePanel.GetSidePanelContainer()
    {
      if (null != _tabbedContainer)
      {
        return ((IContainSidePanel)_tabbedContainer).GetSidePanelContainer();
      }
      return null;
    }

    event SidePanelWidthChangedHandler IContainSidePanel.SidePanelWidthChanged
    {
      add
      {
        if (null != _tabbedContainer)
        {
          ((IContainSidePanel)_tabbedContainer).SidePanelWidthChanged += value;
        }
      }
      remove
      {
        if (null != _tabbedContainer)
        {
          ((IContainSidePanel)_tabbedContainer).SidePanelWidthChanged -= value;
        }
      }
    }

    #endregion

    /// <summary>
    /// Closes the shell window with specified handle if such a window is open.
    /// Ignored if specified shell window is not open.
    /// </summary>
    /// <param name="wndHandle">HWND of shell window to be closed.</param>
    public static void CloseWindowWithHandle(IntPtr wndHandle)
    {
      foreach( ShellWindow shellWindow in __openShellWindows.ToArray() )
      {
        if( shellWindow.HWND == wndHandle )
        {
          shellWindow.Close();
        }
      }
    }

    /// <summary>
    /// Brings the shell window with specified HWND to foreground if such a
    /// window is opened. Ignored if specified window is not open.
    /// </summary>
    /// <param name="wndHandle">HWND of shell window to be activated.</param>
    public static void ActivateWindowWithHandle(IntPtr wndHandle)
    {
      foreach( ShellWindow shellWindow in __openShellWindows )
      {
        if( shellWindow.HWND == wndHandle )
        {
          shellWindow.ActivateWindow();
          LastUsedShellWindow = shellWindow;
        }
      }
    }

    [System.Diagnostics.DebuggerNonUserCode()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
    public void InitializeComponent()
    {
      if (_contentLoaded)
      {
        return;
      }
      _contentLoaded = true;
      System.Uri resourceLocater = new System.Uri("/NwbcCore;component/ui/windows/shellwindow.xaml", System.UriKind.Relative);

      System.Windows.Application.LoadComponent(this, resourceLocater);
    }

    [System.Diagnostics.DebuggerNonUserCode()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
    internal System.Delegate _CreateDelegate(System.Type delegateType, string handler)
    {
      return System.Delegate.CreateDelegate(delegateType, this, handler);
    }

    [System.Diagnostics.DebuggerNonUserCode()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
    void System.Windows.Markup.IComponentConnector.Connect(int connectionId, object target)
    {
      switch (connectionId)
      {
        case 1:
          this.LayoutRoot = ((System.Windows.Controls.Border)(target));
          return;
        case 2:
          this.DocumentRoot = ((System.Windows.Controls.Grid)(target));
          return;
        case 3:
          this.rowTopHeader = ((System.Windows.Controls.RowDefinition)(target));
          return;
        case 4:
          this.rowCanvas = ((System.Windows.Controls.RowDefinition)(target));
          return;
        case 5:
          this._header = ((dramevel.nw.nwbc.core.implementation.ui.controls.WindowMoveHelperControl)(target));
          return;
        case 6:
          this._canvasTypeInfo = ((System.Windows.Controls.TextBlock)(target));
          return;
        case 7:
          this._topMenu = ((dramevel.nw.nwbc.core.implementation.ui.controls.ShellMenu)(target));
          return;
        case 8:
          this._windowButtons = ((dramevel.nw.nwbc.core.implementation.ui.controls.ShellWindowButtons)(target));
          return;
        case 9:
          this._canvasGrid = ((System.Windows.Controls.Grid)(target));
          return;
        case 10:
          this._fullscreenHeaderEnabler = ((dramevel.nw.nwbc.core.implementation.ui.controls.FullScreenEnabler)(target));
          this._fullscreenHeaderEnabler.IsMouseDirectlyOverChanged += new System.Windows.DependencyPropertyChangedEventHandler(this.OnFullscreenHeaderEnablerMouseOverChanged);
          return;
        case 11:
          this._winSizing = ((System.Windows.Controls.Grid)(target));
          return;
        case 12:
          this.edge = ((System.Windows.Controls.ColumnDefinition)(target));
          return;
        case 13:
          ((System.Windows.Shapes.Rectangle)(target)).MouseDown += new System.Windows.Input.MouseButtonEventHandler(this.OnSizeNorth);
          return;
        case 14:
          ((System.Windows.Shapes.Rectangle)(target)).MouseDown += new System.Windows.Input.MouseButtonEventHandler(this.OnSizeSouth);
          return;
        case 15:
          ((System.Windows.Shapes.Rectangle)(target)).MouseDown += new System.Windows.Input.MouseButtonEventHandler(this.OnSizeWest);
          return;
        case 16:
          ((System.Windows.Shapes.Rectangle)(target)).MouseDown += new System.Windows.Input.MouseButtonEventHandler(this.OnSizeEast);
          return;
        case 17:
          ((System.Windows.Shapes.Rectangle)(target)).MouseDown += new System.Windows.Input.MouseButtonEventHandler(this.OnSizeNorthWest);
          return;
        case 18:
          ((System.Windows.Shapes.Rectangle)(target)).MouseDown += new System.Windows.Input.MouseButtonEventHandler(this.OnSizeNorthEast);
          return;
        case 19:
          ((System.Windows.Shapes.Rectangle)(target)).MouseDown += new System.Windows.Input.MouseButtonEventHandler(this.OnSizeSouthWest);
          return;
        case 20:
          ((System.Windows.Shapes.Rectangle)(target)).MouseDown += new System.Windows.Input.MouseButtonEventHandler(this.OnSizeSouthEast);
          return;
      }
      this._contentLoaded = true;
    }

    /// <summary>Set while the window shows the compact header style (this version's header has one style: off).</summary>
    internal bool IsCompactStyleHeaderOn { get; set; }

    /// <summary>
    /// Creates a shell window with its tab container and optionally shows it.
    /// </summary>
    internal static ShellWindow Create(bool show)
    {
      ShellWindow window = new ShellWindow();
      window.InitTabContainer();
      if (show)
      {
        window.Show();
      }
      return window;
    }

    /// <summary>
    /// Creates a shell window, optionally with its tab container, and optionally shows it.
    /// </summary>
    internal static ShellWindow Create(bool show, bool initTabContainer)
    {
      ShellWindow window = new ShellWindow();
      if (initTabContainer)
      {
        window.InitTabContainer();
      }
      if (show)
      {
        window.Show();
      }
      return window;
    }

    /// <summary>
    /// Creates and shows a shell window whose tab container starts with the given navigation.
    /// </summary>
    internal static ShellWindow Create(NavigationContext navigationContext)
    {
      ShellWindow window = new ShellWindow();
      window.InitTabContainer(navigationContext);
      window.Show();
      return window;
    }
  }
}
