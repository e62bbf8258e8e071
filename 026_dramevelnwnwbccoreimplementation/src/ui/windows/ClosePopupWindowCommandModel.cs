/*
 * Wraps closing a PopupWindow as a command: the enabled query mirrors the base model's IsActive
 * flag and always marks the event handled, and executing the command calls the window's
 * OnCloseClicked directly.
 */
using System.Windows;
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation.MVVM;

namespace dramevel.nw.nwbc.core.implementation.ui.windows
{
    /// <summary>
    /// A CommandModel used to close a PopupWindow using emulation of the Control+F4 accelerator.
    /// </summary>
    public class ClosePopupWindowCommandModel : CommandModel
    {
        private PopupWindow _popupWindow;
        public ClosePopupWindowCommandModel(PopupWindow popupWindow, string description) : base(description)
        {
            _popupWindow = popupWindow;
        }
        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            if(IsActive)
            {
                e.CanExecute = true;
            }
            else
            {
                e.CanExecute = false;
            }
            // Set in both branches, so the routed CanExecute query stops at this model and does
            // not bubble further.
            e.Handled = true;
        }
        public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            _popupWindow.OnCloseClicked(null, null);
        }
    }
}
