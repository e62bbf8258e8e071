using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.win32;
using Task = dramevel.nw.nwbc.uiutil.api.Task;

namespace dramevel.nw.nwbc.core.implementation.ui.controls {
  /// <summary>
  /// Interaction logic for ShellWindowButtons.xaml
  /// </summary>
  public partial class ShellWindowButtons : UserControl, INonClientArea, INotifyPropertyChanged {

    private string SH_WINDOW_CLOSE;
    public string ShWindowClose {
      get { return SH_WINDOW_CLOSE; }
      set { SH_WINDOW_CLOSE = value; SendPropertyChanged("ShWindowClose"); }
    }

    private string SH_WINDOW_RESTORE;
    public string ShWindowRestore {
      get { return SH_WINDOW_RESTORE; }
      set { SH_WINDOW_RESTORE = value; SendPropertyChanged("ShWindowRestore"); }
    }

    private string SH_WINDOW_MINIMIZE;
    public string ShWindowMinimize {
      get { return SH_WINDOW_MINIMIZE; }
      set { SH_WINDOW_MINIMIZE = value; SendPropertyChanged("ShWindowMinimize"); }
    }

    private string SH_WINDOW_MAXIMIZE;
    public string ShWindowMaximize {
      get { return SH_WINDOW_MAXIMIZE; }
      set { SH_WINDOW_MAXIMIZE = value; SendPropertyChanged("ShWindowMaximize"); }
    }

    /// <summary>
    /// Translates the texts.
    /// </summary>
    internal void TranslateTexts() {
      using (new Footprint()) {
        // The setters raise PropertyChanged for bound labels, so all four texts are set through
        // UI.Thread, whichever thread raised Refilled.
        UI.Thread.RunOrBeginRun((a, b)  => {
          ShWindowClose = Translation.Get(NwbcTextID.SH_WINDOW_CLOSE);
          ShWindowRestore = Translation.Get(NwbcTextID.SH_WINDOW_RESTORE);
          ShWindowMinimize = Translation.Get(NwbcTextID.SH_WINDOW_MINIMIZE);
          ShWindowMaximize = Translation.Get(NwbcTextID.SH_WINDOW_MAXIMIZE);
        });
      }
    }

    /// <summary>
    /// Constructor of class ShellWindowButtons
    /// </summary>
    public ShellWindowButtons() {
      InitializeComponent();

      // Restore toggles like maximize does.
      _imMin.Click += OnMinimizeClicked;
      _imMax.Click += OnMaximizeClicked;
      _imRestore.Click += OnMaximizeClicked;
      _imClose.Click += OnCloseClicked;

      // Fills the texts once now; the Refilled subscription below refreshes them after
      // translations are reloaded.
      TranslateTexts();

      Translation.Refilled += TranslateTexts;

      // Unhooking on Closing ties the Refilled subscription to the window's lifetime. The parent
      // CanvasWindow is looked up once the control has been loaded into the window's tree.
      Loaded += (s, e) => {
        CanvasWindow parent = CoreUiUtil.GetParentWindow(this);
        if (parent != null) {
          parent.Closing += (a, b) => {
            Translation.Refilled -= TranslateTexts;
          };
        }
      };
    }

    /// <summary>
    /// Handle the maximize button click.
    /// </summary>
    private void OnMaximizeClicked(object sender, RoutedEventArgs e) {
      // The control must sit inside a CanvasWindow; the lookup result is used without a null
      // check.
      CanvasWindow window = CoreUiUtil.GetParentWindow(this);
      window.OnMaximizeClicked(null,null);
    }

    /// <summary>
    /// Handle the minimize button click.
    /// </summary>
    private void OnMinimizeClicked(object sender, RoutedEventArgs e) {
      CanvasWindow window = CoreUiUtil.GetParentWindow(this);
      window.OnMinimizeClicked(null,null);
    }

    /// <summary>
    /// Handle the close button click.
    /// </summary>
    private void OnCloseClicked(object sender, RoutedEventArgs e) {
      CanvasWindow window = CoreUiUtil.GetParentWindow(this);
      window.OnCloseClicked(null,null);
    }

    /// <summary>
    /// Hit test to see if we might need to handle it ourself.
    /// </summary>
    /// <param name="point">The point to test</param>
    public Native.HT HitTest(Point point) {
      // Reporting the whole control as client area lets the buttons take mouse input themselves
      // instead of acting as part of the window frame.
      return Native.HT.CLIENT;
    }

    public event PropertyChangedEventHandler PropertyChanged;
    protected void SendPropertyChanged(string propName) {
      if (PropertyChanged != null) {
        PropertyChanged(this, new PropertyChangedEventArgs(propName));
      }
    }
  }

}
