using System.Windows;
using System.Windows.Automation.Peers;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog
{
    /// <summary>
    /// Customized automation peer that presents a window as a dialog.
    /// </summary>
    public class MessageBoxWindowAutomationPeer : WindowAutomationPeer
    {
        /// <summary>
        /// The dialog window class name.
        /// </summary>
        private const string WC_DIALOG = "#32770";

        /// <summary>
        /// Creates a new instance of <see cref="MessageBoxWindowAutomationPeer"/>.
        /// </summary>
        /// <param name="owner">The owner of the automation peer.</param>
        public MessageBoxWindowAutomationPeer(Window owner) : base(owner)
        {
        }

        /// <summary>
        /// Reports the standard Win32 dialog class name so accessibility tools treat this window as
        /// a dialog.
        /// </summary>
        protected override string GetClassNameCore()
        {
            return WC_DIALOG;
        }

        protected override string GetLocalizedControlTypeCore()
        {
            return "Dialog";
        }

        /// <summary>
        /// Both content and control element, so the window shows in both UI Automation views.
        /// </summary>
        protected override bool IsContentElementCore()
        {
            return true;
        }

        protected override bool IsControlElementCore()
        {
            return true;
        }
    }
}
