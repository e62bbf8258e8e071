/*
 * Lets a node's texts, URL and side panel applications be edited in place through an interface,
 * which MutableNode implements by passing each member to its own same-named property.
 */
using System.Collections.Generic;

namespace dramevel.nw.nwbc.model.api.runtime
{
    /// <summary>A node whose texts, URL and side panel applications may be changed in place.</summary>
    public interface IMutableNode2
    {
        string DisplayName { get; set; }

        string Description { get; set; }

        string Url { get; set; }

        List<Node> SidePanelApplications { get; set; }
    }

    public partial class MutableNode : IMutableNode2
    {
        /// <summary>
        /// These are explicit implementations, so the members are reachable only through an
        /// IMutableNode2 reference.
        /// </summary>
        string IMutableNode2.DisplayName { get => DisplayName; set => DisplayName = value; }

        string IMutableNode2.Description { get => Description; set => Description = value; }

        string IMutableNode2.Url { get => Url; set => Url = value; }

        List<Node> IMutableNode2.SidePanelApplications { get => SidePanelApplications; set => SidePanelApplications = value; }
    }
}
