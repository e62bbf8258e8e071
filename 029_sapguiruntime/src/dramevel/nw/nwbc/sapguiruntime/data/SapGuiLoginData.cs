/*
 * Holds the logon data of one SAP GUI connection: the connection, client, user, language and
 * password, with the password kept as a SecureString. The class is serializable and implements
 * ISapGuiLoginData. ToString masks the password.
 */
using System;
using System.Security;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.sapguiruntime.login;

namespace dramevel.nw.nwbc.sapguiruntime.data
{
    [Serializable]
    public class SapGuiLoginData : ISapGuiLoginData
    {
        public Connection Connection { get; set; }
        public string LoginLanguage { get; set; }
        public string Client { get; set; }
        public string LoginUser { get; set; }
        public string ConnectionName { get; set; }
        public SecureString Password { get; set; }
        public bool IsLoggedInViaPopup { get; set; }

        /// <summary>
        /// Always prints *** in place of the password whatever it holds, and leaves out Connection
        /// and ConnectionName.
        /// </summary>
        public override string ToString()
        {
            string toRet = $"SapGuiLoginData = Client: {Client}; User: {LoginUser}; Password: ***; Language: {LoginLanguage}";
            return toRet;
        }
    }
}
