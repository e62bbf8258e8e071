/*
 * Defines six routed-command models for the Joule view model. Each reports CanExecute from its
 * IsActive flag and marks the query handled. On execution, five of them resolve the window with
 * JouleWindow.GetJouleWindow using the view model's current Model, then forward to an action on
 * its JouleCanvasContainer. The rename command instead sets the model's title edit flag from a
 * delayed UI-thread task. Because lookups go through the model, each command depends on its window
 * still being registered under that model.
 */
using System.Windows.Input;

using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.uiutil.api;

namespace dramevel.nw.nwbc.core.implementation.Joule
{
  #region //    [ToggleNavigationPanelCommand]
  /// <summary>
  /// Executing toggles the navigation panel of the container in this view model's window.
  /// </summary>
  public class ToggleNavigationPanelCommandModel : CommandModel
  {
    /// <summary>
    /// Back-reference to the owning view model; its Model is read on each execution rather than
    /// stored.
    /// </summary>
    JouleViewModel _jouleViewModel;
    public ToggleNavigationPanelCommandModel(JouleViewModel joulewindow, string description)
      : base(description)
    {
      _jouleViewModel = joulewindow;
    }

    /// <summary>
    /// Setting Handled stops the CanExecute query from routing further, so only IsActive decides
    /// whether the command is enabled.
    /// </summary>
    public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
    {
      if (IsActive)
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
    /// The window is looked up on every execution, so the command always acts on the window
    /// currently registered for the model.
    /// </summary>
    public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
    {
      var jouleWindow = JouleWindow.GetJouleWindow(_jouleViewModel.Model);
      jouleWindow.JouleContainer.ToggleNavigationPanel();
    }
  }
  #endregion

  #region //    [ToggleDebugPanelCommand]
  /// <summary>
  /// Executing toggles the debug panel of the container in this view model's window.
  /// </summary>
  public class ToggleDebugPanelCommandModel : CommandModel
  {
    JouleViewModel _jouleViewModel;

    public ToggleDebugPanelCommandModel(JouleViewModel joulewindow, string description)
      : base(description)
    {
      _jouleViewModel = joulewindow;
    }

    public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
    {
      if (IsActive)
      {
        e.CanExecute = true;
      }
      else
      {
        e.CanExecute = false;
      }

      e.Handled = true;
    }

    public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
    {
      var jouleWindow = JouleWindow.GetJouleWindow(_jouleViewModel.Model);
      jouleWindow.JouleContainer.ToggleDebugPanel();
    }
  }
  #endregion


  /// <summary>
  /// Executing switches the conversation title into edit mode.
  /// </summary>
  public class RenameConversationCommandModel : CommandModel
  {
    JouleViewModel _jouleViewModel;

    public RenameConversationCommandModel(JouleViewModel jouleViewModel, string description)
      : base(description)
    {
      _jouleViewModel = jouleViewModel;
    }

    public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
    {
      if (IsActive)
      {
        e.CanExecute = true;
      }
      else
      {
        e.CanExecute = false;
      }

      e.Handled = true;
    }

    public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
    {
      // Delay 150 is passed to BeginRun so edit mode starts only after the dropdown that triggered
      // the command has closed, as the task name states.
      UI.Thread.BeginRun(delegate (TaskState a, object[] b)
      {
        _jouleViewModel.Model.IsTitleInEditMode = true;
      }, 150, "Delay edit mode activation until dropdown is fully closed");
    }
  }

  /// <summary>
  /// Executing deletes the current conversation through the window's container.
  /// </summary>
  public class DeleteConversationCommandModel : CommandModel
  {
    JouleViewModel _jouleViewModel;

    public DeleteConversationCommandModel(JouleViewModel jouleViewModel, string description)
      : base(description)
    {
      _jouleViewModel = jouleViewModel;
    }

    public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
    {
      if (IsActive)
      {
        e.CanExecute = true;
      }
      else
      {
        e.CanExecute = false;
      }

      e.Handled = true;
    }

    public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
    {
      var jouleWindow = JouleWindow.GetJouleWindow(_jouleViewModel.Model);
      jouleWindow.JouleContainer.DeleteConversation();
    }
  }

  /// <summary>
  /// Executing starts a new conversation through the window's container.
  /// </summary>
  public class NewConversationCommandModel : CommandModel
  {
    private JouleViewModel _jouleViewModel;

    public NewConversationCommandModel(JouleViewModel jouleViewModel, string description)
      : base(description)
    {
      _jouleViewModel = jouleViewModel;
    }

    public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
    {
      if (IsActive)
      {
        e.CanExecute = true;
      }
      else
      {
        e.CanExecute = false;
      }

      e.Handled = true;
    }

    public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
    {
      var jouleWindow = JouleWindow.GetJouleWindow(_jouleViewModel.Model);
      jouleWindow.JouleContainer.NewConversation();
    }
  }

  /// <summary>
  /// Executing navigates the window's container back.
  /// </summary>
  public class NavigateBackCommandModel : CommandModel
  {
    JouleViewModel _jouleViewModel;

    public NavigateBackCommandModel(JouleViewModel jouleViewModel, string description)
      : base(description)
    {
      _jouleViewModel = jouleViewModel;
    }

    public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
    {
      if (IsActive)
      {
        e.CanExecute = true;
      }
      else
      {
        e.CanExecute = false;
      }

      e.Handled = true;
    }

    public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
    {
      var jouleWindow = JouleWindow.GetJouleWindow(_jouleViewModel.Model);
      jouleWindow.JouleContainer.NavigateBack();
    }
  }
}
