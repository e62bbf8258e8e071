using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.processagent;
using dramevel.nw.nwbc.processagent.contract;
using dramevel.nw.nwbc.processagent.utils;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;
using System;
using System.Diagnostics;
using System.Threading;

namespace dramevel.nw.nwbc.core.implementation.processagent
{
    /// <summary>
    /// Lazily created singleton that connects this process to the desktop agent and forwards
    /// window, connection, trace and settings events to it.
    /// </summary>
    public class ProcAgentWrapper
    {
        #region members
        private static volatile ProcAgentWrapper _instance;
        private AgentClient _agentClient;
        private bool _isOpen = false;
        private readonly bool _isEnabled;
        private readonly bool _showHostWnd;
        #endregion

        #region pattern for singleton

        public static ProcAgentWrapper Instance
        {
            get
            {
                // The lazy creation has no lock, so two threads calling this at the same time can
                // each construct an instance.
                return _instance ?? (_instance = new ProcAgentWrapper());
            }
        }
        #endregion

        /// <summary>
        /// constructor
        /// </summary>
        private ProcAgentWrapper()
        {
            // Both settings are read once. Changing them later has no effect on this instance.
            _isEnabled = (bool) NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.ProcessAgentRunAllowed, false);
            _showHostWnd = (bool) NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.ProcessAgentShowWindowOfHostProcess, false);

