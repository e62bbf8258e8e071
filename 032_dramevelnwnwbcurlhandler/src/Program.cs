/*
 * Entry point: it runs on a dedicated STA thread, reads the command line and chooses a handler. A
 * sap-nwbc URL takes precedence over a shortcut file. If neither was given, nothing is started.
 */
using System;
using dramevel.nw.nwbc.urlhandler.Implementation;
using dramevel.nw.nwbc.urlhandler.Util;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.urlhandler
{
    /// <summary>
    /// UI-Thread used to host UrlHandler
    /// </summary>
    public static class UrlHandlerThread
    {
        /// <summary>
        /// One shared STA thread named "UrlHandler"; the handler, including any WPF window, runs on
        /// it.
        /// </summary>
        public static readonly uiutil.api.StaThread Thread = new uiutil.api.StaThread("UrlHandler");
    }

    /// <summary>
    /// Entrypoint of NWBC-UrlHandler for external startup-url and SAP-shortcut-file started from outside (e.g.browser)
    /// </summary>
    internal static class Program
    {
        [STAThread]
        private static void Main()
        {
            LogInfrastructure.TraceLevel = System.Diagnostics.TraceLevel.Verbose;
            
            String[] args = Environment.GetCommandLineArgs();
            UrlHandlerThread.Thread.Run((e, h) =>
            {
                // This runs over the same arguments that the singleton's constructor has already
                // parsed; fields are replaced only where an argument matches.
                CommandLine.INSTANCE.Init(args);
                BaseHandler handler = null;
                // The URL is checked first, so when both a URL and a shortcut are present, the URL
                // wins.
                if (CommandLine.SapNwbcUrl != null)
                {
                    handler = new ExternalUrlHandler(CommandLine.SapNwbcUrl);
                }
                else if (CommandLine.SapShortcut != null)
                {
                    handler = new SapShortcutHandler(CommandLine.SapShortcut);
                }
                if (handler != null)
                {
                    handler.Start();
                }
            });
        }
    }
}
