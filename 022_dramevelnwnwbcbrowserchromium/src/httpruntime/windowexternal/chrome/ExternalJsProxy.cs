using System.Collections.Generic;
using dramevel.nw.nwbc.runtime.implementation;

namespace dramevel.nw.nwbc.httpruntime.windowexternal.chrome
{
    /// <summary>
    /// The one object the Chromium browsers expose to their pages (as window.chromeExternalProxy, used by the injected
    /// sapbc-external.js). It holds the window external object of every session and hands a page's calls to the one of
    /// the session the page belongs to.
    /// </summary>
    public class ExternalJsProxy
    {
        private readonly Dictionary<string, WindowExternalAbstract> _externals = new Dictionary<string, WindowExternalAbstract>();

        /// <summary>Registers the object under its session's id; an object without a session is not reachable.</summary>
        public void AddWindowExternal(WindowExternalAbstract windowExternal)
        {
            if (windowExternal?.Session != null)
            {
                lock (_externals)
                {
                    _externals[windowExternal.Session.Id.ToString()] = windowExternal;
                }
            }
        }

        /// <summary>Removes the object registered under the session id, if it is still this one.</summary>
        public void RemoveWindowExternal(WindowExternalAbstract windowExternal, string sessionId)
        {
            lock (_externals)
            {
                if (sessionId != null && _externals.TryGetValue(sessionId, out var current) && current == windowExternal)
                {
                    _externals.Remove(sessionId);
                }
            }
        }

        /// <summary>
        /// Called by the page script once window.external is defined in a frame of the session; returns the script the
        /// shell wants run in the page (or null).
        /// </summary>
        public string scriptReady(string sessionId, string url, bool isTopLevel)
        {
            WindowExternalAbstract windowExternal;
            lock (_externals)
            {
                _externals.TryGetValue(sessionId ?? "", out windowExternal);
            }
            return windowExternal?.scriptReady(url, isTopLevel, "chrome");
        }
    }
}