            _agentClient = new AgentClient(new AgentUiListener());
            // These handlers set and clear _isOpen, which decides whether any notification is
            // sent.
            _agentClient.CommuncationChannelReady += CommuncationChannelReady;
            _agentClient.CommunicationChannelClosed += CommuncationChannelClosed;
            _agentClient.CommunicationChannelFaulted += CommuncationChannelFaulted;
        }


        /// <summary>
        /// destruction of instance
        /// </summary>
        public void Dispose()
        {
            // Clearing _isOpen first keeps the Closed handler from reconnecting when the channel
            // is shut down on purpose.
            _isOpen = false;

            _agentClient.CommuncationChannelReady -= CommuncationChannelReady;
            _agentClient.CommunicationChannelClosed -= CommuncationChannelClosed;
            _agentClient.CommunicationChannelFaulted -= CommuncationChannelFaulted;

            _agentClient.CloseChannel();
            // After this, any call that reaches _agentClient throws a NullReferenceException.
            _agentClient = null;
        }

        /// <summary>
        /// ask process agent to open a communication channel
        /// </summary>
        public void OpenConnection()
        {
            // Connects to a running agent or starts one, then retries opening the channel up to
            // five more times.
            using (new Footprint())
            {
                // Initiate a proc agent object, but do not enable the communication channel
                if (!_isEnabled)
                {
                    Log<Ambits.ProcessAgent>.Verbose("Not allowed to start ProcessAgent as it is not activated through admin settings.");
                    return;
                }

                // A negative id means no agent process was found.
                int iProcessId = AgentUtil.CheckIfAProcessIsRunning();
                if (iProcessId < 0)
                {
                    Log<Ambits.ProcessAgent>.Verbose("No running desktop agent found. Need to start the process now.");

                    // no desktop agent process running
                    // start desktop agent process
                    iProcessId = AgentUtil.StartProcess(_showHostWnd);

                    /*
                     * Wait for the process 1 second to give it time to start the WCF service endpoint
                     */
                    Log<Ambits.ProcessAgent>.Verbose("Wait 1 second to give the new created desktop agent process time to start the WCF service.");
                    // Blocks the calling thread for one second so the new process can open its WCF
                    // endpoint.
                    Thread.Sleep(1000);
                }

                Log<Ambits.ProcessAgent>.Verbose("Found running desktop agent with process name=NwbcProcessAgent and Process Id=" + iProcessId.ToString() + ". Try to connect to service endpoint");

                try
                {
                    int n = 1;
                    int maxAttempt = 5;
                    // One first attempt plus up to five retries, 500 ms apart: about 2.5 s at
                    // most.
                    while (!_agentClient.OpenChannel(iProcessId) && (n <= maxAttempt))
                    {
                        Log<Ambits.ProcessAgent>.Verbose(string.Format("Could not connect to the endpoint. Wait for 500 milliseconds and try again. This was attempt {0} from {1}", n, maxAttempt));
                        Thread.Sleep(500);
                        n++;
                    }

                    // do we see the n larger maxAttemopt, we did not find the service endpoint and therefore could not create the channel
                    if (n > maxAttempt)
                    {
                        Log<Ambits.ProcessAgent>.Warn("Finally not able to connect or find the service endpoint. Connection to Desktop Agent not possible.");
                    }
                }
                catch (Exception ex)
                {
                    Log<Ambits.ProcessAgent>.LogException(ex, "Connection to ProcessAgent could not be established" + ex.Message);
                }



            }
        }



        /// <summary>
        /// ask process agent to close a communication channel
        /// </summary>
        public void CloseConnection()
        {
            // Does nothing unless the channel was reported ready. _isOpen is cleared before
            // closing so the Closed handler does not reconnect.
            if (_isOpen)
            {
                _isOpen = false;

                _agentClient.CommuncationChannelReady -= CommuncationChannelReady;
                _agentClient.CommunicationChannelClosed -= CommuncationChannelClosed;
                _agentClient.CommunicationChannelFaulted -= CommuncationChannelFaulted;

                _agentClient.CloseChannel();
                // OpenConnection cannot be used after this, because the client reference is gone.
                _agentClient = null;
            }
        }

        /// <summary>
        /// method is called if the communication channel is ready
        /// </summary>
        private void CommuncationChannelReady()
        {
            using (new Footprint())
            {
                // Marks the channel usable, then registers this process and sends the current
                // trace level.
                _isOpen = true;
                _agentClient.RegisterProcess();
                _agentClient.SetTraceLevel(LogInfrastructure.TraceLevel);
            }
        }

        /// <summary>
        /// method is called if the communication channel is closed
        /// </summary>
        private void CommuncationChannelClosed()
        {
            using (new Footprint())
            {
                // _isOpen is still true only if nobody closed the channel on purpose, so an
                // unexpected close triggers a reconnect.
                if (_isOpen)
                {
                    _isOpen = false;
                    Log<Ambits.ProcessAgent>.Verbose("Communication channel closed. It seems that this was not by intention, hence try to open connection again.");
                    OpenConnection();
                }
                else
                {
                    Log<Ambits.ProcessAgent>.Verbose("Communication channel closed. We don't try to open again.");
                }
            }
        }

        /// <summary>
        /// method is called if the communication channel has faulted
        /// </summary>
        private void CommuncationChannelFaulted()
        {
            using (new Footprint())
            {
                // Same rule as for a close: a fault on a channel that was open triggers a
                // reconnect.
                if (_isOpen)
                {
                    _isOpen = false;
                    Log<Ambits.ProcessAgent>.Verbose("Communication channel faulted. It seems that this was not by intention, hence try to open connection again.");
                    OpenConnection();
                }
                else
                {
                    Log<Ambits.ProcessAgent>.Verbose("Communication channel faulted. We don't try to open again.");
                }
            }
        }

        /// <summary>
        /// inform the process agent about a newly created ui element
        /// </summary>
        public void WndCreated(IntPtr wndHandle)
        {
            if (_isEnabled && _isOpen)
            {
                _agentClient.RegisterShellWnd(wndHandle);
            }
        }

        /// <summary>
        /// inform the process agent about a activated ui element
        /// </summary>
        public void WndActivated(IntPtr wndHandle)
        {
            if (_isEnabled && _isOpen)
            {
                _agentClient.ShellWndActivated(wndHandle);
            }
        }

        /// <summary>
        /// inform the process agent about a closed ui element
        /// </summary>
        public void WndClosed(IntPtr wndHandle)
        {
            if (_isEnabled && _isOpen)
            {
                _agentClient.UnregisterShellWnd(wndHandle);
            }
        }

        /// <summary>
        /// inform the process agent about a changed connection information
        /// </summary>
        public void UpdateConnection(string serviceUuid, string systemId, string connectionName, ConnectionType type, string url, string client, string user, string language)
        {
            if (_isEnabled && _isOpen)
            {
                var connectionData = new ConnectionData()
                {
                    ServiceId = serviceUuid,
                    SystemId = systemId,
                    ConnectionName = connectionName,
                    Type = type,
                    Url = url,
                    Client = client,
                    User = user,
                    Language = language
                };

                _agentClient.UpdateConnection(connectionData);
            }
        }

        /// <summary>
        /// collect all needed connection data and inform the process agent
        /// </summary>
        public void UpdateConnection()
        {
            if (_isEnabled && _isOpen)
            {
                // Sends the active primary connection's data, or null to tell the agent that no
                // connection is active.
                var connection = FederatedRuntime.INSTANCE.ActivePrimaryConnection;

                if (connection != null && connection.Status.State == ConnectionState.Connected) // is there a active primary connection?
                {
                    string sysId = connection.SystemId;
                    // For HTTP connections without a system ID, the ID is taken from the system's
                    // SapSystemName parameter.
                    if (!sysId.IsSet() && connection is httpruntime.core.HttpConnection)
                    {
                        httpruntime.core.HttpConnection httpConnection = connection as httpruntime.core.HttpConnection;
                        sysId = httpConnection.GetSysParamValue(nwbc.util.SystemInfoParamT.SapSystemName);
                    }

                    var service = connection.LandscapeService;
                    var connectionData = new ConnectionData()
                    {
                        ServiceId = service.GUID,
                        SystemId = sysId,
                        ConnectionName = connection.Name,
                        Type = connection.Type,
                        Url = connection.Url,
                        Client = connection.Client,
                        User = connection.CurrentUser,
                        Language = connection.Language
                    };

                    _agentClient.UpdateConnection(connectionData);
                }
                else
                {
                    _agentClient.UpdateConnection((ConnectionData) null);
                }
            }
        }

        /// <summary>
        /// force the process agent to new trace level settings
        /// </summary>
        public void SetTraceLevel(TraceLevel level)
        {
            if (_isEnabled && _isOpen)
            {
                _agentClient.SetTraceLevel(level);
            }
        }

        /// <summary>
        /// inform the process agent to synchronize given data source
        /// </summary>
        public void SyncDataNeeded(string serviceId, DataSource dataSource, bool toSender)
        {
            if (_isEnabled && _isOpen)
            {
                _agentClient.SyncDataNeeded(serviceId, dataSource, toSender);
            }
        }

        /// <summary>
        /// force the process agent to re-read the given configuration property
        /// </summary>
        public void CfgPropertyChanged(CfgEnums propertyId, object newValue)
        {
            if (_isEnabled && _isOpen)
            {
                // The value goes over as a string and the property as its integer enum value.
                var value = Convert.ToString(newValue);
                _agentClient.ConfigPropertyChanged((int)propertyId, value);
            }
        }

        /// <summary>
        /// inform the process agent about given data sources, needed to clean up all files on windows logoff
        /// </summary>
        public void ClearFilesOnExit(DataSource dataSource)
        {
            if (_isEnabled && _isOpen)
            {
                _agentClient.ClearFilesOnExit(dataSource);
            }
        }
    }
}
