namespace dramevel.nw.nwbc.util.cookiestore
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Net;

    /// <summary>
    /// What the browser controls need of the cookie handler: the cookies the IE engine's interceptor (or a browser in
    /// another process) saw being set go into the program's store, and the cookies of the store that a browser lacks
    /// for a url.
    /// </summary>
    public partial class CookieHandler
    {
        /// <summary>Whether the Set-Cookie headers the HTTP interceptor reports are taken into the store.</summary>
        public bool IsHttpInterceptionStarted { get; private set; }

        public void StartHttpInterception()
        {
            IsHttpInterceptionStarted = true;
        }

        /// <summary>Takes the Set-Cookie headers (one per line) of a response from <paramref name="url"/> into the store <paramref name="storeId"/>.</summary>
        public void OnExternalResponse(string storeId, string url, string cookieHeaders)
        {
            var store = _internalStore.GetCookieStore(storeId);
            if (store == null || string.IsNullOrEmpty(cookieHeaders))
            {
                return;
            }
            var uri = new Uri(url);
            foreach (var header in cookieHeaders.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries))
            {
                store.Add(uri, ParseCookie(uri, header), header);
                OnCookieAdded(url, header);
            }
        }

        /// <summary>The stored cookies for <paramref name="url"/> that are not among <paramref name="presentCookies"/> with the same value.</summary>
        public List<Cookie> GetMissingOrChangedCookiesForUrl(Uri url, List<Cookie> presentCookies)
        {
            return _internalStore.GetCookiesForUrl(url)
                .Where(cookie => presentCookies == null || !presentCookies.Any(p => p.Name == cookie.Name && p.Value == cookie.Value))
                .ToList();
        }
    }

    public partial class CookieStore
    {
        public string ID => Id;

        internal IEnumerable<Cookie> GetCookiesForUrl(Uri url)
        {
            return (GetCookieDatasForUrl(url) ?? new List<ICookieData>()).Select(data => ((CookieData)data).Cookie);
        }
    }
}
