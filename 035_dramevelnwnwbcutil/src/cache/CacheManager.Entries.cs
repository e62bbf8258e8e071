namespace dramevel.nw.nwbc.util.cache
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.Linq;
    using System.Security.Cryptography;
    using System.Text;
    using System.Xml.Serialization;
    using dramevel.nw.nwbc.util.trace;

    /// <summary>What a cached file holds.</summary>
    public enum NWBCCacheType
    {
        MAIN,
        THEME,
        IMAGE,
    }

    /// <summary>One cached file: its key, the server's time stamp of the content and when it expires (yyyyMMddHHmmss).</summary>
    public class NWBCCacheEntry
    {
        public string id;
        public string fileName;
        public string serverTimeStamp;
        public string expirationDate;
        public NWBCCacheType type;

        public bool IsExpired(DateTime now) =>
            DateTime.TryParseExact(expirationDate, "yyyyMMddHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime expires) && expires < now;
    }

    /// <summary>
    /// The cached files of a cache folder with their index (index.xml in the folder): entries by key; an expired
    /// entry counts as missing.
    /// </summary>
    public partial class CacheManager
    {
        private const string IndexFile = "index.xml";
        private readonly Dictionary<string, NWBCCacheEntry> _entries = new Dictionary<string, NWBCCacheEntry>();

        private string IndexPath => Path.Combine(PathToStorage, IndexFile);

        /// <summary>Reads the index of the folder (an unreadable index leaves the cache empty).</summary>
        public void LoadCache()
        {
            lock (_entries)
            {
                _entries.Clear();
                if (!File.Exists(IndexPath))
                {
                    return;
                }
                try
                {
                    using (var stream = File.OpenRead(IndexPath))
                    {
                        foreach (var entry in (NWBCCacheEntry[])new XmlSerializer(typeof(NWBCCacheEntry[])).Deserialize(stream))
                        {
                            _entries[entry.id] = entry;
                        }
                    }
                }
                catch (Exception e)
                {
                    Log.LogException(e, "Cache index unreadable: ", IndexPath);
                }
            }
        }

        /// <summary>Writes the index.</summary>
        public void SaveAll()
        {
            lock (_entries)
            {
                Directory.CreateDirectory(PathToStorage);
                using (var stream = File.Create(IndexPath))
                {
                    new XmlSerializer(typeof(NWBCCacheEntry[])).Serialize(stream, _entries.Values.ToArray());
                }
            }
        }

        /// <summary>The entry of the key; null when there is none or it expired.</summary>
        public NWBCCacheEntry GetCacheEntry(string id)
        {
            lock (_entries)
            {
                return id != null && _entries.TryGetValue(id, out var entry) && !entry.IsExpired(DateTime.Now) ? entry : null;
            }
        }

        /// <summary>The full path of the entry's file (entries keep it full; a bare name is taken in the cache folder).</summary>
        public string GetFileName(NWBCCacheEntry entry) => entry == null ? null : Path.Combine(PathToStorage, entry.fileName);

        public bool IsCacheFileExistsForEntry(NWBCCacheEntry entry) => entry != null && File.Exists(GetFileName(entry));

        /// <summary>Stores the text as the entry's file (named after its key, with the extension) and returns the file's path.</summary>
        public string AddContent(NWBCCacheEntry entry, string extension, string content, bool saveIndex) =>
            AddContent(entry, extension, Encoding.UTF8.GetBytes(content ?? ""), saveIndex);

        public string AddContent(NWBCCacheEntry entry, string extension, byte[] content, bool saveIndex)
        {
            using (var sha = SHA1.Create())
            {
                entry.fileName = Path.Combine(PathToStorage, string.Concat(sha.ComputeHash(Encoding.UTF8.GetBytes(entry.id)).Select(b => b.ToString("x2"))) + extension);
            }
            Directory.CreateDirectory(PathToStorage);
            File.WriteAllBytes(GetFileName(entry), content);
            lock (_entries)
            {
                _entries[entry.id] = entry;
            }
            if (saveIndex)
            {
                SaveAll();
            }
            return GetFileName(entry);
        }
    }

    public static partial class CacheManagerFactory
    {
        /// <summary>The cache manager of the type, its index read first when <paramref name="loadCache"/>.</summary>
        public static CacheManager GetCacheManager(CacheManagerType type, bool loadCache)
        {
            CacheManager manager = GetCacheManager(type);
            if (loadCache)
            {
                manager.LoadCache();
            }
            return manager;
        }
    }
}
