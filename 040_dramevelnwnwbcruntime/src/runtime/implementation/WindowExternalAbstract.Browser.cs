using dramevel.nw.nwbc.browser;

namespace dramevel.nw.nwbc.runtime.implementation
{
    /// <summary>
    /// A session's window.external is the browsers' window.external object: it takes the calls the browsers' injected
    /// scripts make (script ready, window.open, resizeTo, postMessage between windows) and raises them as events.
    /// </summary>
    public abstract partial class WindowExternalAbstract : EmptyWindowExternal
    {
    }
}
