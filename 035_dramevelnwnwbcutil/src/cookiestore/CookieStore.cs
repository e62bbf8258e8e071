/*
 * Holds one connection's cookies in a locked list of CookieData records, each holding the cookie
 * plus the effective domain and path it was stored under. Add replaces a cookie with the same
 * identity, or drops it when expired. GetCookieDatasForUrl picks the cookies that match a
 * request's host, path, scheme and lifetime, using IsEqualOrSubDomain for the host test.
 */
namespace dramevel.nw.nwbc.util.cookiestore
{
    using System;
    using System.Collections.Generic;
    using System.Net;

    /// <summary>
    /// An in-memory cookie store of one connection. A cookie is identified by name, domain and path; its domain
    /// defaults to the host that set it. Changed is raised after every add or removal.
    /// </summary>
    public partial class CookieStore : ICookieStore, ICookieStoreInternal
    {
        /// <summary>
        /// Access goes through a lock on the list itself; Changed listeners are called after that
        /// lock is released.
        /// </summary>
        private readonly List<CookieData> _cookies = new List<CookieData>();

        public CookieStore(string id, bool enabled)
        {
            Id = id;
            Enabled = enabled;
        }

        public string Id { get; internal set; }

        public bool Enabled { get; private set; }

        public event EventHandler Changed;

        public void Add(Uri url, Cookie cookie, string responseHeader)
        {
            // The effective domain and path are kept in CookieData, not written back to the
            // Cookie, and matching uses these values. An empty Path, for example, is stored as
            // "/".
            string domain = string.IsNullOrEmpty(cookie.Domain) ? url.Host : cookie.Domain;
            string path = string.IsNullOrEmpty(cookie.Path) ? "/" : cookie.Path;
            lock (_cookies)
            {
                // Identity for replacement is the name compared exactly, the domain ignoring case
                // and the path exactly. So "SID" on ".b.com" and "SID" on "b.com" are two separate
                // entries.
                _cookies.RemoveAll(c => c.Cookie.Name == cookie.Name
                                        && string.Equals(c.Domain, domain, StringComparison.OrdinalIgnoreCase)
                                        && c.Path == path);
                // An expired cookie only removes the earlier entry, which is how a server deletes
                // a cookie.
                if (!cookie.Expired)
                {
                    _cookies.Add(new CookieData(cookie, domain, path));
                }
            }
            // Raised even when nothing was removed or added.
            Changed?.Invoke(this, EventArgs.Empty);
        }

        public ICookieStore GetCookieStore(string id)
        {
            return id == Id ? this : null;
        }

        public List<ICookieData> GetCookieDatasForUrl(Uri url)
        {
            // Null rather than an empty list tells callers the store is disabled; GetCookiesForUrl
            // turns it into an empty sequence.
            if (!Enabled)
            {
                return null;
            }
            var result = new List<ICookieData>();
            lock (_cookies)
            {
                foreach (var data in _cookies)
                {
                    // An Expires of DateTime.MinValue marks a session cookie, which matches until
                    // removed. Secure cookies go only to https urls, and the path check is a plain
                    // ordinal prefix test on the url's path.
                    if (IsEqualOrSubDomain(data.Domain, url.Host)
                        && url.AbsolutePath.StartsWith(data.Path, StringComparison.Ordinal)
                        && (!data.Cookie.Secure || url.Scheme == Uri.UriSchemeHttps)
                        && (data.Cookie.Expires == DateTime.MinValue || data.Cookie.Expires > DateTime.Now))
                    {
                        result.Add(data);
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// True when <paramref name="host"/> is <paramref name="domain"/> or lies below it ("a.b.com" for ".b.com" or "b.com").
        /// </summary>
        public static bool IsEqualOrSubDomain(string domain, string host)
        {
            if (string.IsNullOrEmpty(host) || string.IsNullOrEmpty(domain))
            {
                return false;
            }
            // Example: domain ".b.com" becomes "b.com". Host "a.b.com" ends with ".b.com" and
            // matches, while "xb.com" does not because the leading dot is required.
            string bare = domain.TrimStart('.');
            return string.Equals(host, bare, StringComparison.OrdinalIgnoreCase)
                   || host.EndsWith("." + bare, StringComparison.OrdinalIgnoreCase);
        }

        private class CookieData : ICookieData
        {
            public CookieData(Cookie cookie, string domain, string path)
            {
                Cookie = cookie;
                Domain = domain;
                Path = path;
            }

            public Cookie Cookie { get; private set; }

            public string Domain { get; private set; }

            public string Path { get; private set; }

            public string CookieHeader
            {
                // Only name and value, since attributes such as Path or Secure are not part of a
                // Cookie request header.
                get { return Cookie.Name + "=" + Cookie.Value; }
            }

            public override string ToString()
            {
                return CookieHeader;
            }
        }
    }
}
