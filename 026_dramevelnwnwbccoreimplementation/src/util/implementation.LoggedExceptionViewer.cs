/*
 * Shows a tray balloon for each logged exception and, when the balloon is clicked, opens the
 * current log file in an editor and searches it for the entry's timestamp. OnLoggedException
 * stores the log file name in a field that the click handler reads later, and Dispose disposes the
 * shared tray icon instance.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using static dramevel.nw.nwbc.util.win32.Native;

namespace dramevel.nw.nwbc.core.implementation.util
{
    /// <summary>
    /// Logged exception listener which shows a balloon informing the user about the framework exception, that is retrieved
    /// by the logging component
    /// </summary>
    internal class LoggedExceptionViewer : IDisposable
    {
        private string _currentLogfile;

        /// <summary>
        /// The first non-empty line of task becomes the balloon title and the remaining lines
        /// become details, e.g. "Load failed\r\nstep A\nstep B" gives title "Load failed" and
        /// details "step A" and "step B", each followed by a newline.
        /// </summary>
        internal void OnLoggedException(DateTime exactLogTime, string task, Exception loggedException)
        {
            var time = LogInfrastructure.FormatTime(exactLogTime);
            // Kept in a field, so clicking an earlier balloon opens the file captured by the most
            // recent logged exception.
            _currentLogfile = LogInfrastructure.GetCurrentLogFile(); 

            if (task == null)
            {
                task = "";
            }
            var tokens = task.Split(new[] { "\r", "\n" }, StringSplitOptions.RemoveEmptyEntries);
            var main = "";
            var details = "";
            if (tokens.Length > 0)
            {
                main = tokens[0];
                for (var i = 1; i < tokens.Length; i++)
                {
                    details += tokens[i] + Environment.NewLine;
                }
            }

            var title = main;
            var innermostException = loggedException;
            while (innermostException != null && innermostException.InnerException != null)
            {
                innermostException = innermostException.InnerException;
            }
            var message = "[Click for details]" + Environment.NewLine + details + innermostException ?? " ";
            NwbcTrayIcon.INSTANCE.ShowBalloonNoTrace(ToolTipIcon.Error, title, message, delegate
            {
                using (new Footprint("Opening log file"))
                {
                    var process = EmergenceLog.StartNotepad(_currentLogfile);
                    // Wait until asynchronous notepad process has been started
                    Thread.Sleep(500);

                    // The fixed 500 ms wait gives the editor time to create its window; without a
                    // window handle no keys are sent, and otherwise F3, the formatted time, Enter
                    // and Escape run a search for the entry.
                    var handle = (process == null) ? IntPtr.Zero : process.MainWindowHandle;
                    if (handle != IntPtr.Zero)
                    {
                        KeyboardInputs inputs = new KeyboardInputs();
                        // Search for the log time
                        inputs.SendVirtualKey(VK.VK_F3);
                        foreach (char ch in time)
                        {
                            inputs.SendChar(ch);
                        }
                        inputs.SendVirtualKey(VK.VK_RETURN);
                        inputs.SendVirtualKey(VK.VK_ESCAPE);
                    }
                }

            });


        }

        public void Dispose()
        {
            NwbcTrayIcon.INSTANCE.Dispose();

        }

    }
}
