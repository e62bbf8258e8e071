using System.Collections.Generic;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.api.windowexternal;

namespace dramevel.nw.nwbc.uiutil.api
{
    /// <summary>The page-facing parts of a session: its data context, script callbacks, related sessions, search provider.</summary>
    public partial class Session
    {
        private readonly List<SessionId> _relatedSessionIds = new List<SessionId>();

        /// <summary>The data context the session's page works on (null when none is attached).</summary>
        public IDataContextInternal DataContextInternal { get; private set; }

        /// <summary>Calls data context subscribers back in the session's page.</summary>
        public CallbackExecutor DataContextCallbackExecutor { get; private set; }

        public ScriptExecutor ScriptExecutor { get; private set; }

        public ScriptHandler ScriptHandler { get; private set; }

        /// <summary>The open search provider the current page announced (an httpruntime OpenSearchProvider).</summary>
        public object DynamicSearchProvider { get; set; }

        /// <summary>The sessions this one was opened from.</summary>
        public IList<SessionId> RelatedSessionIds => _relatedSessionIds.AsReadOnly();

        public virtual void SetDataContext(IDataContextInternal dataContext, CallbackExecutor callbackExecutor)
        {
            DataContextInternal = dataContext;
            DataContextCallbackExecutor = callbackExecutor;
        }

        public virtual void SetScriptExecutor(ScriptExecutor scriptExecutor)
        {
            ScriptExecutor = scriptExecutor;
        }

        public virtual void SetScriptHandler(ScriptHandler scriptHandler)
        {
            ScriptHandler = scriptHandler;
        }

        /// <summary>Set by the session's page (through window.external) while it holds unsaved changes.</summary>
        public bool Dirty { get; set; }

        /// <summary>Whether the page holds unsaved changes (asked before navigating away).</summary>
        public virtual bool IsDirty() => Dirty;

        public void AddRelatedSessionId(SessionId sessionId)
        {
            if (!_relatedSessionIds.Contains(sessionId))
            {
                _relatedSessionIds.Add(sessionId);
            }
        }

        public void RemoveRelatedSession()
        {
            _relatedSessionIds.Clear();
        }

        public override string ToString() => GetType().Name + " " + Id + " (" + Node + ")";
    }

    /// <summary>A session whose page reaches the shell through window.external (EPCM and the navigation API).</summary>
    public class SapSession : Session
    {
        public SapSession(Node node, IWindowExternal windowExternal) : base(node)
        {
            WindowExternal = windowExternal;
        }

        public IWindowExternal WindowExternal { get; protected set; }
    }
}
