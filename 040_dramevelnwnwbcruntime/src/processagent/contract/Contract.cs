using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.remoting.implementation;
using ConnectionType = dramevel.nw.nwbc.model.api.runtime.ConnectionType;

namespace dramevel.nw.nwbc.processagent.contract
{
    /// <summary>The connection of a process, as the process agent is told about it.</summary>
    public class ConnectionData
    {
        public string ServiceId { get; set; }

        public string SystemId { get; set; }

        public string ConnectionName { get; set; }

        public ConnectionType Type { get; set; }

        public string Url { get; set; }

        public string Client { get; set; }

        public string User { get; set; }

        public string Language { get; set; }
    }

    /// <summary>What the process agent asks of a shell process.</summary>
    public interface IClientListener
    {
        void CommandReceived(string cmdName);

        void RefreshJumpList();

        void SyncData(string serviceId, DataSource dataSource);

        void ConfigPropertyChanged(int propertyId, string sNewValue);

        /// <summary>True when this process takes over the start command (a link or a shortcut).</summary>
        bool TryExecStartupCmd(string startupCmd, StartupType type);
    }
}
