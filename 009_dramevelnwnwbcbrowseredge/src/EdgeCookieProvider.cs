using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using dramevel.nw.nwbc.util.cookiestore;

namespace dramevel.nw.nwbc.browser.edge
{
    /// <summary>
    /// The cookies of the Edge browsers, which share one cookie store: collects them (through one of the controls)
    /// into the program's central cookie store after navigations, and keeps the session cookies to restore them when
    /// the browser lost its session.
    /// </summary>
    internal class EdgeCookieProvider
    {
        private static EdgeCookieProvider _instance;

        private readonly object _lock = new object();
        private readonly Dictionary<string, string> _sessionCookies = new Dictionary<string, string>();
        private EdgeBrowserCtrl _control;
        private bool _changed;

        public static EdgeCookieProvider Instance => _instance ?? (_instance = new EdgeCookieProvider());

        /// <summary>The control the cookies are queried through, until it is disposed.</summary>
        public void Initialize(EdgeBrowserCtrl control)
        {
            lock (_lock)
            {
                if (_control == null || !EdgeBrowserCtrl.OpenEdgeInstances.Contains(_control))
                {
                    _control = control;
                }
            }
        }

        /// <summary>A page was loaded: its cookies may have changed.</summary>
        public void OnNavigated()
        {
            _changed = true;
        }

        /// <summary>Collects the cookies when a page was loaded since the last time; done at once otherwise.</summary>
        public Task UpdateCookiesAsync()
        {
            EdgeBrowserCtrl control;
            lock (_lock)
            {
                control = _control;
            }
            if (!_changed || control == null)
            {
                return Task.FromResult(0);
            }
            return control.InternalUpdateCookiesAsync();
        }

        /// <summary>A new set of the browser's cookies comes: the session cookies are those of this set.</summary>
        public void OnCookiesCollected()
        {
            lock (_lock)
            {
                _changed = false;
                _sessionCookies.Clear();
            }
        }

        /// <summary>Stores one collected cookie; a session cookie (no expiry) is also kept for restoring.</summary>
        public void AddCookie(Uri location, Cookie cookie, string cookieJson)
        {
            if (location != null)
            {
                CookieHandler.Instance.GetInternalCookieStore().Add(location, cookie, cookie.Name + "=" + cookie.Value);
            }
            if (cookie.Expires == DateTime.MinValue)
            {
                lock (_lock)
                {
                    _sessionCookies[cookie.Domain + cookie.Path + ";" + cookie.Name] = cookieJson;
                }
            }
        }

        /// <summary>The session cookies as the parameters of the browser's Network.setCookies command.</summary>
        public string GetSessionCookiesAsJson()
        {
            lock (_lock)
            {
                return "{\"cookies\":[" + string.Join(",", _sessionCookies.Values) + "]}";
            }
        }

        /// <summary>Forgets the session cookies (the user's session ended).</summary>
        public Task ClearSessionCookiesAsync()
        {
            lock (_lock)
            {
                _sessionCookies.Clear();
            }
            return Task.FromResult(0);
        }
    }
}
