/*
 * Downloads the ProcDump tool into the temp folder and runs it against the current process. Start
 * picks a temp file name that is not blocked by an undeletable older copy. It then runs a delegate
 * asynchronously that shows a download popup, tries a primary address and then a fallback one, and
 * launches the tool unless the user cancelled. DownloadPopup builds its window on the UI thread,
 * blocks its caller until the WebClient reports completion, and rethrows download errors so the
 * fallback attempt runs. Only the last launched ProcDump process is tracked, and no second one
 * starts while it is running.
 */
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;

namespace dramevel.nw.nwbc.core.implementation.supportability
{
    /// <summary>
    /// Used for downloading and starting Microsoft's ProcDump
    /// </summary>
    internal class Procdump
    {

        /// <summary>
        /// Changed by Start and kept across calls, so a later Start begins from the last name
        /// chosen.
        /// </summary>
        static string _procdumpFilename;
        /// <summary>
        /// The last ProcDump process started; read by IsProcdumpAttached.
        /// </summary>
        private static Process __procdumpProcess;

        /// <summary>
        /// Delete failures, such as a file still in use, are only logged; a file that remains makes
        /// Start move on to another name.
        /// </summary>
        private static void TryCleanupTempFile()
        {
            try
            {
                File.Delete(_procdumpFilename);
            }
            catch (Exception x)
            {
                DebugUtil.IgnoreException(x, "Try clean-up temp file failed: " + _procdumpFilename);
            }
        }

        static Procdump()
        {
            // already prefixed with tempPath
            _procdumpFilename = Path.Combine(Path.GetTempPath(), "procdump.exe");
        }

        internal static void Start()
        {
            TryCleanupTempFile();

            // Example: if "procdump.exe" cannot be deleted, the name becomes "procdump (1).exe";
            // if that also remains, the loop turns "(1)" into "(2)" with i becoming 2, and so on
            // until a free name is found.
            if (File.Exists(_procdumpFilename)) // first rename original
            {
                _procdumpFilename = _procdumpFilename.Replace("procdump.exe", "procdump (1).exe");
                TryCleanupTempFile();
            }
            int i = 1;
            while (File.Exists(_procdumpFilename)) // then go up until we find any new file
            {
                _procdumpFilename = _procdumpFilename.Replace("(" + i + ")", "(" + (++i) + ")");
                TryCleanupTempFile();
            }

            // Download blocks until it finishes, so this work runs off the caller's thread.
            Translation.SimpleDelegate progress =
            delegate
            {
                DownloadPopup popup = new DownloadPopup();
                try
                {
                    if (popup.Download(_procdumpFilename, "https://live.sysinternals.com/Tools/procdump.exe") == DownloadPopup.State.Canceled)
                    {
                        return; // canceled
                    }
                    // Reached only after a completed, uncancelled download; a download error
                    // throws past this call into the catch.
                    StartProcdump();
                }
                catch (Exception x)
                {
                    Log.Error("Failed to download procdump via ", "https://live.sysinternals.com/Tools/procdump.exe", " : ", x.Message);
                    // retry with the legacy download location
                    try
                    {
                        if (popup.Download(_procdumpFilename, "https://live.sysinternals.com/procdump.exe") == DownloadPopup.State.Canceled)
                        {
                            return; // canceled
                        }
                        StartProcdump();
                    }
                    catch (Exception x2)
                    {
                        Log.Error("Failed to download procdump via ", "https://live.sysinternals.com/procdump.exe", " : ", x2.Message);
                        // Both addresses failed, so the error is shown as a tray balloon.
                        NwbcTrayIcon.INSTANCE.ShowBalloon(
                           ToolTipIcon.Error,
                           "Download Failed",
                           x2.Message, null);
                        return; // abort
                    }

                }
                finally
                {
                    // Runs on every path, including cancel; Close nulls the popup, so a second
                    // close from the cancel button is harmless.
                    popup.Close();
                }
            };

            // Starts the delegate asynchronously so Start returns at once.
            progress.BeginInvoke(null, null);
        }

        /// <summary>
        /// Start an asynchronous download of a file by a new WebClient
        /// </summary>
        /// <param name="filename">Target file</param>
        /// <param name="progressChanged">Optional progress handler</param>
        /// <param name="url">Url to download from</param>
        /// <param name="completedHandler">Handler called when the download has finished</param>
        /// <returns>The WebClient performing the download</returns>
        private static WebClient DownloadFileAsync(string filename, System.Net.DownloadProgressChangedEventHandler progressChanged, string url, System.ComponentModel.AsyncCompletedEventHandler completedHandler)
        {

            using (new Footprint<Ambits.Shell>(null, url))
            {
                WebClient wc = new WebClient();
                if (progressChanged != null)
                {
                    wc.DownloadProgressChanged += progressChanged;
                }
                // The completion handler is always attached, while the progress handler is
                // optional. The client is returned right after the download starts, so the caller
                // can cancel it.
                wc.DownloadFileCompleted += completedHandler;
                wc.DownloadFileAsync(new Uri(url), filename);
                return wc;
            }
        }


        /// <summary>
        /// False before any start and once the started process has exited.
        /// </summary>
        public static bool IsProcdumpAttached
        {
            get { return __procdumpProcess != null && !__procdumpProcess.HasExited; }
        }

