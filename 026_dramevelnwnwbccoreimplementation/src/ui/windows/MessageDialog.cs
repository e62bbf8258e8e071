/*
 * Shows a modal message box with a caller-chosen set of named buttons and returns the name of the
 * button that closed it, optionally remembering that answer. Callers fill a Form and call Show,
 * which runs on the UI thread. Show first clears a remembered answer whose expiry has passed. It
 * then returns a still-valid remembered answer without showing anything. Otherwise it builds a
 * PopupWindow holding a MessageDialogCanvas, shows it and, if the user ticked the remember
 * checkbox, stores the answer. Remembered answers live in one static store shared by all dialogs,
 * either in process memory or in App.SETTINGS.
 */
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.core.implementation.ui;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.httpruntime.util;
using dramevel.nw.nwbc.model;
using System.Windows;
using System.ComponentModel;
using System.Windows.Controls;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.logging;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.win32;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Automation;

namespace dramevel.nw.nwbc.core.implementation.ui.windows {

  /// <summary>
  /// Any message display request should be shown using this class.
  /// </summary>
  public class MessageDialog {
    /// <summary>
    /// Stores "remember my choice" data, either in the settings or in a member variable.
    /// </summary>
    private class RememberMyChoiceStore {
      /// <summary>
      /// Session-only answers keyed by choice id; because the store instance is static, they last
      /// for the process and are shared by every dialog that uses the same id.
      /// </summary>
      private Dictionary<String, String> _idToChoice = new Dictionary<String, String>();
      /// <summary>
      /// Returns the stored answer for id, or null when a session-only id was never stored.
      /// Persistent ids are read from App.SETTINGS instead, so the two storage modes never see each
      /// other's values. An unset id throws.
      /// </summary>
      internal String Get(String id, Boolean permanentlyPersistent) {
        if (!id.IsSet()) {
          throw new ArgumentNullException("id");
        }
        if (permanentlyPersistent) {
          return App.SETTINGS.Fetch(id);
        }
        if (!this._idToChoice.ContainsKey(id)) {
          return null;
        }
        return this._idToChoice[id];
      }

      /// <summary>
      /// Writes choice under id. A null choice is how ResetChoice and ResetChoiceExpirationDate
      /// clear an entry; after that, an in-memory Get returns null.
      /// </summary>
      internal void Set(String id, String choice, Boolean permanentlyPersistent) {
        using (new Footprint(null, "id=", id, " choice=", choice, " persist=", permanentlyPersistent)) {
          if (!id.IsSet()) {
            throw new ArgumentNullException("id");
          }
          if (permanentlyPersistent) {
            App.SETTINGS.Store(id, choice);
            return;
          }
          this._idToChoice[id] = choice;
        }
      }
    }

    /// <summary>
    /// Called once the popup has loaded, with the Details expander; whatever it puts in the
    /// expander's scroll viewer decides whether the expander is shown.
    /// </summary>
    public delegate void OnLoadedHandler(Control details);

    /// <summary>
    /// Describes one dialog: its texts, icon, button names, optional default button, and the
    /// settings for remembering and expiring the answer.
    /// </summary>
    public class Form {

      /// <summary>
      /// Convenience constructor
      /// </summary>
      public Form(String title, String message, MessageDialogCanvas.Icon icon, String optionalDefaultButton, params string[] buttons) {
        this.Title = title;
        this.Message = message;
        this.Icon = icon;
        this._optionalDefaultButton = optionalDefaultButton;
        this._buttons = buttons;
      }

      public Form() {
      }

      /// <summary>A dialog that shows a back-end system message (the lines of each message).</summary>
      public Form(String title, SystemMessage message, MessageDialogCanvas.Icon icon, String optionalDefaultButton, params string[] buttons)
        : this(title, new List<SystemMessage> { message }, icon, optionalDefaultButton, buttons) {
      }

      /// <summary>
      /// Joins the ToString text of each message with newlines and skips null entries; a null list
      /// itself throws from Where.
      /// </summary>
      public Form(String title, List<SystemMessage> messages, MessageDialogCanvas.Icon icon, String optionalDefaultButton, params string[] buttons)
        : this(title, String.Join(Environment.NewLine, messages.Where(m => m != null)), icon, optionalDefaultButton, buttons) {
      }

