/*
 * Finds or starts the process agent executable, then talks to it over a named pipe that is
 * specific to one agent process. AgentUtil looks up a running agent by process name, or launches
 * it from the program's folder, and returns its id. OpenChannel is then given that id, opens the
 * pipe and starts a background reader. Every outgoing call becomes a UTF-16 XML command written as
 * one pipe message. The reader thread parses each incoming message, passes it to the
 * IClientListener and replies to ExecStartupCmd. The pipe handle is shared by both threads. Sends
 * before OpenChannel or after a close are silently dropped.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.processagent.contract;
using dramevel.nw.nwbc.remoting.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.processagent
{
    /// <summary>The names the process agent is found by.</summary>
    public static class ProcessAgentDefs
    {
        /// <summary>
        /// The process name has no ".exe", as GetProcessesByName expects; StartProcess appends the
        /// extension.
        /// </summary>
        public const string PROCESS_NAME = "NwbcProcessAgent";
        /// <summary>
        /// Only the prefix of the pipe name; OpenChannel adds the agent's process id to it.
        /// </summary>
        public const string PIPE_NAME = "nwbc-process-agent";
    }
}

namespace dramevel.nw.nwbc.processagent.utils
{
    /// <summary>Finds or starts the process agent (an executable beside the program).</summary>
    public static class AgentUtil
    {
        /// <summary>The id of a running process agent; -1 when none runs.</summary>
        public static int CheckIfAProcessIsRunning() =>
            Process.GetProcessesByName(ProcessAgentDefs.PROCESS_NAME).Select(p => p.Id).DefaultIfEmpty(-1).First();

        /// <summary>Starts the process agent and returns its id; -1 when it could not be started.</summary>
        public static int StartProcess(bool showHostWnd)
        {
            // When the main assembly's directory is null, only the bare file name is left.
            string exe = Path.Combine(Path.GetDirectoryName(SystemUtil.GetMainAssembly().Location) ?? "", ProcessAgentDefs.PROCESS_NAME + ".exe");
            try
            {
                // CreateNoWindow only takes effect because UseShellExecute is false; the agent's
                // window is shown only when showHostWnd is true.
                Process process = Process.Start(new ProcessStartInfo(exe) { UseShellExecute = false, CreateNoWindow = !showHostWnd });
                // Process.Start may return null; that also yields -1.
                return process?.Id ?? -1;
            }
            catch (Exception e)
            {
                // A failed start is logged rather than thrown, so callers only ever see -1.
                Log.LogException(e, "Could not start " + exe);
                return -1;
            }
        }
    }

    /// <summary>
    /// The channel of a shell process to the process agent: a pipe <c>nwbc-process-agent-&lt;pid&gt;</c> carrying
    /// pipe messages. The client tells the agent about its windows, connection and settings; a reader thread passes
    /// the agent's requests to the <see cref="IClientListener"/> and answers them.
    /// </summary>
    public class AgentClient : PipeBase
    {
        /// <summary>
        /// Called on the reader thread, so the listener's methods do not run on the thread that
        /// opened the channel.
        /// </summary>
        private readonly IClientListener _listener;
        /// <summary>
        /// Serialises writes from callers' threads with the reply the reader thread sends for
        /// ExecStartupCmd.
        /// </summary>
        private readonly object _writeLock = new object();

        public AgentClient(IClientListener listener)
        {
            _listener = listener;
        }

        /// <summary>
        /// Raised synchronously at the end of a successful OpenChannel, after the reader thread has
        /// started.
        /// </summary>
        public event Action CommuncationChannelReady;

        /// <summary>
        /// Raised by CloseChannel, and also on the reader thread when the pipe breaks while
        /// reading.
        /// </summary>
        public event Action CommunicationChannelClosed;

        /// <summary>
        /// Raised when a write fails; Send has already closed the pipe by then.
        /// </summary>
        public event Action CommunicationChannelFaulted;

        /// <summary>Connects to the agent of the process; false when it has no pipe (yet).</summary>
        public bool OpenChannel(int processId)
        {
            _PipeName = string.Format(PipeNamePattern, ProcessAgentDefs.PIPE_NAME, processId);
            // Opens a pipe the agent must already have created; if it has not, IsPipeOpen fails
            // and the caller may retry later.
            _hPipe = NamedPipeInterop.CreateFile(_PipeName, 0xC0000000, 0, IntPtr.Zero, 3, 0, 0);
            if (!IsPipeOpen())
            {
                return false;
            }

            // Message read mode makes each ReadMessage return one whole command sent by the agent.
            int mode = NamedPipeInterop.PIPE_READMODE_MESSAGE;
            NamedPipeInterop.SetNamedPipeHandleState(_hPipe, ref mode, IntPtr.Zero, IntPtr.Zero);
            // A background thread, so it does not keep the process alive at exit.
            new Thread(ReadLoop) { IsBackground = true, Name = "ProcessAgentClient" }.Start();
            CommuncationChannelReady?.Invoke();
            return true;
        }

        public void CloseChannel()
        {
            // The check keeps a second close from raising CommunicationChannelClosed again.
            if (IsPipeOpen())
            {
                ClosePipe();
                CommunicationChannelClosed?.Invoke();
            }
        }

        public void RegisterProcess() => Send("RegisterProcess", "processId", Process.GetCurrentProcess().Id.ToString());

        public void SetTraceLevel(TraceLevel level) => Send("SetTraceLevel", "level", level.ToString());

        /// <summary>
        /// The handle is sent as a 64-bit decimal, whether the process is 32-bit or 64-bit.
        /// </summary>
        public void RegisterShellWnd(IntPtr wndHandle) => Send("RegisterShellWnd", "wndHandle", wndHandle.ToInt64().ToString());

        public void ShellWndActivated(IntPtr wndHandle) => Send("ShellWndActivated", "wndHandle", wndHandle.ToInt64().ToString());

        public void UnregisterShellWnd(IntPtr wndHandle) => Send("UnregisterShellWnd", "wndHandle", wndHandle.ToInt64().ToString());

        /// <summary>Tells the agent the process's connection; null: it has none.</summary>
        public void UpdateConnection(ConnectionData data) =>
            Send("UpdateConnection",
                "isConnected", data != null ? "1" : "0",
                "serviceId", data?.ServiceId, "systemId", data?.SystemId, "connectionName", data?.ConnectionName,
                "type", data?.Type.ToString(), "url", data?.Url, "client", data?.Client, "user", data?.User, "language", data?.Language);

        public void SyncDataNeeded(string serviceId, DataSource dataSource, bool toSender) =>
            Send("SyncDataNeeded", "serviceId", serviceId, "dataSource", dataSource.ToString(), "toSender", toSender ? "1" : "0");

        public void ConfigPropertyChanged(int propertyId, string value) =>
            Send("ConfigPropertyChanged", "propertyId", propertyId.ToString(), "value", value);

        public void ClearFilesOnExit(DataSource dataSource) => Send("ClearFilesOnExit", "dataSource", dataSource.ToString());

        /// <summary>A command with its parameters, its elements prefixed with the program's pipe namespace prefix.</summary>
        private static string BuildMessage(string command, params string[] nameValues)
        {
            // With Config.XML_NS set to "ns", the elements are ns:Command, ns:params and ns:param,
            // and the prefix is declared on the root; when it is unset, there is no prefix and no
            // declaration.
            string p = Config.XML_NS.IsSet() ? Config.XML_NS + ":" : "";
            string ns = p.Length > 0 ? " xmlns:" + Config.XML_NS + "=\"http://www.w3.org/2001/XMLSchema\"" : "";
            var xml = new StringBuilder();
            // The declared encoding matches the UTF-16 bytes that Send produces.
            xml.Append("<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n<").Append(p).Append("Command name=\"").Append(ConvertUtils.EncodeForXml(command))
                .Append('"').Append(ns).Append("><").Append(p).Append("params>");
            // Arguments are read as name/value pairs; an odd trailing name is ignored, so
            // ("a","1","b") yields only a=1.
            for (int i = 0; i + 1 < nameValues.Length; i += 2)
            {
                // Names and values are XML-escaped; a null value is written as an empty param.
                xml.Append('<').Append(p).Append("param name=\"").Append(ConvertUtils.EncodeForXml(nameValues[i])).Append("\">")
                    .Append(ConvertUtils.EncodeForXml(nameValues[i + 1] ?? "")).Append("</").Append(p).Append("param>");
            }

            return xml.Append("</").Append(p).Append("params></").Append(p).Append("Command>").ToString();
        }

        private void Send(string command, params string[] nameValues)
        {
            // Calls made before OpenChannel or after a close do nothing and raise no event.
            if (!IsPipeOpen())
            {
                return;
            }

            var message = new PipeBuffer();
            byte[] bytes = Encoding.Unicode.GetBytes(BuildMessage(command, nameValues));
            message.Write(bytes, 0, bytes.Length);
            try
            {
                lock (_writeLock)
                {
                    // Only the write is locked; the message bytes are built outside the lock.
                    WriteMessage(message);
                }
            }
            catch (Win32Exception e)
            {
                Log.LogException(e, "Process agent channel failed on " + command);
                // Closing the pipe makes later Sends return early and ends the reader loop.
                ClosePipe();
                CommunicationChannelFaulted?.Invoke();
            }
        }

        /// <summary>Reads the agent's requests until the pipe breaks and passes them to the listener.</summary>
        private void ReadLoop()
        {
            try
            {
                // Ends once the pipe is closed by CloseChannel or by a failed Send.
                while (IsPipeOpen())
                {
                    var message = new CommandMessage();
                    // Blocks until the agent sends a message; the handled pipe errors below end
                    // the loop.
                    ReadMessage(message);
                    message.Parse();
                    Dispatch(message);
                }
            }
            catch (Exception e) when (e is Win32Exception || e is IOException || e is ObjectDisposedException)
            {
                Log.Debug("Process agent channel closed: " + e.Message);
                // Raised on the reader thread, not on the thread that opened the channel.
                CommunicationChannelClosed?.Invoke();
            }
        }

        private void Dispatch(CommandMessage message)
        {
            message.GetParameterValue("serviceId", out string serviceId);
            message.GetParameterValue("dataSource", out string dataSource);
            // The result of TryParse is ignored, so a missing or unknown data source becomes
            // default(DataSource).
            Enum.TryParse(dataSource, out DataSource source);
            switch (message.CommandName)
            {
                case "RefreshJumpList":
                    _listener.RefreshJumpList();
                    break;
                case "SyncData":
                    _listener.SyncData(serviceId, source);
                    break;
                case "ConfigPropertyChanged":
                    message.GetParameterValue("propertyId", out int propertyId);
                    message.GetParameterValue("value", out string value);
                    _listener.ConfigPropertyChanged(propertyId, value);
                    break;
                case "ExecStartupCmd":
                    message.GetParameterValue("startupCmd", out string startupCmd);
                    message.GetParameterValue("type", out string type);
                    // An unknown or missing type likewise becomes default(StartupType).
                    Enum.TryParse(type, out StartupType startupType);
                    bool accepted = _listener.TryExecStartupCmd(startupCmd, startupType);
                    // The answer goes back through Send and its lock while the reader thread is
                    // still inside Dispatch.
                    Send("ExecStartupCmdResult", "accepted", accepted ? "1" : "0");
                    break;
                default:
                    // Any other name goes here, including null when the message had no named
                    // Command element.
                    _listener.CommandReceived(message.CommandName);
                    break;
            }
        }

        /// <summary>A message of the agent; it remembers the name of its command.</summary>
        private class CommandMessage : ParamPipeMessage
        {
            public string CommandName { get; private set; }

            protected override void StartElement(string namespaceUri, string sName, string qName, System.Collections.Generic.Dictionary<string, string> attributes)
            {
                base.StartElement(namespaceUri, sName, qName, attributes);
                // Only the name attribute of the Command element is kept; params are handled by
                // the base class.
                if (sName == "Command" && attributes.TryGetValue("name", out string name))
                {
                    CommandName = name;
                }
            }
        }
    }
}
