/*
 * Hosts a Joule canvas container in its own window for a Fiori Launchpad tab. Open windows are
 * tracked in a static map from JouleModel to window. OpenOrShowForTab is the entry point: it
 * hides, restores or unhides the tab's existing window, or calls Create, which builds model, view
 * model and window, registers them, records the tab's main canvas session, shows the window and
 * then runs Load. Show triggers OnSourceInitialized, which finds the container in the content
 * template before Load and CanvasContainer use it. The close button only hides the window. The
 * real Closed event unregisters the window and clears its model.
 */
using dramevel.nw.nwbc.browser.external;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.Sidepanel;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.core.implementation.ui.controls;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.runtime;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.win32;

using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

using dramevel.nw.nwbc.model.api.windowexternal;
using SettingsNS = dramevel.nw.nwbc.settings;
using UI = dramevel.nw.nwbc.uiutil.api.UI;
using TaskState = dramevel.nw.nwbc.uiutil.api.TaskState;

namespace dramevel.nw.nwbc.core.implementation.Joule
{
  public partial class JouleWindow : CanvasWindow, IPanelCanvasContainerHost
  {
    /// <summary>
    /// Win32 message for a double-click in the non-client area, such as the caption bar.
    /// </summary>
    private const int WM_NCLBUTTONDBLCLK = 0x00A3;

    /// <summary>
    /// First title ever passed to SetTitle that IsSet accepts, kept untrimmed; used in place of
    /// later titles that IsSet rejects.
    /// </summary>
    private string _intitialTitle = "";

    // Contains only the JouleWindows that are not already closed.
    private static Dictionary<JouleModel, JouleWindow> _jouleWindows = new Dictionary<JouleModel, JouleWindow>();
    /// <summary>
    /// Found inside the content template by OnSourceInitialized; null until then, and also if the
    /// lookup fails.
    /// </summary>
    private JouleCanvasContainer _jouleCanvasContainer;
    private Grid _contentArea;
    private JouleViewModel _jouleViewModel;
    /// <summary>
    /// Session info of the tab's main canvas at creation time; matched by
    /// GetOpenJouleWindowForMainCanvasSession.
    /// </summary>
    private ISessionInfo _mainCanvasSessionInfo;
    private ContentControl _content;


    protected JouleWindow()
    {
      InitializeComponent();

      Loaded += delegate (object s, RoutedEventArgs e)
      {
        // Resizing is enabled only once the window has loaded.
        ResizeMode = ResizeMode.CanResize;
      };
    }

    private JouleWindow(JouleViewModel jouleViewModel)
        : this()
    {
      InitializeComponent();

      _jouleViewModel = jouleViewModel;

      _jouleViewModel.ActivateCommands();

      // The view model itself is the content, so the window renders it through the DataTemplate
      // keyed by its type, which OnSourceInitialized searches for the container.
      Content = _jouleViewModel;

      // Key under which OnCloseClicked stores the window settings.
      PersistenceIdentifier = "JouleWindow";

      WeakEventManager<Translation, EventArgs>.AddHandler(null, nameof(Translation.Refilled2), TranslateTexts);
    }


    /// <summary>
    /// Example: a first call with "Chat " stores "Chat " as the initial title and shows "Chat". A
    /// later call with a title IsSet rejects falls back to "Chat " and again shows "Chat".
    /// </summary>
    public void SetTitle(string title)
    {
      using (new Footprint(null, "title=", title))
      {
        if (false == title.IsSet() && _intitialTitle.IsSet())
        {
          title = _intitialTitle;
        }
        else if (title.IsSet() && false == _intitialTitle.IsSet())
        {
          _intitialTitle = title;
        }

        title = title.Trim();

        Title = title;
      }
    }
    private void TranslateTexts(object sender, EventArgs e)
    {
      using (new Footprint())
      {
        UI.Thread.RunOrBeginRun((TaskState a, object[] b) =>
        {
        });
      }
    }

