using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.model.api;

namespace dramevel.nw.nwbc.model.api.runtime
{
    /// <summary>A runtime builds the connections of one kind of back end from the landscape.</summary>
    public abstract class Runtime
    {
        public abstract string Name { get; }

        public abstract List<Connection> Connections { get; }

        public abstract List<Connection> LoadConnections();
    }

    /// <summary>The state of a connection at one moment.</summary>
    public class ConnectionStatus
    {
        public ConnectionStatus(ConnectionState state)
        {
            State = state;
        }

        public ConnectionState State { get; }

        /// <summary>Why the state was reached (for example the reason a logon was cancelled).</summary>
        public string Details { get; set; }

        public static ConnectionStatus Default(ConnectionState state) => new ConnectionStatus(state);

        public override string ToString() => State.ToString();
    }

    /// <summary>
    /// A connection to a back-end system, made from a landscape service. Its logon details fall back to the
    /// service's; a runtime's subclass connects it.
    /// </summary>
    public abstract partial class Connection
    {
        private string _name;
        private string _url;
        private string _client;
        private string _language;
        private readonly Dictionary<string, string> _systemParameters = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        protected Connection(string name, Runtime runtime, ILandscapeItem landscapeService)
        {
            _name = name;
            Runtime = runtime;
            LandscapeService = landscapeService as LandscapeService;
            Status = ConnectionStatus.Default(ConnectionState.Unknown);
        }

        public virtual string Name
        {
            get => _name ?? LandscapeService?.Name;
            set => _name = value;
        }

        public Runtime Runtime { get; }

        public LandscapeService LandscapeService { get; set; }

        public ConnectionStatus Status { get; protected set; }

        public ConnectionType Type { get; set; }

        public virtual string Url
        {
            get => _url ?? LandscapeService?.Url;
            set => _url = value;
        }

        public virtual string SystemId { get => GetSysParamValue("SystemId"); set => SetSysParamValue("SystemId", value); }

        public virtual string CurrentUser => GetSysParamValue("User") ?? LandscapeService?.GetPropertyValue(CfgEnums.USER) as string;

        public virtual string Client
        {
            get => _client ?? LandscapeService?.GetPropertyValue(CfgEnums.CLIENT) as string;
            set => _client = value;
        }

        public virtual string Language
        {
            get => _language ?? LandscapeService?.GetPropertyValue(CfgEnums.LANG) as string;
            set => _language = value;
        }

        public virtual string ServerName => null;

        public virtual string Description => LandscapeService?.Description;

        /// <summary>True for a connection of the global (admin) landscape.</summary>
        public virtual bool CreatedByAdmin => LandscapeService != null && LandscapeService.Final;

        /// <summary>URL prefixes that belong to this connection; null when it has none.</summary>
        public virtual string[] BaseUrlPrefixes => null;

        public SncSsoLogonMode SncSsoMode { get; set; }

        /// <summary>A connection made for one start (for example from a shortcut) that is not in the landscape.</summary>
        public bool IsTemporaryConnection { get; set; }

        /// <summary>Raised when the state changes.</summary>
        public event Action<Connection, ConnectionState> StatusChanged;

        /// <summary>Raised when a logon ended, with the window it was made for and its outcome.</summary>
        public event Action<Connection, CanvasWindowId, Task<bool>> LogonFinished;

        public virtual Task Connect(CanvasWindowId windowId) => Connect(SncSsoLogonMode.Automatic, windowId);

        public abstract Task Connect(SncSsoLogonMode sncssoMode, CanvasWindowId windowId);

        /// <summary>Forgets the logon details entered for this connection.</summary>
        public virtual void ClearAll()
        {
            Client = null;
            Language = null;
        }

        public void SetStatus(ConnectionState state)
        {
            if (Status.State == state)
            {
                return;
            }

            Status = ConnectionStatus.Default(state);
            StatusChanged?.Invoke(this, state);
        }

        public void FireUICallBackLogonFinished(CanvasWindowId windowId, Task<bool> result) => LogonFinished?.Invoke(this, windowId, result);

        /// <summary>The connection to the back-end system whose parameters this connection reports.</summary>
        public virtual Connection Backend => this;

        /// <summary>A parameter of the back-end system (system id, user, release ...) as the logon reported it.</summary>
        public string GetSysParamValue(string name) => name != null && _systemParameters.TryGetValue(name, out string value) ? value : null;

        /// <summary>A parameter named by the id of a system information parameter.</summary>
        public string GetSysParamValue(Enum id) => GetSysParamValue(id.ToString());

        public T GetSysParamValueT<T>(Enum id)
        {
            string value = GetSysParamValue(id);
            return value == null ? default(T) : (T)Convert.ChangeType(value, Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T), System.Globalization.CultureInfo.InvariantCulture);
        }

        public bool GetSysParamValueAsBool(Enum id) =>
            GetSysParamValue(id) is string value && (value == "1" || value.Equals("true", StringComparison.OrdinalIgnoreCase) || value.Equals("X", StringComparison.OrdinalIgnoreCase));

        public void SetSysParamValue(string name, string value) => _systemParameters[name] = value;

        public void SetSysParamValue(Enum id, string value) => SetSysParamValue(id.ToString(), value);

        public void ResetSystemInfo() => _systemParameters.Clear();

        public override string ToString() => Type + " " + Name + " (" + Status + ")";
    }

    /// <summary>A connection a user logs on to directly (as opposed to one reached through another).</summary>
    public abstract class PrimaryConnection : Connection
    {
        protected PrimaryConnection(string name, Runtime runtime, ILandscapeItem landscapeService) : base(name, runtime, landscapeService)
        {
        }
    }
}
