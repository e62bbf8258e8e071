namespace dramevel.nw.nwbc.util.trace
{
    using System;
    using System.Diagnostics;
    using System.Text;

    /// <summary>
    /// The trace of the NWBC parts. Each call takes any number of parts that are concatenated into one line;
    /// Debug is written at TraceLevel.Info.
    /// </summary>
    public static class Log
    {
        public static void Verbose(params object[] parts)
        {
            Write(TraceLevel.Verbose, null, parts);
        }

        public static void Debug(params object[] parts)
        {
            Write(TraceLevel.Info, null, parts);
        }

        public static void Warn(params object[] parts)
        {
            Write(TraceLevel.Warning, null, parts);
        }

        public static void Error(params object[] parts)
        {
            Write(TraceLevel.Error, null, parts);
        }

        /// <summary>Writes the exception with its stack trace and inner exceptions at error level.</summary>
        public static void LogException(Exception ex, params object[] parts)
        {
            WriteException(null, ex, parts);
        }

        public static void IncrementIndent()
        {
            LogInfrastructure.IncrementIndent();
        }

        public static void DecrementIndent()
        {
            LogInfrastructure.DecrementIndent();
        }

        internal static void Write(TraceLevel level, string ambit, object[] parts)
        {
            if (LogInfrastructure.IsEnabled(level))
            {
                LogInfrastructure.Write(level, ambit, Concat(parts));
            }
        }

        internal static void WriteException(string ambit, Exception ex, object[] parts)
        {
            if (LogInfrastructure.IsEnabled(TraceLevel.Error))
            {
                LogInfrastructure.Write(TraceLevel.Error, ambit, Concat(parts) + " - Exception: " + ex);
                LogInfrastructure.OnLoggedException(Concat(parts), ex);
            }
        }

        internal static string Concat(object[] parts)
        {
            if (parts == null)
            {
                return "(null)";
            }
            var sb = new StringBuilder();
            foreach (object part in parts)
            {
                var list = part as System.Collections.IEnumerable;
                if (list != null && !(part is string))
                {
                    // Arrays and lists are written element by element: [a, b].
                    sb.Append('[');
                    string separator = "";
                    foreach (object item in list)
                    {
                        sb.Append(separator).Append(item ?? "(null)");
                        separator = ", ";
                    }
                    sb.Append(']');
                }
                else
                {
                    sb.Append(part ?? "(null)");
                }
            }
            return sb.ToString();
        }
    }

    /// <summary>
    /// The trace of one code ambit (a class of the util.trace.ambit.Ambits namespace or a part's own Ambits): the same
    /// as <see cref="Log"/>, with the ambit named in each line, and silent while the ambit is switched off
    /// (<see cref="ambit.AmbitManager"/>).
    /// </summary>
    public static class Log<TAmbit>
    {
        private static readonly string __name = typeof(TAmbit).Name;


        public static void Verbose(params object[] parts)
        {
            Write(TraceLevel.Verbose, parts);
        }

        public static void Debug(params object[] parts)
        {
            Write(TraceLevel.Info, parts);
        }

        public static void Warn(params object[] parts)
        {
            Write(TraceLevel.Warning, parts);
        }

        public static void Error(params object[] parts)
        {
            Write(TraceLevel.Error, parts);
        }

        public static void LogException(Exception ex, params object[] parts)
        {
            if (LogInfrastructure.IsEnabled(TraceLevel.Error) && ambit.AmbitManager.IsLogActive(typeof(TAmbit)))
            {
                Log.WriteException(__name, ex, parts);
            }
        }

        private static void Write(TraceLevel level, object[] parts)
        {
            if (LogInfrastructure.IsEnabled(level) && ambit.AmbitManager.IsLogActive(typeof(TAmbit)))
            {
                Log.Write(level, __name, parts);
            }
        }
    }
}
