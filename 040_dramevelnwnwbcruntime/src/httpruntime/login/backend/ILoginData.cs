/*
 * A mutable record of what a logon collects for one connection, from its name and URLs to the
 * user, client, language and ticket; every member has a setter, so the logon control and its
 * callers share and fill it.
 */
using System.Security;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.httpruntime.login.backend
{
    /// <summary>The data a logon control fills in while it logs on to a connection.</summary>
    public interface ILoginData
    {
        Connection Connection { get; set; }

        string ConnectionName { get; set; }

        string ConnectionUrl { get; set; }

        string LogonUrl { get; set; }

        string RedirectedLoginUrl { get; set; }

        string Server { get; set; }

        string LoginUser { get; set; }

        string Client { get; set; }

        string LoginLanguage { get; set; }

        string AbapRuntimeVersion { get; set; }

        /// <summary>
        /// Held as a SecureString rather than a string, so the ticket stays encrypted in memory and
        /// must be converted explicitly wherever its text is needed.
        /// </summary>
        SecureString ReentranceTicket { get; set; }

        bool IsBasicAuthentification { get; set; }

        bool IsAccessibilityMode { get; set; }
    }
}
