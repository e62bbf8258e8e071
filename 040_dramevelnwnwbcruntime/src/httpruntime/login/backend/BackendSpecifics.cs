using System;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.httpruntime.login.backend
{
    /// <summary>The query parameters a logon URL of a kind of back end takes; each returns "" for an unset value.</summary>
    public class UrlQueryArguments
    {
        private readonly string _user;
        private readonly string _password;
        private readonly string _client;
        private readonly string _language;

        public UrlQueryArguments(string user, string password, string client, string language)
        {
            _user = user;
            _password = password;
            _client = client;
            _language = language;
        }

        private static string Argument(string name, string value) =>
            name == null || !value.IsSet() ? "" : "&" + name + "=" + Uri.EscapeDataString(value);

        public string User(string value) => Argument(_user, value);

        public string Password(string value) => Argument(_password, value);

        public string Client(string value) => Argument(_client, value);

        public string Language(string value) => Argument(_language, value);
    }

    /// <summary>
    /// How the logon of a kind of back end looks: the names of its logon form fields and URL parameters, and the
    /// headers a reentrance ticket is sent in.
    /// </summary>
    public class BackendSpecifics
    {
        private static readonly BackendSpecifics Abap = new BackendSpecifics(
            new UrlQueryArguments("sap-user", "sap-password", "sap-client", "sap-language"),
            "sap-user", "sap-client", "sap-language", "sap-system-login-basic_auth");

        private static readonly BackendSpecifics Portal = new BackendSpecifics(
            new UrlQueryArguments("j_username", "j_password", null, null),
            "j_username", null, null, null);

        private BackendSpecifics(UrlQueryArguments arguments, string userField, string clientField, string languageField, string basicAuthField)
        {
            UrlQueryArguments = arguments;
            UserField = userField;
            ClientField = clientField;
            LanguageField = languageField;
            BasicAuthField = basicAuthField;
        }

        /// <summary>The back end of a connection type; null for a type without HTTP logon.</summary>
        public static BackendSpecifics Get(ConnectionType type)
        {
            switch (type)
            {
                case ConnectionType.HTTP:
                case ConnectionType.FIORI:
                case ConnectionType.Netweaver_SapGui:
                    return Abap;
                case ConnectionType.CONNECTION_TYPE_PORTAL:
                    return Portal;
                default:
                    return null;
            }
        }

        public UrlQueryArguments UrlQueryArguments { get; }

        /// <summary>The header that carries client and reentrance ticket.</summary>
        public string MySapSso => "MYSAPSSO2";

        /// <summary>The header that carries the URL to go on to after the ticket was checked.</summary>
        public string MySapRed => "mysapred";

        public string UserField { get; }

        public string ClientField { get; }

        public string LanguageField { get; }

        public string BasicAuthField { get; }

        /// <summary>The value of a form field among the posted name=value pairs; <paramref name="found"/> tells whether it was there.</summary>
        public string GetFormField(string[] fields, string fieldName, ref bool found)
        {
            if (fieldName == null || fields == null)
            {
                return null;
            }

            foreach (string field in fields)
            {
                int equals = field.IndexOf('=');
                if (equals > 0 && string.Equals(field.Substring(0, equals), fieldName, StringComparison.OrdinalIgnoreCase))
                {
                    found = true;
                    return field.Substring(equals + 1);
                }
            }

            return null;
        }
    }

    /// <summary>Status codes a navigation fails with besides the HTTP ones.</summary>
    public static class HttpStatusCodes
    {
        /// <summary>The browser's code for a server that cannot be found.</summary>
        public const int INET_E_RESOURCE_NOT_FOUND = unchecked((int)0x800C0005);
    }
}
