/*
 * Describes the logon data of a SAP GUI connection; SapGuiConnection exposes one instance of it
 * and resets IsLoggedInViaPopup on every Connect.
 */
using System.Security;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.sapguiruntime.login
{
    public interface ISapGuiLoginData
    {
        Connection Connection { get; set; }
        string LoginLanguage { get; set; }
        string Client { get; set; }
        string LoginUser { get; set; }
        string ConnectionName { get; set; }
        SecureString Password { get; set; }
        bool IsLoggedInViaPopup { get; set; }
    }
}
