using System;
using System.Windows.Forms;

namespace dramevel.nw.nwbc.sapgui_com.api
{
    public partial class SapguiWrapper
    {
        /// <summary>Whether the shell's status bar is shown below the session (its height is then kept free).</summary>
        public bool IsStatusBarVisible { get; set; }

        /// <summary>The height kept free below the session for the status bar (0 when it is hidden).</summary>
        public double StatusBarHeight { get; set; }

        /// <summary>Lays the session's windows over the client area above the status bar.</summary>
        protected void ResizeChildren()
        {
            int height = Math.Max(0, ClientSize.Height - (int)Math.Ceiling(StatusBarHeight));
            foreach (Control child in Controls)
            {
                child.SetBounds(0, 0, ClientSize.Width, height);
            }
        }
    }
}
