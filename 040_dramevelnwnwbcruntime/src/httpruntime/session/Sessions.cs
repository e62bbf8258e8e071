using dramevel.nw.nwbc.fioriruntime.core;
using dramevel.nw.nwbc.fioriruntime.session;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.httpruntime.windowexternal;
using dramevel.nw.nwbc.httpruntime.windowexternal.implementation;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.api.windowexternal;
using dramevel.nw.nwbc.model.api.windowexternal.implementation;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.uiutil.api;

namespace dramevel.nw.nwbc.httpruntime.session
{
    /// <summary>
    /// The session of a page of an HTTP connection: its window.external carries a main-canvas EPCM that calls the
    /// page's script through the executor the canvas sets on the session.
    /// </summary>
    public class HttpSession : SapSession
    {
        public HttpSession(Node node) : base(node, null)
        {
            WindowExternal = CreateWindowExternal();
            ((WindowExternalAbstract)WindowExternal).Session = this;
        }

        protected virtual IWindowExternal CreateWindowExternal() =>
            new WindowExternal(new MainEpcmApi(EpcmApi.Features.GetSet, CallScript), new LShapeApi());

        protected object CallScript(object callbackObj, string callbackMethod, object[] args) =>
            ScriptExecutor?.Invoke(callbackObj, callbackMethod, args);
    }

    /// <summary>The session of a side panel page: its EPCM and navigation API are the side panel's own.</summary>
    public class SidePanelSession : SapSession
    {
        public SidePanelSession(Node node, IEpcmApi epcm, ILShapeApi lsapi) : base(node, new WindowExternal(epcm, lsapi))
        {
            ((WindowExternalAbstract)WindowExternal).Session = this;
        }
    }

    public static class SessionFactory
    {
        /// <summary>
        /// A new session for a node of the connection: a Fiori session on a Fiori connection, an HTTP session on
        /// another HTTP connection, a plain session else.
        /// </summary>
        public static Session CreateSession(this Connection connection, Node node)
        {
            if (connection is FioriConnection)
            {
                return new SapFioriSession(node);
            }
            if (connection is HttpConnection)
            {
                return new HttpSession(node);
            }
            return new Session(node);
        }
    }
}
