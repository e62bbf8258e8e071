namespace dramevel.nw.nwbc.uiutil.implementation
{
    using System.Windows.Forms;

    public sealed partial class NwbcTrayIcon
    {
        /// <summary>Shows a balloon message that does nothing when clicked, and writes it to the trace.</summary>
        public void ShowBalloon(ToolTipIcon icon, string title, string text)
        {
            ShowBalloon(icon, title, text, null);
        }
    }
}
