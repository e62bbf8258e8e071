/*
 * Marks a ConnectionEntryView data context as being edited while this text box holds keyboard
 * focus, and clears the mark when focus leaves. Any other data context is left alone. The flag is
 * set before the base handler runs.
 */
using System.Windows.Controls;
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewDataTemplates
{
    /* >>>Code_Only_NWBC<<< */
    internal class OptionsDialogTextBox : TextBox
    {
        protected override void OnGotKeyboardFocus(KeyboardFocusChangedEventArgs e)
        {
            if (DataContext is ConnectionEntryView)
            {
                (DataContext as ConnectionEntryView).IsInEditMode = true;
            }

            base.OnGotKeyboardFocus(e);
        }

        protected override void OnLostKeyboardFocus(KeyboardFocusChangedEventArgs e)
        {
            if (DataContext is ConnectionEntryView)
            {
                (DataContext as ConnectionEntryView).IsInEditMode = false;
            }

            base.OnLostKeyboardFocus(e);
        }
    }
}
