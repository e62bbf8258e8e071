/*
 * Reports whether a key event's key is Down, Up or F4; any other key gives false.
 */
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    internal class KeyboardUtilities
    {
        internal static bool IsKeyModifyingPopupState(KeyEventArgs e)
        {
            return (e.Key == Key.Down || e.Key == Key.Up || e.Key == Key.F4);
        }
    }
}
