/*
 * Shows the shortcuts control in a popup window with an OK button that closes it. ShowShortCuts
 * keeps at most one instance in a static field, owned by the active canvas window and shown
 * modally. The Closed handler clears the field, so a later call can open a fresh popup.
 */
using dramevel.nw.nwbc.core.implementation.ui.controls;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.core.implementation.ui.dialogs
{
    /// <summary>
    /// Keyboard shortcuts popUp window 
    /// </summary>
    internal class ShortCutsPopUp : PopupWindow 
    {
        /// <summary>
        /// OK button 
        /// </summary>
        private static readonly string OK = Translation.Get(NwbcTextID.SH_OK_BUTTON);

        /// <summary>
        ///  this window object 
        /// </summary>
        private readonly PopupWindow _window;

        /// <summary>
        /// shortcuts control shown inside this window
        /// </summary>
        private readonly ShortCuts _shortCuts;

        #region CONSTRUCTOR

        /// <summary>
        /// Constructor
        /// </summary>
        public ShortCutsPopUp()
        {
            _window = this;
            _window.MinWidth = 180;
            _window.MinHeight = 180;
            _shortCuts = new ShortCuts();
        
            _window.CanvasGrid.Children.Add(_shortCuts);

            // The handler compares the pressed button with the translated OK text, so only that
            // button closes the window.
            PopupBase.ButtonPressed pressed = (button) =>
            {
                if (button == OK)
                {
                    Close();
                }
            };

            _window.InitButtons(pressed, OK, OK);
        }

        #endregion CONSTRUCTOR

        /// <summary>
        /// Shows the shortcuts popup.
        /// </summary>
        internal static void ShowShortCuts()
        {

            // Returns at once while a popup is still open, so a second call cannot stack another
            // one.
            if (_shorCutsPopUp != null)
                return;
            _shorCutsPopUp = new ShortCutsPopUp {Owner = CanvasWindow.ActiveWindow};
            _shorCutsPopUp.SetTitle(Translation.Get(NwbcTextID.SH_TITLE_SHORTCUTS));

            // Detaching the owner and clearing the field on close lets the next call build a new
            // popup.
            _shorCutsPopUp.Closed += (sender, args) => {
                                                _shorCutsPopUp.Owner = null;
                                                _shorCutsPopUp = null;
            };

            // ShowDialog blocks the caller until the popup closes.
            _shorCutsPopUp.ShowDialog(); 
        }

        /// <summary>
        /// shortcut popup instance
        /// </summary>
        private static ShortCutsPopUp _shorCutsPopUp;       

    }
}
