using System;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using System.Windows.Forms;

namespace dramevel.nw.nwbc.desktopagent
{

    public static class NDA
    {
        /// <summary>
        /// The main thread that shall be used to process all messages in the call stack
        /// </summary>
        public static readonly StaThread Thread = new StaThread("NDA");
    }

    static class Program
    {
        /// <summary>
        /// Der Haupteinstiegspunkt für die Anwendung.
        /// </summary>
        [STAThread]
        static void Main()
        {
            // Visual styles and text rendering must be set before any window is created.
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            // All startup work runs on the NDA thread, so ControlCenter is created there rather
            // than on the entry thread.
            NDA.Thread.Run(delegate { new ControlCenter(); });
        }
    }
    
}
