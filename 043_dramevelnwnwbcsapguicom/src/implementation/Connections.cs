namespace dramevel.nw.nwbc.sapgui_com.implementation
{
    using dramevel.nw.nwbc.config.ServiceLandscape;
    using dramevel.nw.nwbc.model.api.runtime;

    /// <summary>
    /// A connection to a back-end reached through another (primary) connection, such as a system a page of the
    /// primary one navigates to. It has no logon pad entry of its own: GUI sessions take the primary connection's.
    /// </summary>
    public abstract class AbapSecondaryConnection : HttpBaseConnection
    {
        protected AbapSecondaryConnection(string name, Runtime runtime, ILandscapeItem landscapeService) : base(name, runtime, landscapeService)
        {
        }
    }

    public partial class SapLogonDescription
    {
        /// <summary>The logon pad entry of that name (a connection's SAP GUI logon description names its entry).</summary>
        public static implicit operator SapLogonDescription(string name) => name == null ? null : new SapLogonDescription("", name);
    }

    /// <summary>How GUI sessions take part in the shell's session handling.</summary>
    public static class SessionManager
    {
        /// <summary>
        /// How often (in seconds) a GUI session tells the shell that the user is working in it, so the shell's idle
        /// timeout (ADMIN_DEFINED_IDLE_TIMEOUT) does not end sessions in use; 0 when no idle timeout is set.
        /// </summary>
        public static int UserActivityNotifyInterval
        {
            get
            {
                int? timeout = config.NwbcConfiguration.Instance.GetSinglePropertyValue<int?>(config.CfgEnums.ADMIN_DEFINED_IDLE_TIMEOUT);
                return timeout.HasValue && timeout.Value > 0 ? System.Math.Max(1, timeout.Value / 4) : 0;
            }
        }
    }
}
