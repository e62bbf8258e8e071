namespace dramevel.nw.nwbc.browser.util
{
    using System;
    using System.Threading;
    /// <summary>
    /// Object with unique numeric ID allowing for easy recognition in a debug log
    /// </summary>
    public class IdHolder
    {
        private static int __nextFreeId;
        /// <summary>
        /// Interlocked gives each instance a distinct id across threads, starting at 1.
        /// </summary>
        protected readonly int _id = Interlocked.Increment(ref __nextFreeId);
    }
} // namespace
