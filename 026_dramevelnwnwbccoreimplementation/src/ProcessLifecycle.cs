using System.Linq;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation
{
    /// <summary>
    /// When the shell process ends: on "exit" (menu, log-off with shutdown) and when the last shell window closed while
    /// no other shell window (e.g. the system selection) is open.
    /// </summary>
    public class ProcessLifecycle
    {
        public bool IsClosing { get; private set; }

        /// <summary>Closes every shell window and ends the program (App.OnExit saves the settings).</summary>
        public void CloseApp()
        {
            if (IsClosing)
            {
                return;
            }
            IsClosing = true;
            UI.Thread.RunOrBeginRun((state, args) =>
            {
                using (new Footprint())
                {
                    foreach (CanvasWindow window in CanvasWindow.OPEN_CanvasWindows)
                    {
                        if (!window.IsClosed)
                        {
                            window.JustClose(true);
                        }
                    }
                    App.Current.Shutdown();
                }
            });
        }

        public void LastShellWindowClosed()
        {
            if (!CanvasWindow.OPEN_CanvasWindows.Any(w => !w.IsClosed && w.IsVisible))
            {
                CloseApp();
            }
        }
    }
}
