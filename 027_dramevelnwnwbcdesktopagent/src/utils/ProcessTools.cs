/*
 * Finds, identifies and starts the desktop agent process. Process lookup goes through
 * GetProcessesByName, which under Mono falls back to scanning the command lines of mono hosts, and
 * both CheckIfAProcessIsRunning and GetProcessId build on it. StartProcess launches the executable
 * whose path GetExePath builds next to the running assembly.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.desktopagent.utils
{
    public class ProcessTools
    {

        public const String ProcessName = "NwbcDesktopAgent";
        public const String DESKTOP_AGENT_NAME = ProcessName;

        public static bool CheckIfAProcessIsRunning(String processname)
        {
	        return GetProcessesByName(processname).Length > 0;
        }

        /// <summary>
        /// Under Mono a program runs as a mono process, so there it is also found as the mono process whose
        /// command line runs <c>processname.exe</c>.
        /// </summary>
        private static Process[] GetProcessesByName(String processname)
        {
            Process[] processes = Process.GetProcessesByName(processname);
            // The Mono fallback runs only when the native lookup found nothing and the Mono
            // runtime type is present.
            if (processes.Length > 0 || Type.GetType("Mono.Runtime") == null)
            {
                return processes;
            }
            return Process.GetProcessesByName("mono-sgen").Concat(Process.GetProcessesByName("mono"))
                          .Where(p => RunsProgram(p.Id, processname + ".exe")).ToArray();
        }

        private static bool RunsProgram(int pid, String exeName)
        {
            try
            {
                // /proc/<pid>/cmdline holds NUL-separated arguments; for
                // "mono\0/opt/a/NwbcDesktopAgent.exe\0-x" the first argument ending in .exe is
                // "/opt/a/NwbcDesktopAgent.exe", whose file name matches.
                String program = File.ReadAllText("/proc/" + pid + "/cmdline").Split('\0').FirstOrDefault(arg => arg.EndsWith(".exe"));
                return program != null && Path.GetFileName(program) == exeName;
            }
            catch (Exception)
            {
                // An unreadable cmdline, for example because the process has exited or /proc does
                // not exist, counts as no match.
                return false;
            }
        }

        public static int GetCurrentProcessId()
        {
	        Process me = Process.GetCurrentProcess();
	        return me.Id;
        }
        
        public static int GetProcessId(String processname)
        {
	        int pid = -1;
	        Process[] allProcessesWithDesiredName = GetProcessesByName(processname);
	        // Zero matches and several matches both give -1, so two running agents report no id.
	        if (allProcessesWithDesiredName.Length == 1)
	        {
		        pid = allProcessesWithDesiredName[0].Id;
	        }
	        return pid;
        }

        public static String GetExePath()
        {
	        String nwbcProcessExePath = null;
	        String assemblyLocation = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
	        if (assemblyLocation != null)
	        {
		        // The file is not checked for existence; only a null assembly directory leaves the
		        // path null.
		        nwbcProcessExePath = Path.Combine(assemblyLocation, ProcessName + ".exe");

                Log.Verbose("Path of NwbcDesktopAgent.exe is ", nwbcProcessExePath);
	        }

	        if (String.IsNullOrEmpty(nwbcProcessExePath))
	        {
                Log.Verbose("Exe path of NwbcDesktopAgent not found. Could not use NwbcDesktopAgent.");
	        }

	        return nwbcProcessExePath;
        }

        public static int StartProcess()
        {
	        using (Footprint footprint = new Footprint(null, "exe = ", ProcessName + ".exe"))
	        {
		        try
		        {
			        // Started from the folder of this assembly (GetExePath), with UseShellExecute
			        // off: Mono does not look up a bare file name in the application directory.
			        ProcessStartInfo definition = new ProcessStartInfo(GetExePath());
			        definition.UseShellExecute = false;
			        definition.CreateNoWindow = true;
			        Process nda = Process.Start(definition);
			        footprint.SetResult(nda.Id);
			        return nda.Id;
		        }
		        catch (Exception e)
		        {
			        Log.LogException(e, "Try to start " + ProcessName + ".exe");
			        footprint.SetResult(-1);
			        // Any failure, including a null path from GetExePath, is logged and recorded
			        // in the footprint as -1.
			        return -1;
		        }
	        }
        }
    }
}
