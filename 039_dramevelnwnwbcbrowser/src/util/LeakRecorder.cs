namespace dramevel.nw.nwbc.browser.util
{
    using dramevel.nw.nwbc.util.trace;

    /// <summary>Reports resources (event handlers) that were never released, to the trace.</summary>
    internal static class LeakRecorder
    {
        public static void ReportLeak(params object[] parts)
        {
            var line = new object[parts.Length + 1];
            line[0] = "Leak: ";
            parts.CopyTo(line, 1);
            Log.Warn(line);
        }
    }
}
