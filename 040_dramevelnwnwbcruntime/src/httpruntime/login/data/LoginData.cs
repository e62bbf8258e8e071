using System.Security;
using dramevel.nw.nwbc.httpruntime.login.backend;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.httpruntime.login.data
{
    /// <summary>
    /// What a logon to an HTTP system found out: the URLs it went through, user, client, language and the kind of
    /// authentication. Shells hand it to the desktop agent, so another window of the same system can reuse it.
    /// </summary>
    public class LoginData : ILoginData
    {
        public Connection Connection { get; set; }

        public string ConnectionName { get; set; }

        public string ConnectionUrl { get; set; }

        public string LogonUrl { get; set; }

        public string RedirectedLoginUrl { get; set; }

        public string Server { get; set; }

        public string LoginUser { get; set; }

        public string Client { get; set; }

        public string LoginLanguage { get; set; }

        public string AbapRuntimeVersion { get; set; }

        public SecureString ReentranceTicket { get; set; }

        public bool IsBasicAuthentification { get; set; }

        public bool IsAccessibilityMode { get; set; }

        public override string ToString() =>
            "ConnectionName=" + ConnectionName + "; ConnectionUrl=" + ConnectionUrl + "; LogonUrl=" + LogonUrl +
            "; RedirectedLoginUrl=" + RedirectedLoginUrl + "; Server=" + Server + "; LoginUser=" + LoginUser +
            "; Client=" + Client + "; LoginLanguage=" + LoginLanguage + "; AbapRuntimeVersion=" + AbapRuntimeVersion +
            "; IsBasicAuthentification=" + IsBasicAuthentification + "; IsAccessibilityMode=" + IsAccessibilityMode;
    }
}
