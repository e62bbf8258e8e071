/*
 * Connects to a running desktop agent process over a named pipe and asks it about open client
 * instances and connections. The constructor sets the config namespace and creates the pipe
 * client. Start looks for the agent process and, if it is found, opens a pipe whose name carries
 * the agent's process id and marks the handler initialized. Each query goes through
 * SendPipeMessage, which returns null while the handler is not initialized, so callers get 0,
 * false or nothing instead of an error. Call Start before any query and Close when done.
 */
using System;
using dramevel.nw.nwbc.desktopagent.pipe;
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.desktopagent.Commands;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.remoting.implementation;

namespace dramevel.nw.nwbc.urlhandler.DesktopAgent
{
    /// <summary>
    /// This is the client-side handler which will send named pipe messages to the NdaPipServer (which is a part of
    /// the NwbcDesktopAgent
    /// </summary>
    public class DesktopAgentHandler
    {
        // Named Pipe Helpers
        protected readonly NdaPipeClient PipeClient;

        protected bool FeatureOff;
        /// <summary>
        /// Becomes true only after OpenPipe succeeds, and IsEnabled reads it, so a failed or
        /// skipped connection turns every query into its default result.
        /// </summary>
        protected bool IsInitialized;

        public DesktopAgentHandler()
        {
            // Set Pipe Namespace for NWBC Shell
            Config.SetGlobalXML_NS("NwbcDA");
            // Queries stay disabled until ConnectToDesktopAgent has opened the pipe.
            IsInitialized = false;
            PipeClient = new NdaPipeClient();
        }

        public virtual void Start()
        {
            using (new Footprint())
            {
                // If no agent process is running, the handler stays uninitialized and no pipe is
                // touched.
                if (ProcessTools.CheckIfAProcessIsRunning("NwbcDesktopAgent"))
                {
                    ConnectToDesktopAgent();
                }
                else
                {
                    Log.Verbose("No running desktop agent found. No instance of NWBC found");
                }
            }
        }

        public void Close()
        {
            using (new Footprint())
            {
                PipeClient.ClosePipe();
            }
        }

        private void ConnectToDesktopAgent()
        {
            using (new Footprint())
            {
                int processId = ProcessTools.GetProcessId("NwbcDesktopAgent");
                // The pipe name is built from the agent's process id; for example, process id 4242
                // gives \\.\pipe\nwbc-desktop-agent-4242.
                string pipeName = string.Format("\\\\.\\pipe\\{0}-{1}", "nwbc-desktop-agent", processId);

                Log.Verbose("Found running desktop agent with process name=NwbcDesktopAgent and Process Id=" + processId + ". Try to connect to pipe: " + pipeName);
                try
                {
                    PipeClient.OpenPipe(pipeName);
                    // This runs only when OpenPipe did not throw, so a failed open leaves the
                    // handler disabled; the exception is logged as a warning and not rethrown.
                    IsInitialized = true;
                }
                catch (Exception exception)
                {
                    Log.Warn("NdaHandler could not be initialized: " + exception.Message);
                }
            }
        }

        /// <summary>
        /// Virtual, so a subclass can add its own conditions for talking to the agent.
        /// </summary>
        protected virtual bool IsEnabled
        {
            get { return IsInitialized; }
        }

        public int GetNwbcInstanceCount()
        {
            using (new Footprint())
            {
                if (IsEnabled)
                {
                    var pipeAnswer = SendPipeMessage("UrlHandlerGetInstanceCount", new UrlHandlerGetInstanceCount());
                    return NdaObjectConverter.PipeMessageToInt32(pipeAnswer);
                }
                return 0;
            }
        }

        /// <summary>
        /// The ref outputs are written only when the agent reports foundConnection, so otherwise
        /// the caller's values are left as they were. It returns false when the handler is
        /// disabled, when there is no answer, or when parsing throws (the exception is logged).
        /// </summary>
        public bool GetConnectionByUrl(String url, ref String serviceId, ref String systemId, ref String name)
        {
            using (new Footprint())
            {
                if (IsEnabled)
                {
                    var pipeAnswer = SendPipeMessage("UrlHandlerGetConnectionForUrl", new UrlHandlerGetConnectionForUrl(url));
                    if (pipeAnswer != null)
                    {
                        try
                        {
                            // Parse has to run before any GetParameterValue call reads the
                            // answer's parameters.
                            pipeAnswer.Parse();

                            bool foundConnection;
                            pipeAnswer.GetParameterValue("foundConnection", out foundConnection);
                            if (foundConnection)
                            {
                                pipeAnswer.GetParameterValue("serviceId", out serviceId);
                                pipeAnswer.GetParameterValue("systemId", out systemId);
                                pipeAnswer.GetParameterValue("name", out name);
                            }

                            return foundConnection;
                        }
                        catch (Exception ex)
                        {
                            Log.LogException(ex, "NwbcUrlHandle.NdaHandler.GetConnectionByUrl");
                        }
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// wndHandle is written whenever the answer parses, even if reuseConnection comes back
        /// false. Any failure gives false, so the caller falls back to starting a new process.
        /// </summary>
        public bool CheckSameConnection(string serviceId, string systemId, string description, string client, string user, string language, ref IntPtr wndHandle)
        {
            using (new Footprint())
            {
                if (IsEnabled)
                {
                    var pipeAnswer = SendPipeMessage("UrlHandlerCheckSameConnection", new UrlHandlerCheckSameConnection(serviceId, systemId, description, client, user, language));
                    if (pipeAnswer != null)
                    {
                        try
                        {
                            pipeAnswer.Parse();

                            bool reuseConnection;
                            pipeAnswer.GetParameterValue("reuseConnection", out reuseConnection);
                            pipeAnswer.GetParameterValue("wndHandle", out wndHandle);

                            return reuseConnection;
                        }
                        catch (Exception ex)
                        {
                            Log.LogException(ex, "NwbcUrlHandle.NdaHandler.CheckSameConnection");
                        }
                    }
                }
                return false;
            }
        }

        public void HandleShortcut(IntPtr wndHandle, String argument, ArgumentType type)
        {
            using (new Footprint())
            {
                if (IsEnabled)
                {
                    // Sent without waiting for a result: the returned answer is ignored.
                    SendPipeMessage("UrlHandlerHandleShortcut", new UrlHandlerHandleShortcut(wndHandle, argument, type));
                }
            }
        }

        protected virtual PipeAnswer SendPipeMessage(string msgName, PipeMessage msg)
        {
            using (new Footprint(null, "Try to send ShellWndCommand => ", msgName))
            {
                // The check is repeated here so that every caller, including overrides, gets null
                // rather than a pipe call while the handler is not connected.
                if (IsEnabled)
                {
                    var response = new PipeAnswer();
                    // SendMsg fills the freshly created answer through the ref parameter.
                    PipeClient.SendMsg(msg, ref response);

                    return response;
                }

                Log.Verbose("Feature not allowed or not yet initialized");

                return null;
            }
        }
    }
}
