namespace dramevel.nw.nwbc.util
{
    using System;
    using System.Diagnostics;
    using System.Reflection;
    using System.Security.Cryptography;
    using System.Threading;
    using dramevel.nw.nwbc.util.trace;

    /// <summary>
    /// Process, thread and assembly helpers.
    /// </summary>
    public static partial class SystemUtil
    {
        /// <summary>The assembly of the running program (the entry assembly, else this one).</summary>
        public static Assembly GetMainAssembly()
        {
            return Assembly.GetEntryAssembly() ?? typeof(SystemUtil).Assembly;
        }

        /// <summary>
        /// Starts a file, program or URL through the shell; arguments are joined with spaces. Failures are only
        /// logged. Returns the started process or null.
        /// </summary>
        public static Process StartProcessWithoutExceptions(string fileName, params string[] arguments)
        {
            string joined = string.Join(" ", arguments ?? new string[0]);
            using (new Footprint(null, fileName, " ", joined))
            {
                try
                {
                    return Process.Start(new ProcessStartInfo(fileName, joined) { UseShellExecute = true });
                }
                catch (Exception ex)
                {
                    Log.LogException(ex, "Failed to start process: " + fileName);
                    return null;
                }
            }
        }

        public static System.Threading.Tasks.Task<Process> StartProcessWithoutExceptionsAsync(string fileName, params string[] arguments)
        {
            return System.Threading.Tasks.Task.Run(() => StartProcessWithoutExceptions(fileName, arguments));
        }

        /// <summary>Names the current thread (for the trace) if it has no name yet.</summary>
        public static void MarkThread(string name)
        {
            if (Thread.CurrentThread.Name == null)
            {
                Thread.CurrentThread.Name = name;
            }
        }

        /// <summary>A non-negative random number from a cryptographic source.</summary>
        public static int RandomValue()
        {
            var bytes = new byte[4];
            using (var rng = RandomNumberGenerator.Create())
            {
                rng.GetBytes(bytes);
            }
            return BitConverter.ToInt32(bytes, 0) & int.MaxValue;
        }

        public static void GarbageCollect()
        {
            GC.Collect();
            GC.WaitForPendingFinalizers();
            GC.Collect();
        }
    }
}
