using dramevel.nw.nwbc.core.implementation.MVVM;
using System.Windows;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.Views
{
    /// <summary>
    /// Routes the close command of the add-system window to the screen's own close handler.
    /// </summary>
    public class CloseWindowCommandModel : CommandModel
    {
        private AddSystemScreen _addSystemScreen;

        public CloseWindowCommandModel(AddSystemScreen addSystemScreen, string description)
            : base(description)
        {
            this._addSystemScreen = addSystemScreen;
        }

        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            // This method is called when the user wants to find out whether the focused window can
            // execute the command represented by this object (in our case the command is
            // ApplicationCommands.Close).
            if (base.IsActive)
            {
                // Executable only while the model is active.
                e.CanExecute = true;
            }
            else
            {
                e.CanExecute = false;
            }

            // Marks the query handled so the routed event does not reach other handlers.
            e.Handled = true;
        }

        public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            // Passes null sender and arguments, so the close handler must not depend on them.
            this._addSystemScreen.OnCloseClicked(null, null);
        }
    }
}
