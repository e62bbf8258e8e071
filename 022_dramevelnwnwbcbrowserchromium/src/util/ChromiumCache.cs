using System;
using System.IO;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.util.cache;

namespace dramevel.nw.nwbc.browser.chromium.util
{
    /// <summary>
    /// Picks the cache folder of this process. Two processes cannot share one Chromium cache: while another holds the
    /// primary folder, a parallel one ("a_1", "a_2", ... appended) is used, unless parallel caches are disabled.
    /// </summary>
    internal static class ChromiumCache
    {
        private const string LockFileName = "nwbc.lock";

        /// <summary>Kept open for the life of the process: it marks the folder as in use.</summary>
        private static FileStream _lock;

        public static string ActualPathToStorage(ChromiumParallelCacheMode mode, out bool primaryLocked)
        {
            string primary = CacheManagerFactory.GetCacheManager(CacheManagerType.Chromium).PathToStorage;
            primaryLocked = !TryLock(primary);
            if (!primaryLocked || mode == ChromiumParallelCacheMode.Disabled)
            {
                return primary;
            }
            for (int i = 1; ; i++)
            {
                string parallel = primary + "a_" + i;
                if (TryLock(parallel))
                {
                    return parallel;
                }
            }
        }

        private static bool TryLock(string path)
        {
            if (_lock != null && Path.GetDirectoryName(_lock.Name) == Path.GetFullPath(path))
            {
                return true;
            }
            try
            {
                Directory.CreateDirectory(path);
                _lock = new FileStream(Path.Combine(path, LockFileName), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None);
                return true;
            }
            catch (IOException)
            {
                return false;
            }
            catch (UnauthorizedAccessException)
            {
                return false;
            }
        }
    }
}
