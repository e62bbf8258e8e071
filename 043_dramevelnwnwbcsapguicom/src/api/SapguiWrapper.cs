using System.Windows.Forms;

namespace dramevel.nw.nwbc.sapgui_com.api
{
    /// <summary>The WinForms control a GUI session's main window is placed in.</summary>
    public partial class SapguiWrapper : Control
    {
        public SapguiWrapper()
        {
            SetStyle(ControlStyles.ContainerControl, true);
        }

        /// <summary>The session shown in this control, if any.</summary>
        public string SessionId { get; set; }
    }
}
