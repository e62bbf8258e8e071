using dramevel.nw.nwbc.httpruntime.windowexternal.implementation;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.api.windowexternal;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.uiutil.api;

namespace dramevel.nw.nwbc.nwbcruntime.session
{
    /// <summary>The session of the assistant (Joule) page: its EPCM and navigation API are the assistant's own.</summary>
    public class JouleSession : SapSession
    {
        public JouleSession(Node node, IEpcmApi epcm, ILShapeApi lsapi) : base(node, new WindowExternal(epcm, lsapi))
        {
            ((WindowExternalAbstract)WindowExternal).Session = this;
        }
    }
}

namespace dramevel.nw.nwbc.nwbcruntime.windowexternal
{
    /// <summary>The navigation API of the assistant page.</summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class JouleLShapeApi : httpruntime.windowexternal.LShapeApi
    {
    }

    /// <summary>
    /// The EPCM of the assistant page: like a side panel's, the events it raises go on to the main canvas's EPCM;
    /// the shell raises events in the assistant page alone with <see cref="RaiseEventInJouleWindow"/>.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class JouleEpcmApi : SidepanelEpcmApi
    {
        public JouleEpcmApi(Features features, ScriptExecutor scriptExecutor) : base(features, scriptExecutor)
        {
        }

        /// <summary>Calls the assistant page's subscribers of the event; false when it has none.</summary>
        public System.Threading.Tasks.Task<bool> RaiseEventInJouleWindow(string nameSpace, string eventName, object dataObject, object sourceId)
        {
            object returnResult = null;
            return System.Threading.Tasks.Task.FromResult(DeliverToSubscribers(nameSpace, eventName, dataObject, sourceId, ref returnResult));
        }
    }
}

namespace dramevel.nw.nwbc.fioriruntime.core
{
    /// <summary>
    /// The assistant (Joule) of the launchpad: available once the launchpad page reported the URL of its web client
    /// bridge (FioriEpcmApi.setJouleWebClientBridgeUrl).
    /// </summary>
    public class JouleService : model.runtime.IJouleService
    {
        public static readonly JouleService INSTANCE = new JouleService();

        public bool IsJouleBootstrapInfoAvailable => WebClientBridgeUrl.IsSet();

        public string WebClientBridgeUrl { get; internal set; }
    }
}