    /// <summary>
    /// The window is registered in _jouleWindows right after construction, so GetJouleWindow finds
    /// it while it is shown and loading. Dictionary.Add throws if the same model key is already
    /// present.
    /// </summary>
    internal static async Task<JouleWindow> Create(Node jouleNode, TabModel tabModel)
    {
      JouleModel model = new JouleModel(jouleNode);
      var jouleViewModel = new JouleViewModel(model);
      var jouleWindow = new JouleWindow(jouleViewModel);
      _jouleWindows.Add(model, jouleWindow);
      // The canvas container is read on the UI thread; from any other thread the read is
      // marshalled synchronously through the window's dispatcher.
      if (UI.Thread.IsSameThread())
      {
        jouleWindow._mainCanvasSessionInfo = tabModel.FetchCanvasContainer().SessionInfo;
      }
      else
      {
        jouleWindow.Dispatcher.Invoke(delegate
        {
          jouleWindow._mainCanvasSessionInfo = tabModel.FetchCanvasContainer().SessionInfo;
        });
      }
      // Owning the window by the last used shell window keeps it above that window, and it
      // minimizes with it.
      jouleWindow.Owner = ShellWindow.LastUsedShellWindow;
      jouleWindow.Show();
      // The handler is attached after Show, so it only sees a close that happens after the window
      // is displayed.
      jouleWindow.Closed += new EventHandler(JouleWindow_Closed);

      await jouleWindow.Load();
      return jouleWindow;
    }

    /// <summary>
    /// Returns null for a null model or for a model whose window has closed and been unregistered.
    /// </summary>
    public static JouleWindow GetJouleWindow(JouleModel jouleModel)
    {
      if (jouleModel == null)
      {
        return null;
      }

      if(_jouleWindows.ContainsKey(jouleModel))
      {
        return _jouleWindows[jouleModel];
      }

      return null;
    }

    #region  [Show()/Hide() additions]
    /// <summary>Set when the user closes the window manually via the x button</summary>
    public bool ClosedByUser { get; set; }

    /// <summary>
    /// Acts as a toggle per tab, and does nothing unless Joule bootstrap info is available and the
    /// tab shows a Fiori Launchpad. A registered window that is visible in normal state is hidden;
    /// a maximized or minimized one is set back to normal. A registered but hidden one is unhidden
    /// with ClosedByUser cleared. In every other case a new window is created. For example, two
    /// calls on a visible normal window first hide it and then unhide it.
    /// </summary>
    internal static async Task OpenOrShowForTab(TabModel tabModel)
    {
      if (!RuntimeServices.Joule.IsJouleBootstrapInfoAvailable)
      {
        return;
      }

      if (tabModel != null && tabModel.CurrentCanvasAppType == CanvasAppType.FioriLaunchpad)
      {
        var jouleModel = tabModel.JouleModel;
        bool createNewWindow = false;
   
        if (jouleModel != null) // First check, if window is attached somewhere
        {
          var jouleWindow = GetJouleWindow(jouleModel);
          if (jouleWindow != null && jouleWindow.IsVisible)  // Second case: When attached and visible
          {
            switch (jouleWindow.WindowState)
            {
              case WindowState.Normal:
                jouleWindow.HideWindow();
                break;
              case WindowState.Maximized:
              case WindowState.Minimized:
                jouleWindow.WindowState = WindowState.Normal;
                break;
            }
          }
          else if (jouleWindow != null && jouleWindow.Visibility != Visibility.Visible) // Third case: When attached but not visible
          {
            jouleWindow.ClosedByUser = false;
            jouleWindow.UnhideWindow();
          }
          else
          {
            createNewWindow = true;
          }
        }
        else
        {
          createNewWindow = true;
        }

        if(createNewWindow)
        { 
          // Without a session connection no window is created.
          Connection connection = tabModel.Session?.Connection;
          if (connection == null)
          {
            return;
          }

          string jouleUri = RuntimeServices.Joule.WebClientBridgeUrl;
          // Builds the node that Load later navigates to, pointing at the web client bridge URL
          // with the Joule container app type.
          var _jouleNode = new MutableNode(connection, "Joule", "joule", jouleUri, CanvasAppType.JouleCanvasContainer);

          var tempWindow = await Create(_jouleNode, tabModel);
          // Storing the model on the tab lets the next call find this window through
          // GetJouleWindow.
          tabModel.JouleModel = tempWindow.JouleViewModel.Model;
        }
      }
    }
    