      /// <summary>Set when closing the dialog must not end the program, also when it is the only window left (the shell's App
      /// ends only explicitly, so closing a dialog never ends it).</summary>
      public Boolean PreventShutDownOnClosing {
        get; set;
      }

      public String Title {
        get; set;
      }
      public String Message {
        get; set;
      }
      public MessageDialogCanvas.Icon Icon {
        get; set;
      }

      /// <summary>
      /// When true, a remembered answer holds only until the time it was stored plus
      /// WillExpireInTimeSpan.
      /// </summary>
      public Boolean CanChoiseExpire {
        get { return this._canChoiseExpire; }
        set { this._canChoiseExpire = value;}
      }

      public TimeSpan WillExpireInTimeSpan {
        get { return this._willExpireInTimeSpan; }
        set {this._willExpireInTimeSpan = value; }
      }

      /// <summary>
      /// Only DoNotShowAgainRememberDefaultBtn changes what Show does: it stores the default button
      /// instead of the pressed one.
      /// </summary>
      public enum ChoiceT {
        RememberThisChoice = 0,
        DoNotShowAgainRememberThisChoice = 1,
        DoNotShowAgainRememberDefaultBtn = 2
      }

      public ChoiceT ChoiceType {
        get { return this._choiceType; }
        set { this._choiceType = value;  }
      }
      
      /// <summary>
      /// Key for the remembered answer; when unset, nothing is looked up or stored. The expiry time
      /// is kept under this id with ExpirationDate appended.
      /// </summary>
      public String ChoiceId {
        get; set;
      }
      
      /// <summary>
      /// Selects App.SETTINGS over the in-memory store, for both the answer and its expiry time.
      /// </summary>
      public Boolean PermanentlyPersistChoice {
        get; set;
      }
      public OnLoadedHandler OnLoadedHandler {
        get; set;
      }
      public Window Owner {
        get; set;
      }

      /// <summary>
      /// Has the same effect as the button arguments of the convenience constructor, for forms
      /// built with the empty constructor.
      /// </summary>
      public void InitButtons(String optionalDefaultButton, params String[] buttons) {
        this._optionalDefaultButton = optionalDefaultButton;
        this._buttons = buttons; 
      }

      internal String _optionalDefaultButton;

      private Boolean _canChoiseExpire = false;

      private TimeSpan _willExpireInTimeSpan = TimeSpan.Zero;

      private ChoiceT _choiceType = ChoiceT.RememberThisChoice;

      public void ResetChoiceExpirationDate() {
        __rememberMyChoiceStore.Set(this.ChoiceId + expirationDatePrefix, null, this.PermanentlyPersistChoice);
      }

      public void ResetChoice() {
        __rememberMyChoiceStore.Set(this.ChoiceId, null, this.PermanentlyPersistChoice);
      }
      //see comments in RCF-85 about multiple buttons x button,yes/no and so on 
      internal String[] _buttons = { };

      public override String ToString() {
        return String.Format("Title: {2}, Message: {3}, Icon: {4}, ChoiceId: {5}, PermanentlyPersistChoice: {6}, OptionalDefaultButton: {0}, Buttons: {1}",
                             this._optionalDefaultButton, this._buttons, this.Title, this.Message, this.Icon, this.ChoiceId, this.PermanentlyPersistChoice);
      }
    }
    // const for message dialog result
    public const String WIN_CLOSE = "WIN_CLOSE";
    /// <summary>
    /// Suffix added to ChoiceId to form the key of the stored expiry time; for example, id Foo
    /// keeps its expiry under FooExpirationDate.
    /// </summary>
    private const String expirationDatePrefix = "ExpirationDate";
    private readonly PopupWindow _popupWindow;

    /// <summary>
    /// Name of the first button reported. Once set it is never overwritten, so later events cannot
    /// change what ShowDialog returns.
    /// </summary>
    private String _buttonPressed = null;

    private MessageDialogCanvas _messageDialogCanvas;

