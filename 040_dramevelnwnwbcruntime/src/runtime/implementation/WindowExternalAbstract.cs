using dramevel.nw.nwbc.browser;

namespace dramevel.nw.nwbc.runtime.implementation
{
    /// <summary>
    /// The base of the objects a page's script reaches as window.external: the browsers' window.external object that
    /// takes the calls the browsers' injected scripts make (script ready, window.open, resizeTo, postMessage between
    /// windows) and raises them as events. Once a page outside the white list was shown, the API is made unusable for
    /// the rest of the run.
    /// </summary>
    public abstract class WindowExternalAbstract : EmptyWindowExternal
    {
        public static bool Unusable { get; private set; }

        public static string UnusableReason { get; private set; }

        public static void MakeUnusable(string reason)
        {
            Unusable = true;
            UnusableReason = reason;
        }

        /// <summary>The session (canvas) whose page reaches this object.</summary>
        public uiutil.api.Session Session { get; set; }

        /// <summary>The console object the page's script writes to.</summary>
        public object console { get; protected set; }

        public virtual bool IsEnabled() => !Unusable;
    }
}
