using System;
using dramevel.nw.nwbc.core.implementation;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc
{
    /// <summary>
    /// Start of the shell: the application runs on the shell's UI thread (UI.Thread), where all its windows live.
    /// App.OnStartup creates the runtime with its UI callback (RuntimeUi) and starts it; the runtime opens the shell
    /// window (RuntimeUi.CreateNewShellWindow) or the system selection.
    /// </summary>
    public static class Program
    {
        [STAThread]
        public static int Main(string[] args)
        {
            try
            {
                object exitCode = UI.Thread.Run((state, a) =>
                {
                    App app = new App();
                    return app.Run();
                });
                return exitCode is int ? (int)exitCode : 0;
            }
            catch (Exception e)
            {
                Log.LogException(e, "NWBC failed");
                return 1;
            }
        }
    }
}
