/*
 * Checks that CacheManager persists entries through its index and drops expired ones on reload. It
 * also checks that CookieHandler transactions undo or keep the cookies added inside them.
 */
using System;
using System.IO;
using dramevel.nw.nwbc.util.cache;
using dramevel.nw.nwbc.util.cookiestore;
using Xunit;

namespace NwbcUtil.Tests
{
    public class StoreTests
    {
        [Fact]
        public void CachedContentIsFoundAgainFromTheIndexUntilItExpires()
        {
            string folder = Path.Combine(Path.GetTempPath(), "cache-" + Guid.NewGuid());
            var cache = new CacheManager(CacheManagerType.ThemeCache, folder);
            // Expiration dates are written in the yyyyMMddHHmmss form. AddContent returns the path
            // of the stored file.
            string file = cache.AddContent(new NWBCCacheEntry { id = "theme.css", expirationDate = DateTime.Now.AddMonths(1).ToString("yyyyMMddHHmmss") }, ".css", "body{}", false);
            cache.AddContent(new NWBCCacheEntry { id = "old", expirationDate = DateTime.Now.AddDays(-1).ToString("yyyyMMddHHmmss") }, "", "x", true);

            // A second manager on the same folder finds the entries only after LoadCache has read
            // the index.
            var reopened = new CacheManager(CacheManagerType.ThemeCache, folder);
            reopened.LoadCache();
            NWBCCacheEntry entry = reopened.GetCacheEntry("theme.css");

            Assert.Equal(file, reopened.GetFileName(entry));
            Assert.Equal("body{}", File.ReadAllText(file));
            // The entry that expired a day ago is not returned after reloading.
            Assert.Null(reopened.GetCacheEntry("old"));
            Directory.Delete(folder, true);
        }
    
        [Fact]
        public void CookiesOfADiscardedLogonAreTakenBackAndThoseOfACommittedOneStay()
        {
            var url = new Uri("https://host.example.com/app/");
            // CookieHandler.Instance is shared process state, so this store is the one the
            // transactions act on.
            var store = CookieHandler.Instance.GetInternalCookieStore();
            store.Add(url, CookieHandler.ParseCookie(url, "kept=1"), "kept=1");

            CookieHandler.Instance.OpenTransaction();
            store.Add(url, CookieHandler.ParseCookie(url, "logon=2"), "logon=2");
            // Discarding removes the cookie added since OpenTransaction, leaving 1. Committing
            // keeps the next one, giving 2.
            CookieHandler.Instance.DiscardTransaction();
            int afterDiscard = store.GetCookieDatasForUrl(url).Count;
            CookieHandler.Instance.OpenTransaction();
            store.Add(url, CookieHandler.ParseCookie(url, "logon=3"), "logon=3");
            CookieHandler.Instance.CommitTransaction();

            Assert.Equal(1, afterDiscard);
            Assert.Equal(2, store.GetCookieDatasForUrl(url).Count);
        }
    }
}
