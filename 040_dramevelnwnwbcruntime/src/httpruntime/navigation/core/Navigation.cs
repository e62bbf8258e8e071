using System;
using System.Linq;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.httpruntime.navigation.core
{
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
        public Connection Connection { get; set; }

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

        bool IsCustomTitle { get; set; }

        string Url { get; set; }

        string IconPath { get; set; }

        bool IsPinned { get; set; }

        int SortIndex { get; set; }

        TabType Type { get; set; }

        CanvasAppType CanvasType { get; set; }
    }

    public class Tab : ITab
    {
        public string TabId { get; set; }

        public string NodeId { get; set; }

        public string Title { get; set; }

        public string CustomTitle { get; set; }

        public bool IsCustomTitle { get; set; }

        public string Url { get; set; }

        public string IconPath { get; set; }

        public bool IsPinned { get; set; }

        public int SortIndex { get; set; }

        public TabType Type { get; set; }

        public CanvasAppType CanvasType { get; set; }
    }
}
