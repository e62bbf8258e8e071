using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.desktopagent.utils
{
    public class ProcessTools
    {

        public const String ProcessName = "NwbcDesktopAgent";

        public static bool CheckIfAProcessIsRunning(String processname)
        {
	        // Matches by name without the ".exe" extension, for example ProcessName, and counts
	        // processes in any session.
	        return Process.GetProcessesByName(processname).Length > 0;
        }

        public static int GetCurrentProcessId()
        {
	        Process me = Process.GetCurrentProcess();
	        return me.Id;
        }
        
        public static int GetProcessId(String processname)
        {
	        int pid = -1;
	        Process[] allProcessesWithDesiredName = Process.GetProcessesByName(processname);
	        // Returns a PID only when exactly one process matches; none or several both give -1.
	        if (allProcessesWithDesiredName.Length == 1)
	        {
		        pid = allProcessesWithDesiredName[0].Id;
	        }
	        return pid;
        }

        public static String GetExePath()
        {
	        String nwbcProcessExePath = null;
	        // The exe is expected next to the executing assembly, not in the working directory.
	        String assemblyLocation = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
	        if (assemblyLocation != null)
	        {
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
			        // Started by bare file name with UseShellExecute off, so it is resolved from
			        // the application directory, the current directory or PATH rather than from
			        // GetExePath.
			        ProcessStartInfo definition = new ProcessStartInfo(ProcessName + ".exe");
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
			        // -1 signals failure to callers, matching GetProcessId's not-found value.
			        return -1;
		        }
	        }
        }
    }
}
