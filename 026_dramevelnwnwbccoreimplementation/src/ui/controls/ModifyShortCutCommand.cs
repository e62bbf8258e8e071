using System;
using System.Windows;
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.core.implementation.ui.windows;


namespace dramevel.nw.nwbc.core.implementation.ui.controls {

  /// <summary>
  /// Implement ICommand for the Edit Shortcuts. It is used by the ShortCuts Control
  ///
  /// This code is required to send a close back to the Task Guide when using Solid and editing shortcuts.
  /// </summary>
  public class ModifyShortCutCommand : ICommand {
    public Window OwnerWindow { get; set; }

    public string Description { get; set; }

    #region ICommand Members

    /// <summary>
    /// Check to see if the execute can happen
    /// </summary>
    public bool CanExecute(Object parameter) {
      // Always executable, and CanExecuteChanged is never raised.
      return true;
    }

    /// <summary>
    /// The event to when there is a change in the CanExecute
    /// </summary>
    public event EventHandler CanExecuteChanged;

    /// <summary>
    /// Execute the tasks related to Launching the Modify Dialog.
    /// </summary>
    public void Execute(Object itemcommand) {
      // The parameter must be a RoutedNwbcUiCommand, otherwise the cast throws. ShowDialog blocks,
      // so Executed fires only after the dialog has closed, which lets ShortCuts rebuild with the
      // edits.
      ModifyShortCutsPopUp newWindow = new ModifyShortCutsPopUp((RoutedNwbcUiCommand)itemcommand) {
        WindowStartupLocation = WindowStartupLocation.CenterOwner,
        ResizeMode = ResizeMode.NoResize,
      };
      newWindow.ShowDialog();

      //Force the Update when done
      if (Executed != null) {
        Executed(this, EventArgs.Empty);
      }
    }

    /// <summary>
    /// Event handler for the OnExecute event. This event is used by ShortCuts for the Solid Edit Shortcuts State Machine
    /// </summary>
    public event EventHandler Executed;

    #endregion
  }
}
