using System;
using System.Globalization;
using System.Linq;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.httpruntime.util
{
    /// <summary>Texts about the system of a connection for titles and the about box.</summary>
    public static partial class HttpRuntimeUtil
    {
        [Flags]
        public enum SystemInfoString
        {
            User = 1,
            System = 2,
            Client = 4,
            Language = 8,
            Tenant = 16,
            SystemClient = System | Client,
            UserLanguage = User | Language,
            SystemClientAndUserLanguage = System | Client | User | Language,
            SYSTEM_ID = 64 | System,
            CLIENT = 64 | Client,
            USER = 64 | User,
            LANGU = 64 | Language,
            SYSID_CLIENT = 64 | SystemClient,
            USER_LANGU = 64 | UserLanguage,
            SYSID_CLIENT_USER_LANGU_1 = 64 | SystemClientAndUserLanguage,
            SYSID_CLIENT_USER_LANGU_2 = 128 | SystemClientAndUserLanguage,
        }

        /// <summary>
        /// The asked parts of the connection's system (the active connection for null), "SID/client user language";
        /// empty without a connection.
        /// </summary>
        public static string GetSystemInfo(SystemInfoString parts, Connection connection)
        {
            connection = connection ?? FederatedRuntime.INSTANCE?.ActivePrimaryConnection;
            if (connection == null)
            {
                return "";
            }

            string system = string.Join("/", new[]
            {
                parts.HasFlag(SystemInfoString.System) ? connection.SystemId : null,
                parts.HasFlag(SystemInfoString.Client) ? connection.Client : null,
                parts.HasFlag(SystemInfoString.Tenant) ? connection.GetSysParamValue("Tenant") : null,
            }.Where(p => p.IsSet()));
            string user = string.Join(" ", new[]
            {
                parts.HasFlag(SystemInfoString.User) ? connection.CurrentUser : null,
                parts.HasFlag(SystemInfoString.Language) ? connection.Language : null,
            }.Where(p => p.IsSet()));
            return string.Join(" ", new[] { system, user }.Where(p => p.Length > 0));
        }

        /// <summary>The settings scope of the active connection (values kept per system); empty without one.</summary>
        public static string GetSettingsScope() => FederatedRuntime.INSTANCE?.ActiveConnectionSettingsScope ?? "";

        /// <summary>A stored date: ticks, or a date text in the invariant culture.</summary>
        public static DateTime StringDateToLongDateTime(string value) =>
            long.TryParse(value, out long ticks) ? new DateTime(ticks) : DateTime.Parse(value, CultureInfo.InvariantCulture);

        /// <summary>Turns an icon URI of the back end's icon font (sap-icon://name) into the name of the local icon.</summary>
        public static bool TryToGetCorrespondingIconKeyLocally(ref string iconKey)
        {
            const string prefix = "sap-icon://";
            if (iconKey == null || !iconKey.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) || iconKey.Length == prefix.Length)
            {
                return false;
            }

            iconKey = iconKey.Substring(prefix.Length);
            return true;
        }
    }
}
