using System.Collections.Generic;
using System.Security;
using System.Threading.Tasks;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.sapgui_com.api;
using dramevel.nw.nwbc.settings;

namespace dramevel.nw.nwbc.sapgui_com.implementation
{
    /// <summary>The parameters a GUI session is opened with, as the parameter service gathers them.</summary>
    public interface ISapGuiSessionParameters
    {
    }

    public class SapGuiSessionParameters : ISapGuiSessionParameters
    {
        public SapguiUrl Url { get; set; }
        public string User { get; set; }
        public string Language { get; set; }
        public string Client { get; set; }
        public SecureString Password { get; set; }
        public string SaplogonSystemDescriptionUuid { get; set; }
        public string SaplogonSystemDescriptionName { get; set; }
        public SapguiAppearance SapguiAppearance { get; set; }
        public SapGuiLogonMode LogonMode { get; set; }
        public RfcDestinationDetails rfcDetails { get; set; }
        public SncSsoLogonMode SncSsoMode { get; set; }
        public bool isGuiConnection { get; set; }
        public bool PrioritizeLogonTicket { get; set; }
        public SecureString LogonTicket { get; set; }
        public LogonTicketType LogonTicketType { get; set; }
        public SapguiEnvironment.ShortcutCommandType CommandType { get; set; }
        public AccSettings AccSettings { get; set; }
        public int userActivityNotifyInterval { get; set; }
        public SapguiAppearance.TriStateMode showJouleButton { get; set; }
    }

    /// <summary>The logon pad entry (id and name) a session is opened with.</summary>
    public partial class SapLogonDescription
    {
        public SapLogonDescription(string uuid, string name)
        {
            Uuid = uuid;
            Name = name;
        }

        public string Uuid { get; set; }
        public string Name { get; set; }

        public override string ToString() => Name + " (" + Uuid + ")";
    }

    /// <summary>An HTTP connection that can hand GUI sessions a logon ticket.</summary>
    public abstract class HttpBaseConnection : HttpConnection
    {
        protected HttpBaseConnection(string name, Runtime runtime, ILandscapeItem landscapeService) : base(name, runtime, landscapeService)
        {
        }

        /// <summary>True when the connection reaches its back-end through a web dispatcher.</summary>
        public virtual bool UsesWebDispatcher => false;

        /// <summary>The single sign-on cookie for that URL; null when there is none.</summary>
        public abstract SecureString GetSso2Cookie(string url);

        public abstract Task<KeyValuePair<LogonTicketType, SecureString>> GetSapguiLogonTicket(SapguiUrl url, string client, string systemId, SncSsoLogonMode sncSsoLogonMode);
    }
}
