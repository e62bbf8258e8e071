/*
 * Forwards a taskbar jump-list command to another window: Main reads a message number, a window
 * handle and a command string from the command line, and ExecuteJumpListLink sends the string to
 * that window in a WM_COPYDATA message. Any exception on the way is caught in Main and logged with
 * all arguments.
 */
using System;
using dramevel.nw.nwbc.util.win32;
using System.Diagnostics;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util;


namespace dramevel.nw.nwbc.taskbarhandler.implementation
{
    internal static class Program
    {
        /// <summary>
        /// Der Haupteinstiegspunkt für die Anwendung.
        /// </summary>
        [STAThread]
        static void Main()
        {
            //Tracing + logging
            TraceLevel curTraceLevel = TraceLevel.Verbose;

            // Option 1: switch on logging programmatically
            LogInfrastructure.TraceLevel = curTraceLevel;

            using (Footprint fp = new Footprint())
            {
                string[] args = Environment.GetCommandLineArgs();
                Log.Verbose(args);

                try
                {
                    // Index 0 is the program's own path, so three user arguments are needed; with
                    // fewer, nothing is sent or logged.
                    if (args.Length >= 4)
                    {
                        // extract the given arguments
                        string msg = args[1];
                        Log.Verbose("msg = ", msg);
                        string handle = args[2];
                        Log.Verbose("handle = ", handle);
                        string cmdArg = args[3];
                        Log.Verbose("cmdArg = ", cmdArg);

                        // execute the command defined by the given commandargument
                        ExecuteJumpListLink(msg, handle, cmdArg);
                    }
                }
                catch (Exception ex)
                {
                    // log the command-args
                    string cmdArgs="Failed to handle given taskbar jumplist command: ";
                    // Each argument is followed by a space, e.g. "app.exe 1 2 " for three entries.
                    foreach (string arg in args)
                    {
                        cmdArgs += arg + " ";
                    }

                    Log.LogException(ex, cmdArgs);                
                }
            }
        }

        private static void ExecuteJumpListLink(String msg, String handle, String cmdArg)
        {
            int retVal = 0;

            using (Footprint fp = new Footprint())
            {
                // Both values must be decimal integers, or Convert.ToInt32 throws and Main's catch
                // logs it before any message is sent.
                int message = Convert.ToInt32(msg);
                int windowHandle = Convert.ToInt32(handle);

                // create the copydata structure
                byte[] cmdArgBytes = System.Text.Encoding.Default.GetBytes(cmdArg);
                int cmdArgLength = cmdArgBytes.Length;
                Native.COPYDATASTRUCT cds;
                cds.dwData = (IntPtr) 100;
                cds.lpData = cmdArg;
                // The size is the encoded byte count plus one, e.g. "open" gives 4 bytes and
                // cbData 5.
                cds.cbData = cmdArgLength + 1;

                // send window message to the nwbc window
                retVal = Native.SendMessage(windowHandle, Native.WM_COPYDATA, message, ref cds);
                // The receiving window's reply becomes the footprint's result.
                fp.SetResult(retVal);
            }
        }
    }
}