        private static void StartProcdump()
        {
            string processdumpFilePath = _procdumpFilename;
            using (new Footprint<Ambits.Shell>())
            {
                // Prevents a second ProcDump from being launched while one is still running.
                if (IsProcdumpAttached)
                {
                    return;
                }

                // If no file was downloaded, nothing is started.
                if (File.Exists(processdumpFilePath))
                {
                    try
                    {
                        int pid = System.Diagnostics.Process.GetCurrentProcess().Id;
                        const string header1 = "-h ";
                        const string header2 = "-e ";
                        const string header3 = "-ma ";
                        const string header4 = "-accepteula ";
                        const string header5 = "-n 10 ";
                        // Each part ends with a space, so appending the process id gives, for pid
                        // 4242, "-h -e -ma -accepteula -n 10 4242".
                        string header = header1 + header2 + header3 + header4 + header5;
                        ProcessStartInfo pi = new ProcessStartInfo(
                            processdumpFilePath,
                            header + pid);
                        // Dump files written with relative names end up in the application's log
                        // folder.
                        pi.WorkingDirectory = LogInfrastructure.GetLogFolder();
                        Process process = Process.Start(pi);
                        __procdumpProcess = process;
                    }
                    catch (Exception x)
                    {
                        Log.LogException(x, "Failed to start procdump");
                    }
                }
            }
        }



        /// <summary>
        /// A popup window with WebClient for downloading files
        /// </summary>
        private class DownloadPopup
        {
            /// <summary>
            /// {0} is the percentage and {1} the URL; the first text shows 0 and an empty URL.
            /// </summary>
            const string message = "Downloading 'Procdump.exe'.\n\n{0}% completed.\n\n{1}";
            /// <summary>
            /// Assigned by Download and used by the cancel button to stop the transfer.
            /// </summary>
            System.Net.WebClient _webClient;
            System.Windows.Controls.Label _label;
            PopupWindow _popup;
            string _url;

            /// <summary>
            /// Construct popup window with WebClient for download files
            /// </summary>
            public DownloadPopup()
            {
                // The constructor is called from the background delegate, so the window is built
                // on the UI thread.
                UI.Thread.Run(
                    delegate
                    {
                        _popup = new PopupWindow();
                        _popup.MinWidth = 400;
                        _popup.MinHeight = _popup.MinWidth * 0.61;
                        _popup.SetTitle("Downloading Support Tool");
                        _label = new System.Windows.Controls.Label();
                        _label.Content = string.Format(message, "0", "");
                        _popup.CanvasGrid.Children.Add(_label);
                        string str = Translation.Get(NwbcTextID.SH_CANCEL_BUTTON);
                        // CancelAsync makes the completion handler see Cancelled, so the waiting
                        // Download returns Canceled.
                        _popup.InitButtons(delegate(string dummy)
                        {
                            // cancel
                            if (_webClient != null) { _webClient.CancelAsync(); }
                            this.Close();
                        }, str, str);
                    }
                );
            }

            /// <summary>
            /// Blocks the calling thread until the WebClient completes. The result is Completed by
            /// default and Canceled after a cancel, and a transfer error is rethrown on the
            /// caller's thread.
            /// </summary>
            internal State Download(string filename, string url)
            {
                UI.Thread.Run(
                    delegate
                    {
                        if (_popup != null && !_popup.IsVisible)
                        {
                            _popup.Show();
                        }
                    }
                );
                this._url = url;
                State result = State.Completed;
                Exception error = null;
                AutoResetEvent finished = new AutoResetEvent(false);
                _webClient = DownloadFileAsync(filename, UpdateProgress, url,
                     delegate(object sender, System.ComponentModel.AsyncCompletedEventArgs e)
                     {
                         if (e.Cancelled)
                         {
                             result = State.Canceled;
                         }
                         else if (e.Error != null)
                         {
                             error = e.Error;
                         }
                         finished.Set();
                     });
                finished.WaitOne();
                if (error != null) { throw error; }
                return result;
            }

            private void UpdateProgress(object sender, System.Net.DownloadProgressChangedEventArgs e)
            {
                System.Threading.Thread.Sleep(100); // Eat up some time

                // Progress arrives off the UI thread, so the label update is marshalled onto it.
                UI.Thread.RunOrBeginRun(
                    delegate
                    {
                        Log.Verbose("DownloadProgress: ", e.ProgressPercentage, "%");
                        _label.Content = string.Format(message, e.ProgressPercentage, this._url);
                    }
                );
            }

            /// <summary>
            /// Close the popup window
            /// </summary>
            public void Close()
            {
                using (new Footprint<Ambits.Shell>())
                {
                    // The field is taken and cleared first, so a later Close finds null and does
                    // nothing.
                    var popup = _popup;
                    _popup = null;

                    if (popup != null)
                    {
                        UI.Thread.Run(
                          delegate
                          {
                              // The window may already have been closed.
                              if (!popup.IsClosed)
                              {
                                  popup.JustClose(true);
                              }
                          }
                      );
                    }
                }
            }

            internal enum State
            {
                Canceled,
                Completed
            }
        }
    }
}
