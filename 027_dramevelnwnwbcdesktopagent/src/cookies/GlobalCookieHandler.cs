using System;
using System.Net;
using dramevel.nw.nwbc.util.cookiestore;

namespace dramevel.nw.nwbc.desktopagent.cookies
{
    /// <summary>
    /// Function to collect all cookies of each system to sent it back with each http call.
    /// Cookies are dropped at the end of the NWBC session.
    /// </summary>
    /// see RFC Unicode http://www.normos.org/de/ietf/rfc/rfc2965.txt
    /// and microsoft reference http://msdn.microsoft.com/library/default.asp?url=/library/en-us/netcon/net/cookie_class_members.asp
    [Serializable()]
    public sealed class GlobalCookieHandler
    {
        /// <summary>
        /// Created lazily on the first read of Instance and kept for the life of the process, so
        /// every caller shares one cookie store collection.
        /// </summary>
        private static GlobalCookieHandler _instance;


        private readonly CookieStoreCollection _cookieStoreCollection;

        private const string c_cookiePrefix = "set-cookie:";

        private const string c_cookiePath = "path";
        private const string c_cookieDomain = "domain";
        private const string c_cookieSecure = "secure";
        private const string c_cookieHttpOnly = "httponly";
        private const string c_cookieMaxAge = "max-age";
        private const string c_cookieExpires = "expires";
        private const string c_cookiePort = "port";
        private const string c_cookieComment = "comment";
        private const string c_cookieCommentUrl = "commenturl";
        private const string c_cookieDiscard = "discard";
        private const string c_cookieVersion = "version";



        private GlobalCookieHandler()
        {
            _cookieStoreCollection = new CookieStoreCollection();
        }


        /// <summary>
        /// Singleton accessor for the global Cookie Handler
        /// </summary>
        public static GlobalCookieHandler Instance
        {
            get
            {
                if (_instance == null)
                {
                    _instance = new GlobalCookieHandler();
                }

                return _instance;
            }
        }

        /// <summary>
        /// The collection of all cookie stores since Desktop Agent startup
        /// </summary>
        public CookieStoreCollection CookieStoreCollection
        {
            get { return _cookieStoreCollection; }
        }

        /// <summary>
        /// Delegate declaration for the internal synchronization
        /// </summary>
        public delegate void SerializeCookieStore();

        public event EventHandler CookieStoreChanged;


        /// <summary>
        /// Create a new CookieStore for an ID.
        /// Duplicated IDs and null ID are ignored
        /// </summary>
        /// <param name="id">The unique ID for the cookie store</param>
        public void CreateCookieStore(string id)
        {
            // A store is created only when none exists for this id, so a repeated call keeps the
            // existing store and its cookies.
            if (_cookieStoreCollection.GetCookieStore(id) == null)
            {
                bool isEnabled = true;
                CookieStore store = new CookieStore(id, isEnabled);
                // Forwards every change of this store to the handler's CookieStoreChanged event.
                store.Changed += OnCookieStoreChanged;
                _cookieStoreCollection.AddCookieStore(store);
            }
        }

        /// <summary>
        /// Removes a cookie store from the list of stores
        /// </summary>
        /// <param name="id">The unique ID of the store to be removed</param>
        public void RemoveCookieStore(string id)
        {
            ICookieStoreInternal s = (ICookieStoreInternal)_cookieStoreCollection.GetCookieStore(id);
            CookieStore store = (CookieStore)s.GetCookieStore(id);
            // The handler is detached before the store leaves the collection, so a removed store
            // no longer raises CookieStoreChanged through this handler.
            store.Changed -= OnCookieStoreChanged;

            _cookieStoreCollection.Remove(id);
        }

        public bool ChangeId(string oldId, string newId)
        {
            return _cookieStoreCollection.ChangeId(oldId, newId);
        }



        /// <summary>
        /// Add a couple of cookies to the cookie store
        /// </summary>
        /// <param name="id">The unique ID for the cookie store</param>
        /// <param name="url">The uri where the cookies are coming from</param>
        /// <param name="collection">The collection of cookies to add</param>
        public void Add(string id, Uri url, CookieCollection collection)
        {
            // A null collection or a null or empty id adds nothing, and an id without a store also
            // returns silently.
            if (collection == null || string.IsNullOrEmpty(id))
            {
                return;
            }

            ICookieStore store = CookieStoreFromId(id);
            if (store == null)
            {
                return;
            }

            foreach (Cookie cookie in collection)
            {
                store.Add(url, cookie, "");
            }
        }

        private void OnCookieStoreChanged(object sender, EventArgs e)
        {
            // With no listener attached, store changes are not reported anywhere.
            if (CookieStoreChanged != null)
            {
                CookieStoreChanged(sender, e);
            }
        }

        /// <summary>Parses cookies from a Set-Cookie2 header command using the .NET CookieContainer logic.</summary>
        /// <param name="uri">The uri where the cookie is set.</param>
        /// <param name="setCookieHeaderCmd">The header command including the Set-Cookie2 prefix.</param>
        /// <returns>A <see cref="System.Net.Cookie"/> instance based on the given arguments.</returns>
        public static Cookie ParseCookie(Uri uri, string setCookieHeaderCmd)
        {
            // Fallback result when the header does not yield exactly one cookie: an empty cookie
            // whose Domain is the request host.
            Cookie result = new Cookie();
            result.Domain = uri.Host;
            // A new container is used only to parse this header, so nothing is kept between calls.
            CookieContainer container = new CookieContainer();

            container.SetCookies(uri, setCookieHeaderCmd);
            CookieCollection collection = container.GetCookies(uri);
            // Only a single parsed cookie is taken; zero or several cookies fall through to the
            // expires check.
            if (collection.Count == 1)
            {
                result = collection[0];
                // Set-Cookie with domain value, but without leading '.' will fail, as .NET 3.5 will set the real host part and not the leading '.'.
                if (setCookieHeaderCmd.Contains("domain=") && result.Domain.Length > 0 && result.Domain[0] != '.')
                {
                    result.Domain = "." + result.Domain;
                }
            }
            else if (setCookieHeaderCmd.Contains("expires="))
            {
                // A Set-Cookie with expires will be rejected by the CookieContainer (as MS does not support cookie drop by expires in the past)
                result.Expired = true;
            }

            // Callers can get an empty cookie with Expired set, which stands for a cookie to be
            // dropped.
            return result;
        }


        /// <summary>
        /// Try to get the specific cookie store for the id
        /// </summary>
        /// <param name="id">The unique ID for the cookie store</param>
        /// <returns>The specific cookie store</returns>
        private ICookieStore CookieStoreFromId(string id)
        {
            return _cookieStoreCollection.GetCookieStore(id);
        }
    }
}
