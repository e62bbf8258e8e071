namespace dramevel.nw.nwbc.util
{
    using System;
    using dramevel.nw.nwbc.util.trace;

    /// <summary>
    /// Helpers that mark deliberate decisions in the code: swallowed exceptions, unused objects, open work.
    /// </summary>
    public static class DebugUtil
    {
        /// <summary>An exception that is expected and ignored: written to the trace at debug level only.</summary>
        public static void IgnoreException(Exception ex, params object[] context)
        {
            Log.Debug("Ignored exception ", ex == null ? "(null)" : ex.GetType().Name + ": " + ex.Message, " - ", string.Concat(context ?? new object[0]));
        }

        public static void PreventCompilerWarningForUnusedObject(object o)
        {
        }

        public static void Todo_NotYetImplemented(params object[] context)
        {
            Log.Warn("Not yet implemented: ", string.Concat(context ?? new object[0]));
        }
    }
}