    private static RememberMyChoiceStore __rememberMyChoiceStore = new RememberMyChoiceStore(); 

    /// <summary>
    /// An indeterminate (null) checkbox state counts as not ticked.
    /// </summary>
    private Boolean RememberChoice => _messageDialogCanvas._rememberChoiceCheckbox.IsChecked == true;

    /// <summary>
    /// Builds the popup but does not show it. An explicit owner centres the popup on that owner;
    /// without one, the owner is chosen at the end of this constructor.
    /// </summary>
    private MessageDialog(Window optionalOwner, Form form) {
      this._popupWindow = new PopupWindow();
      if (optionalOwner != null) {
        this._popupWindow.Owner = optionalOwner;
        this._popupWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner;
      }
      this._popupWindow.MinWidth = 300;
      this._popupWindow.MinHeight = 100;

      this._messageDialogCanvas = new MessageDialogCanvas(form);
      this._popupWindow.CanvasGrid.Children.Add(this._messageDialogCanvas);
      this._popupWindow.MainCanvasContainer.Visibility = Visibility.Hidden;

      this._popupWindow.SetTitle(form.Title);
      String preMessageInformation = String.Empty;

      // The prefix is used only in the accessible name below; Success adds none, and any other
      // icon leaves it empty as well.
      switch (form.Icon) {
        case MessageDialogCanvas.Icon.Error:
          preMessageInformation = Translation.Get(NwbcTextID.SH_MESSAGE_TYPE_ERROR) + ":";
          break;
        case MessageDialogCanvas.Icon.Warning:
          preMessageInformation = Translation.Get(NwbcTextID.SH_MESSAGE_TYPE_WARNING) + ":";
          break;
        case MessageDialogCanvas.Icon.Information:
          preMessageInformation = Translation.Get(NwbcTextID.SH_MESSAGE_TYPE_INFO) + ":";
          break;
        case MessageDialogCanvas.Icon.Success:
          preMessageInformation = "";
          break;
      }

      // Screen readers get the title, type prefix and message as one name, in the form "<title>
      // <type text>: <message>".
      AutomationProperties.SetName(this._popupWindow, form.Title + " " + preMessageInformation + " " + form.Message);
      this._messageDialogCanvas.SetMessage(form.Message);

      // Closing the window before any button name was recorded makes the result WIN_CLOSE.
      this._popupWindow.Closing += delegate(Object windowObject, CancelEventArgs windowsClosingEvent) {
        if(_buttonPressed is null) {
          _buttonPressed = WIN_CLOSE;
        }
      };

      // Handler given to the popup's buttons: the first reported name becomes the result and
      // closes the window, and later calls are ignored.
      PopupBase.ButtonPressed buttonPressedHandler = delegate(String buttonPressed) {
        if(_buttonPressed is null) {
          _buttonPressed = buttonPressed;
          _popupWindow.JustClose(true);
        }
      };

      this._popupWindow.InitButtons(buttonPressedHandler, form._optionalDefaultButton, form._buttons);
      

      // With the Belize theme, or a custom theme based on it, the window's colouring shows the
      // message type, so the canvas icon is suppressed.
      if (ThemeManager.CurrentInstance.CurrentTheme.ThemeId == ThemeManager.ThemeBelize
            || (ThemeManager.CurrentInstance.IsCustomThemeTheCurrentTheme && ThemeManager.CurrentInstance.CustomTheme.BaseTheme != null && ThemeManager.CurrentInstance.CustomTheme.BaseTheme.ThemeId == ThemeManager.ThemeBelize)) {
        this._popupWindow.SetMessageBelizeColoring(form.Icon);
        this._messageDialogCanvas.SetIcon(MessageDialogCanvas.Icon.None);
      } else {
        this._messageDialogCanvas.SetIcon(form.Icon);
      }

      // Without an explicit owner, use the active canvas window (or the main window) when it is a
      // CanvasWindow other than this popup, else the last used shell window. An invisible
      // candidate is not used, and the popup is then centred on screen.
      Window owner = CanvasWindow.ActiveWindow ?? App.Current.MainWindow;
      if (optionalOwner == null) {
        Window lastUsedShellWindow = owner != this._popupWindow && owner is CanvasWindow ? owner : ShellWindow.LastUsedShellWindow;
        if (lastUsedShellWindow != null && lastUsedShellWindow.IsVisible) { // last used shell window could be the shell window that opens the messge dialog
          this._popupWindow.Owner = lastUsedShellWindow;
          this._popupWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner;
          return;
        }
        this._popupWindow.WindowStartupLocation = WindowStartupLocation.CenterScreen;
      }
    }

