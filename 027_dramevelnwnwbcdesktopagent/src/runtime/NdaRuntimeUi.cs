using System.Security;

using dramevel.nw.nwbc;
using dramevel.nw.nwbc.desktopagent.UI;
using dramevel.nw.nwbc.httpruntime;
using dramevel.nw.nwbc.httpruntime.console;
using dramevel.nw.nwbc.httpruntime.login.api;
using dramevel.nw.nwbc.httpruntime.login.implementation;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.device;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.runtime;
using dramevel.nw.nwbc.runtime.api.pipe;
using dramevel.nw.nwbc.runtime.api.ui;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.uiutil;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.config;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.desktopagent.runtime
{
    /// <summary>
    /// UI-specific parts and interaction for basic NWBC Desktop Agent UI.
    /// </summary>
    public class NdaRuntimeUi : IUiCallback
    {

        /// <summary>
        /// Kept for runtime callbacks; it stays null until SetRuntime is called.
        /// </summary>
        private FederatedRuntime _federatedRuntime;

        /// <summary>
        /// Needed to have runtime callbacks implemented.
        /// </summary>
        /// <param name="federatedRuntime">Needed runtime object.</param>
        public void SetRuntime(FederatedRuntime federatedRuntime)
        {
            _federatedRuntime = federatedRuntime;
        }

        /// <summary>
        /// Runtime callback to create an NDA login UI; none is provided.
        /// </summary>
        /// <param name="connection">The connection that would be displayed in the login UI.</param>
        /// <returns>Always null.</returns>
        public ILoginUi GetLoginUi(Connection connection)
        {
            // Returning null means no login UI exists for this agent, so callers must handle a
            // null UI.
            return null;
        }
    }
}
