using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util.trace.ambit;

namespace dramevel.nw.nwbc.uiutil.api
{
    /// <summary>
    /// What runs in a canvas: the node it shows, with its own id and idle timer. Partial: the page-facing parts (data
    /// context, search provider, window external of SapSession) come with the window-external layer.
    /// </summary>
    public partial class Session
    {
        private readonly IdleTimer _idleTimer = new IdleTimer();

        public Session(Node node)
        {
            Node = node;
            Id = new SessionId();
        }

        public SessionId Id { get; protected set; }

        public Node Node { get; set; }

        /// <summary>The connection of the session's node.</summary>
        public Connection Connection
        {
            get { return Node != null ? Node.Connection : null; }
        }

        public IdleTimer IdleTimer
        {
            get { return _idleTimer; }
        }
    }
}
