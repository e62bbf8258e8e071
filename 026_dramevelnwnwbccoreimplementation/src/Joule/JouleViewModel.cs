/*
 * Backs the Joule window with six command models, each created with a translated description and a
 * reference back to this view model. The command models are activated at construction. A weak
 * subscription to the translation refill event re-reads every description and the
 * conversation-options text on the UI thread whenever translations reload. Two bool flags for
 * back-button and debug availability raise change notifications for bindings. The held JouleModel
 * is the key the command models use to find their window through JouleWindow.GetJouleWindow.
 */
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util.trace;

using System;
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.Joule
{
  public class JouleViewModel : ViewModel
  {
    #region //       DATA
    /// <summary>
    /// Key for looking up the owning JouleWindow; JouleWindow_Closed sets it to null through Model
    /// when the window closes.
    /// </summary>
    private               JouleModel                       _jouleModel;

    private               NavigateBackCommandModel         _navigateBackCommandModel;

    private               ToggleNavigationPanelCommandModel _toggleNavigationPanelCommandModel;

    private               ToggleDebugPanelCommandModel      _toggleDebugPanelCommandModel;

    private               RenameConversationCommandModel    _renameConversationCommandModel;

    private               DeleteConversationCommandModel    _deleteConversationCommandModel;

    private               NewConversationCommandModel       _newConversationCommandModel;

    private               bool                             _isDebugAllowed;

    private               bool                             _isBackButtonAvailable;

    /// <summary>
    /// Translated conversation-options text; set in the constructor and again on each translation
    /// refill.
    /// </summary>
    private               string                           _viewConversationOptions;
    #endregion DATA

    #region //       METHODS
    /// <summary>
    /// The text IDs read here must match those re-read in TranslateTexts, or a command keeps a
    /// stale description after a language reload.
    /// </summary>
    public JouleViewModel(JouleModel jouleModel)
    {
      _jouleModel = jouleModel;
      _toggleNavigationPanelCommandModel = new ToggleNavigationPanelCommandModel(this, Translation.Get(NwbcTextID.SH_COMMAND_TOGGLE_NAVI2));
      _toggleDebugPanelCommandModel = new ToggleDebugPanelCommandModel(this, Translation.Get(NwbcTextID.SH_DEBUG));
      _navigateBackCommandModel = new NavigateBackCommandModel(this, Translation.Get(NwbcTextID.SH_SHELL_BACK_BUTTON));
      _renameConversationCommandModel = new RenameConversationCommandModel(this, Translation.Get(NwbcTextID.SH_RENAME2));
      _deleteConversationCommandModel = new DeleteConversationCommandModel(this, Translation.Get(NwbcTextID.SH_DELETE_BUTTON));
      _newConversationCommandModel = new NewConversationCommandModel(this, Translation.Get(NwbcTextID.SH_NEW_BUTTON));
      VIEWCONVERSATIONOPTIONS = Translation.Get(NwbcTextID.SH_VIEW_CONVERSATION_OPT);


      // A null source subscribes to the static Refilled2 event. The weak manager keeps that static
      // event from holding this view model alive.
      WeakEventManager<Translation, EventArgs>.AddHandler(null, nameof(Translation.Refilled2), TranslateTexts);
      // Each command's OnQueryEnabled reports CanExecute from its IsActive state, so commands
      // created here start enabled only after this call.
      ActivateCommands();
    }

    /// <summary>
    /// Handles a translation refill by handing all text updates to UI.Thread.RunOrBeginRun, so the
    /// resulting property changes reach bindings from the UI thread.
    /// </summary>
    private void TranslateTexts(object sender, EventArgs e)
    {
      using (new Footprint())
      {
        UI.Thread.RunOrBeginRun(delegate (TaskState a, object[] b)
        {
          VIEWCONVERSATIONOPTIONS = Translation.Get(NwbcTextID.SH_VIEW_CONVERSATION_OPT);
          _toggleNavigationPanelCommandModel.Description = Translation.Get(NwbcTextID.SH_COMMAND_TOGGLE_NAVI2);
          _toggleDebugPanelCommandModel.Description = Translation.Get(NwbcTextID.SH_DEBUG);
          _navigateBackCommandModel.Description = Translation.Get(NwbcTextID.SH_SHELL_BACK_BUTTON);
          _renameConversationCommandModel.Description = Translation.Get(NwbcTextID.SH_RENAME2);
          _deleteConversationCommandModel.Description = Translation.Get(NwbcTextID.SH_DELETE_BUTTON);
          _newConversationCommandModel.Description = Translation.Get(NwbcTextID.SH_NEW_BUTTON);
        });
      }
    }
    #endregion METHODS

    #region //       PROPERTIES

    #region //    [ViewConversationOptions ]
    public string VIEWCONVERSATIONOPTIONS
    {
      get
      {
        return _viewConversationOptions;
      }

      set
      {
        _viewConversationOptions = value;
        SendPropertyChanged("ViewConversationOptions");
      }
    }
    #endregion //  [ViewConversationOptions ]

    #region //    [NavigateBackCommand]
    public NavigateBackCommandModel NavigateBackCommand
    {
      get
      {
        return _navigateBackCommandModel;
      }
    }
    #endregion //  [NavigateBackCommand]

    #region //    [ToggleNavigationPanelCommand]
    public ToggleNavigationPanelCommandModel ToggleNavigationPanelCommand
    {
      get
      {
        return _toggleNavigationPanelCommandModel;
      }
    }
    #endregion //  [ToggleNavigationPanelCommand]

    #region //    [ToggleDebugPanelCommand]
    public ToggleDebugPanelCommandModel ToggleDebugPanelCommand
    {
      get
      {
        return _toggleDebugPanelCommandModel;
      }
    }
    #endregion //  [ToggleDebugPanelCommand]

    #region //    [RenameConversationCommand]
    public RenameConversationCommandModel RenameConversationCommand
    {
      get
      {
        return _renameConversationCommandModel;
      }
    }
    #endregion //  [RenameConversationCommand]

    #region //    [DeleteConversationCommand]
    public DeleteConversationCommandModel DeleteConversationCommand
    {
      get
      {
        return _deleteConversationCommandModel;
      }
    }
    #endregion //  [DeleteConversationCommand]

    #region //    [NewConversationCommand]
    public NewConversationCommandModel NewConversationCommand
    {
      get
      {
        return _newConversationCommandModel;
      }
    }
    #endregion //  [NewConversationCommand]

    #region //    [Model]
    /// <summary>
    /// Plain field access with no change notification; null after the window has closed.
    /// </summary>
    public JouleModel Model
    {
      get
      {
        return _jouleModel;
      }

      set
      {
        _jouleModel = value;
      }
    }
    #endregion //  [Model]
    #endregion PROPERTIES


    #region //       COMMAND HANDLING
    /// <summary>
    /// Counterpart of ActivateCommands, covering the same six command models.
    /// </summary>
    internal override void DeactivateCommands()
    {
      _toggleNavigationPanelCommandModel.Deactivate();
      _toggleDebugPanelCommandModel.Deactivate();
      _navigateBackCommandModel.Deactivate();
      _renameConversationCommandModel.Deactivate();
      _deleteConversationCommandModel.Deactivate();
      _newConversationCommandModel.Deactivate();
    }

    internal override void ActivateCommands()
    {
      _toggleNavigationPanelCommandModel.Activate();
      _toggleDebugPanelCommandModel.Activate();
      _navigateBackCommandModel.Activate();
      _renameConversationCommandModel.Activate();
      _deleteConversationCommandModel.Activate();
      _newConversationCommandModel.Activate();
    }

    /// <summary>
    /// Public entry point, because the IsBackButtonAvailable setter is internal.
    /// </summary>
    public void SetBackButtonAvailable(bool available)
    {
      IsBackButtonAvailable = available;
    }

    /// <summary>
    /// Public entry point, because the IsDebugAllowed setter is internal.
    /// </summary>
    public void SetDebugAllowed(bool allowed)
    {
      IsDebugAllowed = allowed;
    }

    /// <summary>
    /// Raises a change notification on every set, even when the value is unchanged.
    /// </summary>
    public bool IsDebugAllowed
    {
      get { return _isDebugAllowed; }
      internal set
      {
        _isDebugAllowed = value;
        SendPropertyChanged("IsDebugAllowed");
      }
    }

    public bool IsBackButtonAvailable
    {
      get { return _isBackButtonAvailable; }
      internal set
      {
        _isBackButtonAvailable = value;
        SendPropertyChanged("IsBackButtonAvailable");
      }
    }

    #endregion //       COMMAND HANDLING

  }
}
