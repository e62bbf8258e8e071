namespace dramevel.nw.nwbc.util.LogParser
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using dramevel.nw.nwbc.util.trace;

    /// <summary>
    /// Filters a trace file to its errors and warnings: an entry is a line that starts with the trace's time stamp,
    /// with the lines after it that have none (exception texts, stack traces).
    /// </summary>
    public class LogParser
    {
        private const string TimeFormat = "yyyy-MM-dd HH:mm:ss.fff";

        /// <summary>
        /// Copies <paramref name="logFile"/> to <paramref name="tempFile"/> (the trace may still be written), writes its
        /// error and warning entries to <paramref name="filteredFile"/> and calls <paramref name="whenFiltered"/> (a
        /// delegate without parameters) when done.
        /// </summary>
        public void Parse(string logFile, string tempFile, string filteredFile, Delegate whenFiltered)
        {
            try
            {
                File.Copy(logFile, tempFile, true);
                File.WriteAllLines(filteredFile, Filter(File.ReadAllLines(tempFile)));
                File.Delete(tempFile);
            }
            catch (Exception e)
            {
                Log.LogException(e, "Could not filter the trace file ", logFile);
                return;
            }
            whenFiltered?.DynamicInvoke();
        }

        /// <summary>The lines of the error and warning entries of a trace.</summary>
        public static IEnumerable<string> Filter(IEnumerable<string> lines)
        {
            bool keep = false;
            foreach (string line in lines)
            {
                DateTime time;
                if (line.Length > TimeFormat.Length
                    && DateTime.TryParseExact(line.Substring(0, TimeFormat.Length), TimeFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out time))
                {
                    string level = line.Substring(TimeFormat.Length + 1);
                    keep = level.StartsWith("ERROR", StringComparison.Ordinal) || level.StartsWith("WARN", StringComparison.Ordinal);
                }
                if (keep)
                {
                    yield return line;
                }
            }
        }
    }
}
