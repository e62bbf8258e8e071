using System.Threading.Tasks;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.fioriruntime.windowexternal;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.httpruntime.session;
using dramevel.nw.nwbc.httpruntime.windowexternal;
using dramevel.nw.nwbc.httpruntime.windowexternal.implementation;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.api.windowexternal;
using dramevel.nw.nwbc.model.api.windowexternal.implementation;

namespace dramevel.nw.nwbc.fioriruntime.core
{
    /// <summary>What the launchpad pages reported of the launchpad (its version).</summary>
    public class FioriService : model.runtime.IFioriService
    {
        public static readonly FioriService INSTANCE = new FioriService();

        public model.runtime.FlpVersion CurrentFlpVersion { get; internal set; }
    }
}

namespace dramevel.nw.nwbc.model.api.runtime
{
    /// <summary>A connection to a Fiori launchpad (its callers take it from the namespace of the connections).</summary>
    public class FioriConnection : nwbcruntime.core.NwbcConnection
    {
        public FioriConnection(HttpRuntime runtime, LandscapeService service) : base(runtime, service)
        {
            Type = ConnectionType.FIORI;
        }
    }
}

namespace dramevel.nw.nwbc.fioriruntime.session
{
    /// <summary>The session of a launchpad page: its window.external carries the launchpad's EPCM.</summary>
    public class SapFioriSession : HttpSession
    {
        public SapFioriSession(Node node) : base(node)
        {
        }

        protected override IWindowExternal CreateWindowExternal() =>
            new FioriRuntimeWindowExternal(new FioriEpcmApi(EpcmApi.Features.GetSet, CallScript), new LShapeApi());
    }
}

namespace dramevel.nw.nwbc.fioriruntime.windowexternal
{
    /// <summary>window.external of a launchpad page.</summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class FioriRuntimeWindowExternal : WindowExternal
    {
        public FioriRuntimeWindowExternal(FioriEpcmApi epcm, ILShapeApi lsapi) : base(epcm, lsapi)
        {
        }
    }

    /// <summary>
    /// The EPCM of a launchpad page, with what the shell asks the launchpad of itself: whether it is a work zone
    /// site, its session timeout, whether an application keeps its session alive.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class FioriEpcmApi : MainEpcmApi
    {
        private readonly ScriptExecutor _scriptExecutor;

        public FioriEpcmApi(Features features, ScriptExecutor scriptExecutor) : base(features, scriptExecutor)
        {
            _scriptExecutor = scriptExecutor;
        }

        /// <summary>Set by the launchpad page when it runs in a work zone site.</summary>
        public static bool IsWorkZone { get; set; }

        /// <summary>The next application the launchpad opens goes into a tab next to the current one.</summary>
        public bool ShowNextToCurrentTab { get; set; }

        /// <summary>The launchpad page reports whether it runs in a work zone site (called by its script).</summary>
        public void setIsWorkZone(bool isWorkZone)
        {
            IsWorkZone = isWorkZone;
        }

        /// <summary>The launchpad page reports its version (called by its script).</summary>
        public void setFlpVersion(string version)
        {
            core.FioriService.INSTANCE.CurrentFlpVersion = new model.runtime.FlpVersion(version);
        }

        /// <summary>The launchpad page reports the URL of its assistant's (Joule's) web client bridge (called by its script).</summary>
        public void setJouleWebClientBridgeUrl(string url)
        {
            core.JouleService.INSTANCE.WebClientBridgeUrl = url;
        }

        /// <summary>The session timeout the launchpad page's script reports.</summary>
        public Task<object> GetSessionTimeOut() => AskPage("getSessionTimeOut");

        /// <summary>Whether an application of the launchpad keeps its session alive, as the page's script reports.</summary>
        public Task<object> IsAnyAppKeptAlive() => AskPage("isAnyAppKeptAlive");

        private Task<object> AskPage(string function) =>
            Task.Run(() => _scriptExecutor?.Invoke(null, function, new object[0]));

        /// <summary>The launchpad page hands the result of a test script of the API test page (called by its script).</summary>
        public void testPageResult(object result)
        {
            core.FioriTestPageService.INSTANCE.ReportResult(result);
        }
    }
}