    /// <summary>
    /// The model is read first, because it is then cleared on the view model before the cached
    /// container and the map entry are removed by that model key. Afterwards GetJouleWindow returns
    /// null for it.
    /// </summary>
    private static void JouleWindow_Closed(object sender, EventArgs e)
    {
      JouleModel model = (sender as JouleWindow).JouleViewModel.Model;

      (sender as JouleWindow).JouleViewModel.Model = null;
      JouleModel.RemoveCachedJouleCanvasContainer(model);
      _jouleWindows.Remove(model);
      (sender as JouleWindow).Closed -= new EventHandler(JouleWindow_Closed);
    }

    /// <summary>
    /// ApplyTemplate forces the template to exist so its named parts can be looked up here. The
    /// content area becomes _documentRoot. The container is searched inside the data template
    /// applied to the ContentPresenter, which is the first visual child of the content control. Any
    /// part not found leaves its field null.
    /// </summary>
    protected override void OnSourceInitialized(EventArgs e)
    {
      base.OnSourceInitialized(e);

      ApplyTemplate();

      if (Template != null)
      {
        _contentArea = Template.FindName("___contentArea", this) as Grid;
        _content = Template.FindName("_content", this) as ContentControl;

        DataTemplateKey dataTemplateKey = new DataTemplateKey(Content.GetType());
        // FindResource throws if no resource is registered under that key.
        DataTemplate dataTemplate = FindResource(dataTemplateKey) as DataTemplate;
        ContentPresenter child = VisualTreeHelper.GetChild(_content, 0) as ContentPresenter;
        if (dataTemplate != null && child != null)
        {
          _jouleCanvasContainer = dataTemplate.FindName("_jouleCanvasContainer", child) as JouleCanvasContainer;
        }
        _screenReaderText = Template.FindName("_screenReaderText", this) as TextBlock;
      }
    }

    /// <summary>
    /// This is needed to make the xcancel-button functional
    /// </summary>
    internal override void OnCloseClicked(object sender, RoutedEventArgs e)
    {
      _isClosing = true;
      ClosedByUser = true;

      using (new Footprint())
      {
        if (IsVisible)
        {
          if (null != PersistenceIdentifier)
          {
            App.SETTINGS.StoreWindowSettings(this, PersistenceIdentifier);
          }
          HideWindow();
        }
      }
    }

    #endregion  [Show()/Hide() additions]

    /// <summary>
    /// A caption double-click over an EditableCaptionTitle that allows mouse editing puts that
    /// title into edit mode and marks the message handled, so default caption double-click handling
    /// does not run. Every other message goes to the base hook.
    /// </summary>
    protected override IntPtr HwndSourceHook(
      IntPtr hWnd,
      int msg,
      IntPtr wParam,
      IntPtr lParam,
      ref bool handled)
    {
      if (msg == WM_NCLBUTTONDBLCLK)
      {
        // lParam of this message carries screen coordinates, which are converted to window
        // coordinates for hit testing.
        var screenPoint = new Point(Native.GetXLParam(lParam.ToInt64()), Native.GetYLParam(lParam.ToInt64()));

        Point clientPointInPixels = PointFromScreen(screenPoint);

        HitTestResult hitTestResult = VisualTreeHelper.HitTest(this, clientPointInPixels);
        if (hitTestResult?.VisualHit != null)
        {
          EditableCaptionTitle editableCaptionTitle = UiUtil.AncestorOrSelf<EditableCaptionTitle>(hitTestResult.VisualHit);
          if (editableCaptionTitle != null && editableCaptionTitle.EditableByMouseClick)
          {
            editableCaptionTitle.IsInEditMode = true;

            handled = true;

            return IntPtr.Zero;
          }
        }
      }

      return base.HwndSourceHook(hWnd, msg, wParam, lParam, ref handled);
    }

