using System;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util.cache;

namespace dramevel.nw.nwbc.uiutil.api
{
    /// <summary>Contents fetched from a back end's web services, kept in the local caches.</summary>
    public static partial class WebServiceUtil
    {
        /// <summary>
        /// Keeps <paramref name="content"/> under the key in the cache of the type for <paramref name="months"/>
        /// months; a kept file with the same server time stamp is reused. Returns the path of the cached file.
        /// </summary>
        public static string UpdateCache(string content, string cacheKey, string timeStamp, CacheManagerType type, int months, NWBCCacheType entryType, Connection connection)
        {
            CacheManager cacheManager = CacheManagerFactory.GetCacheManager(type, true);
            NWBCCacheEntry entry = cacheManager.GetCacheEntry(cacheKey);
            string expires = DateTime.Now.AddMonths(months).ToString("yyyyMMddHHmmss");
            string fileName;
            if (entry == null || !cacheManager.IsCacheFileExistsForEntry(entry) || timeStamp != entry.serverTimeStamp)
            {
                entry = new NWBCCacheEntry { id = cacheKey, serverTimeStamp = timeStamp, type = entryType, expirationDate = expires };
                fileName = cacheManager.AddContent(entry, "", content, false);
            }
            else
            {
                entry.type = entryType;
                entry.expirationDate = expires;
                fileName = cacheManager.GetFileName(entry);
            }
            cacheManager.SaveAll();
            return fileName;
        }
    }
}
