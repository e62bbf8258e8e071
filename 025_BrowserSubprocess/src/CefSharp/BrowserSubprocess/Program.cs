/*
 * Starts a browser subprocess. Main first sets DPI awareness, then, if a flag is given, narrows
 * PATH to Windows system and Program Files folders, and builds all of these steps into one log
 * text. That text is written to the console and handed to SubProcess.Trace. Main then dispatches
 * on --type: renderers run a SubProcess or WcfEnabledSubProcess, and other types go to
 * SubProcess.ExecuteProcess. With --cefsharpexitsub, a background task ends this process about one
 * second after the host process exits.
 */
using CefSharp.BrowserSubprocess.Internals;
using CefSharp.Internals;

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;

namespace CefSharp.BrowserSubprocess
{
    public class Program
    {
        public enum SizeUnits
        {
            Byte, KB, MB, GB
        }

        public static int Main(string[] args)
        {
            // The log text collects every step until it is written out near the end, with one
            // argument per line.
            var result = $"BrowserSubprocess [PID:{Process.GetCurrentProcess().Id}] starting up with command line: {String.Join("\n", args)}";
            result += "\n\n";

            var perMonitorDpiArg = CommandLineArgsParser.HasArgument(args, "--enable-per-monitor-dpi");

            // Without --enable-per-monitor-dpi the process falls back to system-wide DPI
            // awareness.
            Win32.PROCESS_DPI_AWARENESS awareness = (perMonitorDpiArg) ? 
                Win32.PROCESS_DPI_AWARENESS.Process_Per_Monitor_DPI_Aware : 
                Win32.PROCESS_DPI_AWARENESS.Process_System_DPI_Aware; 
            // A non-Ok HResult is only logged, and only an exception triggers the
            // EnableHighDPISupport fallback.
            try
            {
                var success = Win32.SetProcessDpiAwareness(awareness);
                result += (success == Win32.HResult.Ok) ? "Successfully set DPI Awareness to mode " : "Failed to set DPI Awareness to mode ";
                result += awareness;
            }
            catch (Exception e)
            {
                result += "Failed to set DPI Awareness to mode " + awareness + ". Following Exception occurred: " + e.Message + " Use fallback and call CefEnableHighDPISupport";
                // Fallback on the PInvoke
                SubProcess.EnableHighDPISupport();
            }

            var secureDllLoading = CommandLineArgsParser.HasArgument(args, "--secure-dll-loading-for-chromium");

            if (secureDllLoading)
            {
                var trustedWindowsDirs = new List<string>();

                // The log lines below read this list by index 0 to 4, so the order of these Add
                // calls must stay as it is.
                trustedWindowsDirs.Add(Environment.GetFolderPath(Environment.SpecialFolder.Windows)); // SYSROOT
                trustedWindowsDirs.Add(Environment.ExpandEnvironmentVariables("%ProgramW6432%")); // ProgramFiles   
                trustedWindowsDirs.Add(Environment.ExpandEnvironmentVariables("%ProgramFiles(x86)%")); // ProgramFiles(x86)   
                trustedWindowsDirs.Add(Environment.GetFolderPath(Environment.SpecialFolder.System)); // System   
                trustedWindowsDirs.Add(Environment.GetFolderPath(Environment.SpecialFolder.SystemX86)); // System(x86)

                result += "\nWhite list of windows system directories: \n";
                result += " - Windows (SYSROOT): " + trustedWindowsDirs[0] + "\n";
                result += " - ProgramFiles: " + trustedWindowsDirs[1] + "\n";
                result += " - ProgramFiles(x86): " + trustedWindowsDirs[2] + "\n";
                result += " - System: " + trustedWindowsDirs[3] + "\n";
                result += " - System(x86): " + trustedWindowsDirs[4] + "\n";

                var path = Environment.GetEnvironmentVariable("PATH", EnvironmentVariableTarget.Process);
                if (!string.IsNullOrEmpty(path))
                {
                    result += "\nInitial PATH variable for the current process:\n";
                    result += path;

                    result += "\n\nFiltering the initial PATH variable:\n";

                    // Entries are matched case-insensitively by prefix against the trusted
                    // folders. For example, "C:\Windows;D:\Tools;C:\Windows\System32" becomes
                    // "C:\Windows;C:\Windows\System32", and D:\Tools is logged as Not Secure. An
                    // empty entry from a trailing ';' matches no folder and is dropped.
                    var path_dirs = path.Split(';');
                    var updatedPathVar = "";
                    foreach (var path_dir in path_dirs)
                    {
                        var secure = false;
                        foreach (var trusted in trustedWindowsDirs)
                        {
                            if (path_dir.ToLower().StartsWith(trusted.ToLower()))
                            {
                                secure = true;
                            }
                        }
                        if (secure)
                        {
                            // The separator is added only between kept entries, so the result
                            // never starts with ';'.
                            if (!string.IsNullOrEmpty(updatedPathVar))
                            {
                                updatedPathVar += ";";
                            }
                            updatedPathVar += path_dir;
                        }
                        else
                        {
                            result += " => Not Secure: " + path_dir + "\n";
                        }
                    }

                    // Only the PATH of this process changes, and it changes before any subprocess
                    // code runs.
                    Environment.SetEnvironmentVariable("PATH", updatedPathVar, EnvironmentVariableTarget.Process);

                }
                else
                {
                    result += "\n\nPath variable for the current process is empty. Set the default root and program directories as Path variable";
                    // If PATH is empty, it is built from the five folders joined by ';'.
                    var secure = Environment.GetFolderPath(Environment.SpecialFolder.Windows);
                    secure += ";" + Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);
                    secure += ";" + Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86);
                    secure += ";" + Environment.GetFolderPath(Environment.SpecialFolder.System);
                    secure += ";" + Environment.GetFolderPath(Environment.SpecialFolder.SystemX86);

                    Environment.SetEnvironmentVariable("PATH", secure, EnvironmentVariableTarget.Process);
                }
            }

