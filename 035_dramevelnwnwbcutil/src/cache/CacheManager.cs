namespace dramevel.nw.nwbc.util.cache
{
    using System;
    using System.Collections.Generic;
    using System.IO;

    /// <summary>The caches of the program, each a folder of its own under <see cref="CacheManagerFactory.CacheLocation"/>.</summary>
    public enum CacheManagerType
    {
        Chromium,
        Edge,
        TAGGING,
        ThemeCache,
        ThemeAssetsCache,
    }

    /// <summary>One cache folder.</summary>
    public partial class CacheManager
    {
        public CacheManager(CacheManagerType type, string pathToStorage)
        {
            Type = type;
            PathToStorage = pathToStorage;
        }

        public CacheManagerType Type { get; }

        /// <summary>The folder of this cache (created on first use).</summary>
        public string PathToStorage { get; }
    }

    /// <summary>Hands out the one cache manager of each type.</summary>
    public static partial class CacheManagerFactory
    {
        private static readonly Dictionary<CacheManagerType, CacheManager> __managers = new Dictionary<CacheManagerType, CacheManager>();

        /// <summary>The root of all caches: Cache in the user's local application data folder of NWBC.</summary>
        public static string CacheLocation { get; set; } =
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "NWBC", "Cache");

        public static CacheManager GetCacheManager(CacheManagerType type)
        {
            lock (__managers)
            {
                if (!__managers.TryGetValue(type, out var manager))
                {
                    string path = Path.Combine(CacheLocation, type.ToString());
                    Directory.CreateDirectory(path);
                    manager = new CacheManager(type, path);
                    __managers.Add(type, manager);
                }
                return manager;
            }
        }

        /// <summary>The user data folder of the Edge browser control.</summary>
        public static string InitEdgeCache()
        {
            return GetCacheManager(CacheManagerType.Edge).PathToStorage;
        }
    }
}
