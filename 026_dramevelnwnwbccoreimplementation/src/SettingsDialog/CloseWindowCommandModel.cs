/*
 * Routes the options dialog's close command: enablement follows the base IsActive flag, and
 * execution hands the sender and arguments straight to the dialog's close handler.
 */
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog
{
    /// <summary>
    ///     Implements the CloseWindow command for <see cref="OptionsDialog"/>.
    /// </summary>
    public class CloseWindowCommandModel : MVVM.CommandModel
    {
        public CloseWindowCommandModel(OptionsDialog dialog, string description) : base(description)
        {
            mDialog = dialog;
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
            // Marking the query handled stops it routing on to other command bindings.
            e.Handled = true;
        }

        public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            mDialog.OnOptionsDialogCloseClicked(sender, e);
        }

        private OptionsDialog mDialog;
    }
}
