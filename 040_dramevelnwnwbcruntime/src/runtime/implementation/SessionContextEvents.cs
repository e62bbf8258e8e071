/*
 * Declares the calls a session's page context makes on a canvas in two forms: as an interface a
 * canvas implements, and as events on SessionContextEvents that canvases subscribe to. Each
 * FederatedRuntime creates its SessionContextEvents along with itself and never replaces it.
 */
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.api.windowexternal;

namespace dramevel.nw.nwbc.runtime.implementation
{
    public delegate void SetPopupSizeHandler(object width, object height);

    public delegate void ReceiveEventHandler(string nameSpace, string name, string parameters);

    /// <summary>
    /// The handler answers through the ref parameter. With no handler, or with one that leaves it
    /// alone, the caller keeps the value it passed in.
    /// </summary>
    public delegate void GetOpenerWindowExternalHandler(SessionId sessionId, ref IWindowExternal external);

    /// <summary>What a canvas answers when its session's page context calls it (see <see cref="SessionContextEvents"/>).</summary>
    public interface ISessionContextEvents
    {
        void EvEPCMSetPopupSize(object width, object height);
        void EvReceiveEvent(string nameSpace, string name, string parameters);
        void EvUnsubscribedReceiveEvent(string nameSpace, string name, string parameters);
        void EvGetOpenerWindowExternal(SessionId sessionId, ref IWindowExternal external);
    }

    /// <summary>The calls of the pages' session context the canvases subscribe to.</summary>
    public class SessionContextEvents
    {
        public event SetPopupSizeHandler NwbcSetPopupSize;
        public event ReceiveEventHandler NwbcReceiveEvent;
        public event ReceiveEventHandler NwbcUnsubscribedReceiveEvent;
        public event GetOpenerWindowExternalHandler NwbcGetOpenerWindowExternal;
    }

    public partial class FederatedRuntime
    {
        public SessionContextEvents SessionContextEvents { get; } = new SessionContextEvents();
    }
}
