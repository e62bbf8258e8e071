namespace dramevel.nw.nwbc.util.trace
{
    using System;
    using System.Diagnostics;
    using System.Globalization;
    using System.IO;
    using System.Text;
    using System.Threading;

    /// <summary>
    /// The trace file behind <see cref="Log"/> and <see cref="Footprint"/>: level, folder, file name, line format.
    /// One file per process in the log folder, named after the program, its start time and process id.
    /// </summary>
    public static class LogInfrastructure
    {
        private static readonly object __lock = new object();
        private static string __currentLogFile;

        [ThreadStatic]
        private static int __indent;

        /// <summary>Raised for each exception written to the trace: the time, the text written with it, the exception.</summary>
        public static event Action<DateTime, string, Exception> LoggedException;

        internal static void OnLoggedException(string text, Exception ex) => LoggedException?.Invoke(DateTime.Now, text, ex);

        /// <summary>Messages above this level are not written (Off writes nothing).</summary>
        public static TraceLevel TraceLevel { get; set; } = TraceLevel.Warning;

        /// <summary>The current time as the trace writes it.</summary>
        public static string Time
        {
            get { return FormatTime(DateTime.Now); }
        }

        public static string FormatTime(DateTime time)
        {
            return time.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture);
        }

        /// <summary>The folder of the trace files: Traces in the user's local application data folder of NWBC.</summary>
        public static string GetLogFolder()
        {
            return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "NWBC", "Traces");
        }

        /// <summary>The trace file of this process (created on the first written line).</summary>
        public static string GetCurrentLogFile()
        {
            lock (__lock)
            {
                if (__currentLogFile == null)
                {
                    string program = Path.GetFileNameWithoutExtension(SystemUtil.GetMainAssembly().Location);
                    using (var process = Process.GetCurrentProcess())
                    {
                        __currentLogFile = Path.Combine(GetLogFolder(),
                            program + "_" + DateTime.Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) + "_" + process.Id + ".log");
                    }
                }
                return __currentLogFile;
            }
        }

        /// <summary>Name of the current thread, or its managed id when it has none.</summary>
        public static string GetThreadName()
        {
            var thread = Thread.CurrentThread;
            return thread.Name ?? ("#" + thread.ManagedThreadId);
        }

        internal static void IncrementIndent()
        {
            __indent++;
        }

        internal static void DecrementIndent()
        {
            if (__indent > 0)
            {
                __indent--;
            }
        }

        internal static bool IsEnabled(TraceLevel level)
        {
            return level != TraceLevel.Off && level <= TraceLevel;
        }

        /// <summary>Writes one line if <paramref name="level"/> is enabled; a trace that cannot be written is dropped.</summary>
        internal static void Write(TraceLevel level, string ambit, string text)
        {
            if (!IsEnabled(level))
            {
                return;
            }
            var line = new StringBuilder();
            line.Append(Time).Append(' ').Append(LevelTag(level)).Append(" [").Append(GetThreadName()).Append("] ");
            if (ambit != null)
            {
                line.Append('{').Append(ambit).Append("} ");
            }
            line.Append(' ', __indent * 2).Append(text);
            lock (__lock)
            {
                try
                {
                    string file = GetCurrentLogFile();
                    Directory.CreateDirectory(Path.GetDirectoryName(file));
                    File.AppendAllText(file, line.ToString() + Environment.NewLine, new UTF8Encoding(false));
                }
                catch (IOException)
                {
                }
                catch (UnauthorizedAccessException)
                {
                }
            }
        }

        private static string LevelTag(TraceLevel level)
        {
            switch (level)
            {
                case TraceLevel.Error: return "ERROR";
                case TraceLevel.Warning: return "WARN ";
                case TraceLevel.Info: return "DEBUG";
                default: return "VERB ";
            }
        }
    }
}
