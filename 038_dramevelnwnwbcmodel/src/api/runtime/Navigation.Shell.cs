using System.Collections.Generic;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.httpruntime.navigation.core;
using dramevel.nw.nwbc.sapgui_com.api;

namespace dramevel.nw.nwbc.model.api.runtime
{
    public partial class NavigationContext
    {
        /// <summary>The client, language and user the application runs with on the system of an RFC destination.</summary>
        public RfcDestinationDetails RfcDestinationDetails { get; set; }

        public bool HasRfcDestination => RfcDestinationDetails != null;

        /// <summary>The window of the back end the navigation targets.</summary>
        public WindowAttributes WindowAttributes { get; set; } = new WindowAttributes();
    }

    /// <summary>The window a navigation targets (the back end's window id).</summary>
    public class WindowAttributes
    {
        public WindowId WindowId { get; set; } = new WindowId();
    }

    public partial class Node
    {
        /// <summary>The system name of the RFC destination the node's application runs on (another back end); null for none.</summary>
        public string RfcDestinationSystemName { get; set; }

        public bool HasRfcDestination => !string.IsNullOrEmpty(RfcDestinationSystemName);

        /// <summary>The links associated with the node's application (shown next to its tab).</summary>
        public List<Link> Links { get; set; }

        /// <summary>A favourite the system defined (not the user).</summary>
        public bool IsSystemFavorite { get; set; }

        /// <summary>The node a navigation to this node opens (a node standing for another gives that one).</summary>
        public virtual Node GetNodeForNavigation() => this;
    }

    public abstract partial class Connection
    {
        /// <summary>The node of the connection with the id; null when the connection knows none.</summary>
        public virtual Node FindNode(string id) => null;
    }
}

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
    }}

namespace dramevel.nw.nwbc
{
    using dramevel.nw.nwbc.httpruntime.navigation.core;

    public static class WindowIdExtensions
    {
        /// <summary>True when the back end named the window.</summary>
        public static bool IsSet(this WindowId windowId) => windowId != null && !string.IsNullOrEmpty(windowId._id);
    }
}
