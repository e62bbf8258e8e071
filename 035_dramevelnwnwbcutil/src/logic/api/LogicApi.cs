using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.logic.api
{
    /// <summary>When settings are written: the scopes Settings.Persist takes (SaveAll writes every changed scope).</summary>
    public static class WriteEvent
    {
        public const string SaveAll = "SaveAll";
    }

    /// <summary>Debug traces of the shell.</summary>
    public static class NwbcDebug
    {
        /// <summary>Steps in the life of a shell window.</summary>
        public enum WinLifecycle
        {
            Create,
            Show,
            Focus,
            Hide,
            Close
        }

        /// <summary>Traces a step in the life of a window (described by the caller).</summary>
        public static void LogWindowLifecycle(WinLifecycle step, string window)
        {
            Log.Verbose("Window ", step.ToString(), ": ", window);
        }
    }
}