    internal override void JustClose(bool dirtyAlreadyConfirmed)
    {
      using (new Footprint(new object[] { null, "[", GetType().Name, ": ", _titleCopy, "]" }))
      {
        // Guards against a second close. _isClosed is set before the dispose, so a concurrent call
        // returns early.
        if (_isClosed)
        {
          return;
        }
        // Kept for the close that runs later, so the dirty confirmation is not asked again.
        _dirtyAlreadyConfirmed = dirtyAlreadyConfirmed;

        _isClosed = true;
        // Close is queued on the UI thread only when AsyncDispose returns true. Exceptions thrown
        // by Close are logged as warnings instead of being propagated.
        if (CanvasContainer.Canvas.AsyncDispose())
        {
          UI.Thread.BeginRun(delegate (TaskState a, object[] b)
          {
            try
            {
              Close();
            }
            catch (Exception ex)
            {
              Log.Warn(ex.Message);
            }
          }, 0 /* delay - better do not delay*/, "Delay window close");
        }
      }
    }

    /// <summary>
    /// The content-area grid from the template; null before OnSourceInitialized.
    /// </summary>
    internal override Grid _documentRoot
    {
      get { return _contentArea; }
    }

    public override ICanvasContainer CanvasContainer
    {
      get { return _jouleCanvasContainer; }
    }


    private void _content_OnLoaded(object sender, RoutedEventArgs e)
    {
      // Replaces the template lookup with the ContentControl that raised Loaded.
      _content = sender as ContentControl;
    }

    #region //       IPanelCanvasContainerHost implementation

    internal JouleCanvasContainer JouleContainer
    {
      get
      {
        return _jouleCanvasContainer;
      }
    }

   
    public ContentControl ContentControl
    {
      get
      {
        return _content;
      }
    }

    private void OnToggleNavigationPanelClicked(object sender, RoutedEventArgs e)
    {
    }

    public JouleViewModel JouleViewModel
    {
      get
      {
        return _jouleViewModel;
      }
    }
    #endregion //       IPanelCanvasContainerHost implementation

    /// <summary>
    /// Get the JouleWindow for the provided SessionId, if there is one.
    /// </summary>
    /// <param name="sessionId">The **main** sessionId</param>
    /// <returns>The JouleWindow showing the conversation for the given main canvas SessionId,
    /// null if there is none</returns>
    public static JouleWindow GetOpenJouleWindowForMainCanvasSession(SessionId sessionId)
    {
      // Linear scan that returns the first match. Windows without session info or session are
      // skipped, because the null-conditional comparison then is not true.
      foreach (var window in _jouleWindows.Values)
      {
        if (window.MainCanvasSessionInfo?.Session?.Id.Equals(sessionId) == true)
        {
          return window;
        }
      }

      return null;
    }
    public ISessionInfo MainCanvasSessionInfo
    {
      get
      {
        return _mainCanvasSessionInfo;
      }
    }

    /// <summary>
    /// Needs _jouleCanvasContainer, which OnSourceInitialized sets during the Show call in Create.
    /// Navigation runs synchronously on the application dispatcher. A null result from
    /// AsyncNavigate marks the model Invalid. After the dispatcher call returns, the state is set
    /// to Fetching.
    /// </summary>
    private async Task Load()
    {
      JouleModel jouleModel = _jouleViewModel.Model;
      jouleModel.State = ModelState.Valid;

      Application.Current.Dispatcher.Invoke(() =>
      {
        Node jouleNode = jouleModel.JouleNode;
        // The host is assigned before navigating, so the container already refers to this window
        // when navigation starts.
        _jouleCanvasContainer.Host = this;
        if (null == _jouleCanvasContainer.AsyncNavigate(jouleNode))
        {// navigate failed
          jouleModel.State = ModelState.Invalid;
          return;
        }

        jouleModel.State = ModelState.Valid;
      });

      jouleModel.State = ModelState.Fetching;

    }
  }
}