    /// <summary>
    /// True when the popup's top-left lies within 50 units of where it would sit if centred on its
    /// CanvasWindow owner, on both axes. For example, owner left 100 and width 800 give centre x
    /// 500; a 300-wide popup is expected at left 350, so Left must lie strictly between 300 and
    /// 400. Any other owner type, or NaN sizes, give false.
    /// </summary>
    private Boolean CheckIfWindowNearlyCenteredToOwner(Window popupWindow) {
      CanvasWindow theOwner = popupWindow.Owner as CanvasWindow;
      if(theOwner != null && !Double.IsNaN(popupWindow.ActualHeight) && !Double.IsNaN(popupWindow.ActualWidth)) {
        Native.RECT ownerRect = Native.GetWindowRect(theOwner.HWND);
        Int32 ownerCenterX = (ownerRect.Left + (ownerRect.Width / 2));
        Int32 ownerCenterY = (ownerRect.Top + (ownerRect.Height / 2));
        Double screenPopupLeft = ownerCenterX - (popupWindow.ActualWidth / 2);
        Double screenPopupTop = ownerCenterY - (popupWindow.ActualHeight / 2);

        if(((screenPopupLeft + 50d) > popupWindow.Left && popupWindow.Left > (screenPopupLeft - 50d))
            && (((screenPopupTop + 50d) > popupWindow.Top) && (popupWindow.Top > (screenPopupTop - 50d)))){
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Shows the popup modally and returns the recorded button name. An owner still missing here
    /// falls back to the foreground canvas window, unless that window is the system selection
    /// screen.
    /// </summary>
    private String ShowDialog() {
      if (this._popupWindow.Owner == null) {
        CanvasWindow foregroundWindow = CanvasWindow.TryGetOpenCanvasWindow(new IntPtr(Native.GetForegroundWindow()));
        if (foregroundWindow != null && !(foregroundWindow is LogonPad.Views.SystemSelectionScreen)) { // never set it if foreground wondow is a system window
          this._popupWindow.Owner = foregroundWindow;
        }
      }
      this._popupWindow.ShowDialog();
      return this._buttonPressed;
    }

    /// <summary>Shows a back-end system message; which button closed it does not matter.</summary>
    public static void ShowSystemMessage(Form form) {
      Show(form);
    }

    /// <summary>
    /// Optionally shows a non remembered answer. 
    /// </summary>
    /// <param name="form"></param>
    /// <returns></returns>
    public static String Show(Form form) {
      // The lookup, the display and the storing all run on the UI thread through UI.Thread.Run,
      // whose result is the button name returned below.
      return (String)UI.Thread.Run(delegate(TaskState s, Object[] args) {
        using (new Footprint(null, form)) {
          // Expired or never-dated answers are cleared first, so the lookup below cannot return
          // them.
          Boolean isChoiseIdExperide = IsChoiseIdExperide(form);
          if (isChoiseIdExperide) {
            form.ResetChoice();
            form.ResetChoiceExpirationDate();
          }
          Boolean hasChoiceId = form.ChoiceId.IsSet();
          if (hasChoiceId) {
            String remenberedChoice = __rememberMyChoiceStore.Get(form.ChoiceId, form.PermanentlyPersistChoice);
            //Check whether or not remebered or empty one from earlier version is an actual choice id.
            if (remenberedChoice.IsSet()) { 
              foreach (String button in form._buttons) {
                if (remenberedChoice == button) {
                  return remenberedChoice;
                }
              }
            }
          }
          MessageDialog messageDialog = new MessageDialog(form.Owner, form);

          String choice = ShowDialogWithHandler(form.OnLoadedHandler, messageDialog);

          //wom-3436 fix
          if(hasChoiceId && messageDialog.RememberChoice) {
            String effectiveChoice;
            // For DoNotShowAgainRememberDefaultBtn the default button is stored whatever was
            // pressed, even WIN_CLOSE; it is null when the form has no default.
            if(form.ChoiceType == Form.ChoiceT.DoNotShowAgainRememberDefaultBtn) {//wom-3562
              effectiveChoice = form._optionalDefaultButton;
            } else {
              effectiveChoice = choice;
            }
            __rememberMyChoiceStore.Set(form.ChoiceId, effectiveChoice, form.PermanentlyPersistChoice);
            if(form.CanChoiseExpire) {
              var choiceToExpire = (form.ChoiceId + expirationDatePrefix);
              // The expiry is stored as local time text. For example, a one-day span stored at
              // noon expires at noon the next day.
              var expirationDataValue = DateTime.Now.Add(form.WillExpireInTimeSpan).ToString();
              __rememberMyChoiceStore.Set(choiceToExpire, expirationDataValue , form.PermanentlyPersistChoice);
            }
          }
          return choice;
        }
      });
    }

    /// <summary>
    /// True means the remembered answer must be cleared. With expiry enabled, that is when no
    /// expiry time is stored, or when now is strictly later than the stored time. Forms without
    /// expiry never expire.
    /// </summary>
    private static Boolean IsChoiseIdExperide(Form form) {
      if(!form.CanChoiseExpire) {
        return false;
      }
      // Passing the time through ToString drops fractions of a second, so now is compared at the
      // same precision as a stored expiry string.
      DateTime currentTime = DateTime.Parse(DateTime.Now.ToString());

      var expirationTimeStore = (form.ChoiceId + expirationDatePrefix);
      var expirationDateValue = __rememberMyChoiceStore.Get(expirationTimeStore, form.PermanentlyPersistChoice);
      if (!expirationDateValue.IsSet()) {
        return true;
      }
      DateTime timeToEpirete = HttpRuntimeUtil.StringDateToLongDateTime(expirationDateValue);
      Int32 value = currentTime.CompareTo(timeToEpirete);
      return value > 0;
    }

    /// <summary>
    /// Wires the optional load handler to the Details expander before showing, since the expander
    /// is set up only once the window has loaded.
    /// </summary>
    private static String ShowDialogWithHandler(OnLoadedHandler handler, MessageDialog messageDialog) {
      if (handler != null) {
        messageDialog._popupWindow.Loaded += delegate(Object sender, RoutedEventArgs e) {
          using (new Footprint("PopupWindow.Loaded")) {
            Expander details = messageDialog._messageDialogCanvas._details;
            details.Header = Translation.Get(NwbcTextID.SH_POPUP_DETAILS);

            handler(details);
            // The expander stays hidden unless the handler put content into the details scroll
            // viewer.
            details.Visibility = messageDialog._messageDialogCanvas._detailsSv.Content == null ? Visibility.Collapsed : Visibility.Visible;

            // Expanding an auto-sized window switches it to manual sizing and adds 150 to its
            // height to make room for the details.
            details.Expanded += delegate(Object expandedSender, RoutedEventArgs expandedArgs) {
              if (messageDialog._popupWindow.SizeToContent == SizeToContent.WidthAndHeight) {
                messageDialog._popupWindow.SizeToContent = SizeToContent.Manual;
                messageDialog._popupWindow.Height += 150;
              }
            };

            // Collapsing returns a manually sized window to auto-sizing; the change is queued
            // through BeginRun instead of being made inside the event.
            details.Collapsed += delegate(Object collapsedSender, RoutedEventArgs collapsedArgs) {
              if (messageDialog._popupWindow.SizeToContent == SizeToContent.Manual) {
                UI.Thread.BeginRun(delegate(TaskState state, Object[] args) {// Delay Chnage Sizing Mode
                  messageDialog._popupWindow.SizeToContent = SizeToContent.WidthAndHeight;
                }, 10, "Delay Chnage Sizing Mode");
              }
            };
          }
        };
      }

      return messageDialog.ShowDialog();
    }
  }
}
