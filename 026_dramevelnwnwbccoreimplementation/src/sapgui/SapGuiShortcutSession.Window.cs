using dramevel.nw.nwbc.core.implementation.ScreenManager;

namespace dramevel.nw.nwbc.core.implementation.sapgui
{
    /// <summary>A GUI shortcut started from a shell window (no session id, parent control or listener yet).</summary>
    internal partial class SapGuiShortcutSession
    {
        public SapGuiShortcutSession(IScreenshotWindow callingWindow) : this(null, callingWindow, null, null)
        {
        }
    }
}