            // The final PATH is logged whether or not filtering took place.
            result += "\nPATH variable for the current process:\n";
            result += Environment.GetEnvironmentVariable("PATH", EnvironmentVariableTarget.Process);
            result += "\n";

            Process proc = Process.GetCurrentProcess();
            long memsize;

            memsize = proc.VirtualMemorySize64;
            // ByteCalc turns the byte counts into megabytes with two decimals.
            result += "VirtualMemorySize: " + Program.ByteCalc(memsize, Program.SizeUnits.MB)+"\n";
            memsize = proc.PrivateMemorySize64;
            result += "PrivateMemorySize: " + Program.ByteCalc(memsize, Program.SizeUnits.MB)+"\n";

            Console.WriteLine(result);
            SubProcess.Trace = result;

            var type = CommandLineArgsParser.GetArgumentValue(args, "--type");

            var parentProcessId = -1;
            if (type != "crashpad-handler")// crashpad sub process does not have a host-process-id  parameter
            {
                // For every type except crashpad-handler, the value must parse as an int, or
                // int.Parse throws before any subprocess starts.
                parentProcessId = int.Parse(CommandLineArgsParser.GetArgumentValue(args, "--host-process-id"));
                if (CommandLineArgsParser.HasArgument(args, "--cefsharpexitsub"))
                {
                    // LongRunning gives the watcher its own thread, because it blocks in
                    // WaitForExit for as long as the host lives.
                    Task.Factory.StartNew(() => AwaitParentProcessExit(parentProcessId), TaskCreationOptions.LongRunning);
                }
            }

            int exitCode;

            if (type == "renderer")
            {
                var wcfEnabled = CommandLineArgsParser.HasArgument(args, "--wcf-enabled");
                // Only the WCF variant receives the host process id.
                var process = wcfEnabled ? new WcfEnabledSubProcess(parentProcessId, args) : new SubProcess(args);

                // The using block disposes the subprocess after Run returns or throws.
                using (process)
                {
                    exitCode = process.Run();
                }
            }
            else
            {
                exitCode = SubProcess.ExecuteProcess(args);
            }

            return exitCode;
        }

        /// <summary>
        /// The enum position is the power of 1024: Byte=0, KB=1, MB=2, GB=3. For example, 1,572,864
        /// bytes in MB gives 1572864 / 1048576 = 1.5, formatted as "1.50" with the current
        /// culture's decimal separator.
        /// </summary>
        public static string ByteCalc(long value, SizeUnits unit)
        {
            return (value / Math.Pow(1024, (int)unit)).ToString("0.00");
        }

        /// <summary>
        /// If the host process is already gone, GetProcessById throws, the empty catch swallows it,
        /// and the exit still follows after the delay.
        /// </summary>
        private async static void AwaitParentProcessExit(int parentProcessId)
        {
            try
            {
                var process = Process.GetProcessById(parentProcessId);
                process.WaitForExit();
            }
            catch (Exception)
            {
            }

            await Task.Delay(1000);

            // Environment.Exit ends the whole process with code 0, even while Run is still
            // executing on the main thread.
            Environment.Exit(0);
        }
    }
}
