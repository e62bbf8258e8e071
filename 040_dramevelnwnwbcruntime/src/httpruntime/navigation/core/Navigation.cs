using System;
using System.Globalization;
using System.Linq;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.httpruntime.navigation.core
{
    /// <summary>Identifies a browser window (tab) of a back-end application; unset until the back end names it.</summary>
    public class WindowId
    {
        public string _id;

        public WindowId(string id = null)
        {
            _id = id;
        }

        public override bool Equals(object obj) => obj is WindowId other && other._id == _id;

        public override int GetHashCode() => (_id ?? "").GetHashCode();

        public override string ToString() => _id;
    }

    /// <summary>Where a node of the navigation tree comes from.</summary>
    public enum NavigationNodeType
    {
        NODE_LOCAL_NAVIGATION,
        NODE_REMOTE_BOOKMARK,
        NODE_REMOTE_NAVIGATION,
    }

    /// <summary>A node of a connection's navigation tree (menu, work centre).</summary>
    public class NavigationNode : MutableNode
    {
        public NavigationNode(Connection connection, string displayName, string id, string url, CanvasAppType type,
            NavigationNodeType nodeType = NavigationNodeType.NODE_LOCAL_NAVIGATION) : base(connection, displayName, id, url, type)
        {
            NodeType = nodeType;
        }

        public NavigationNodeType NodeType { get; }
    }

    /// <summary>A node that starts a transaction of an ABAP system.</summary>
    public class AbapTransactionNode : MutableNode
    {
        public AbapTransactionNode(Connection connection, string transactionCode, string url)
            : base(connection, transactionCode, "TR:" + transactionCode, url, CanvasAppType.SAPGUI)
        {
            TransactionCode = transactionCode;
        }

        public string TransactionCode { get; }
    }

    /// <summary>A node reached by object-based navigation (the back end picks the target for an object and operation).</summary>
    public class ObnNode : MutableNode
    {
        public ObnNode(Connection connection, string displayName, string id, string url) : base(connection, displayName, id, url, CanvasAppType.Web)
        {
        }
    }

    /// <summary>What a search for the applications associated with a node looks for.</summary>
    public class SearchParams
    {
        public HttpConnection Connection { get; set; }

        public string Service { get; set; }

        public string NodeId { get; set; }

        public string Transaction { get; set; }

        public string Url { get; set; }

        public bool Expand { get; set; }

        /// <summary>A key that is equal for equal searches (to cache their results).</summary>
        public string GenerateKey() =>
            string.Join("|", Connection?.Name, Service, NodeId, Transaction, Url, Expand ? "X" : "");
    }

    /// <summary>A tab as it is kept (pinned tabs): what it shows and where it stands.</summary>
    public interface ITab
    {
        string TabId { get; set; }

        string NodeId { get; set; }

        string Title { get; set; }

        string CustomTitle { get; set; }

        bool IsCustomTitle { get; }

        string Url { get; set; }

        string IconPath { get; set; }

        bool IsPinned { get; set; }

        int SortIndex { get; set; }

        CanvasAppType Type { get; set; }

        CanvasType CanvasType { get; set; }
    }

    public class Tab : ITab
    {
        public string TabId { get; set; }

        public string NodeId { get; set; }

        public string Title { get; set; }

        public string CustomTitle { get; set; }

        public bool IsCustomTitle => CustomTitle.IsSet();

        public string Url { get; set; }

        public string IconPath { get; set; }

        public bool IsPinned { get; set; }

        public int SortIndex { get; set; }

        public CanvasAppType Type { get; set; }

        public CanvasType CanvasType { get; set; }
    }

    /// <summary>Texts about the system of a connection for titles and the about box.</summary>
    public static class HttpRuntimeUtil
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
            UserLanguageAndSystemClient = SystemClientAndUserLanguage | 32,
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
        /// The asked parts of the connection's system (the active connection for null), "SID/client user language",
        /// user and language first for <see cref="SystemInfoString.UserLanguageAndSystemClient"/>; empty without a connection.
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
            string[] ordered = parts == SystemInfoString.UserLanguageAndSystemClient ? new[] { user, system } : new[] { system, user };
            return string.Join(" ", ordered.Where(p => p.Length > 0));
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
