/*
 * Holds the folder tree of a landscape and its message servers, each with its XML round trip. A
 * WorkspaceNode keeps items, which refer to services by GUID, and sub-nodes; a Workspace is a
 * top-level node. FromXml builds a node from its element, recursing into Node children and passing
 * the parent's read-only flag down. AddChildNode likewise gives a new child its parent's flag.
 * ToXml writes the same shape back. MessageServer is a plain record that reads and writes its
 * attributes by name.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Xml.Linq;

namespace dramevel.nw.nwbc.config.ServiceLandscape
{
    /// <summary>An entry of a folder: it points at a service by its GUID.</summary>
    public class WorkspaceItem
    {
        public WorkspaceItem(string serviceId, string guid = null)
        {
            ServiceId = serviceId;
            // An item has its own GUID, separate from the service it points at, so the same
            // service can be listed under several items.
            GUID = string.IsNullOrEmpty(guid) ? Guid.NewGuid().ToString() : guid;
        }

        public string GUID { get; }

        public string ServiceId { get; }
    }

    /// <summary>A folder of a landscape: the services it lists (items) and its sub-folders (nodes).</summary>
    public partial class WorkspaceNode
    {
        private readonly List<WorkspaceNode> _nodes = new List<WorkspaceNode>();

        public WorkspaceNode(string name, string guid = null, bool isReadOnly = false)
        {
            Name = name;
            GUID = string.IsNullOrEmpty(guid) ? Guid.NewGuid().ToString() : guid;
            IsReadOnly = isReadOnly;
        }

        public string GUID { get; }

        public string Name { get; set; }

        public string Description { get; set; }

        public bool Expanded { get; set; }

        public bool IsReadOnly { get; }

        public WorkspaceNode Parent { get; private set; }

        /// <summary>
        /// Nodes is the live list, while Items is a snapshot copy; changes to Items do not reach
        /// the folder. Item changes go through ItemsInternal, as DeleteWorkspaceItemByServiceId
        /// does.
        /// </summary>
        public List<WorkspaceNode> Nodes => _nodes;

        public ObservableCollection<WorkspaceItem> ItemsInternal { get; } = new ObservableCollection<WorkspaceItem>();

        public List<WorkspaceItem> Items => ItemsInternal.ToList();

        public WorkspaceItem AddChildItem(string serviceId)
        {
            // No duplicate check is made, so one service can be listed twice in a folder.
            // LandscapeFile.DeleteService therefore removes entries in a loop until none is found.
            var item = new WorkspaceItem(serviceId);
            ItemsInternal.Add(item);
            return item;
        }

        public WorkspaceNode AddChildNode(string name)
        {
            // A sub-folder of an admin folder is read-only as well.
            var node = new WorkspaceNode(name, null, IsReadOnly);
            AddNode(node);
            return node;
        }

        public bool RemoveChildNode(WorkspaceNode node) => _nodes.Remove(node);

        private void AddNode(WorkspaceNode node)
        {
            // Parent is set only here, so nodes added through this method or FromXml know their
            // parent.
            node.Parent = this;
            _nodes.Add(node);
        }

        /// <summary>This folder or a sub-folder whose items point at the service, with the item.</summary>
        internal WorkspaceItem FindItem(string serviceId, out WorkspaceNode owner)
        {
            // The search is depth-first: this folder's own items are checked before any
            // sub-folder, and the first match in list order wins. owner is the folder that
            // directly holds the item.
            WorkspaceItem item = ItemsInternal.FirstOrDefault(i => i.ServiceId == serviceId);
            if (item != null)
            {
                owner = this;
                return item;
            }

            foreach (WorkspaceNode node in _nodes)
            {
                item = node.FindItem(serviceId, out owner);
                if (item != null)
                {
                    return item;
                }
            }

            owner = null;
            return null;
        }

        internal static T FromXml<T>(XElement element, Func<string, string, T> create) where T : WorkspaceNode
        {
            // Missing Name or GUID attributes arrive as null, and a null GUID makes the
            // constructor assign a new one.
            T node = create((string)element.Attribute("Name"), (string)element.Attribute("GUID"));
            node.Description = (string)element.Attribute("Description");
            // A missing Expanded attribute means false. A value that is not a valid boolean makes
            // the cast throw FormatException.
            node.Expanded = (bool?)element.Attribute("Expanded") ?? false;
            foreach (XElement child in element.Elements())
            {
                // Only Item and Node children are read; any other element is ignored.
                if (child.Name == "Item")
                {
                    node.ItemsInternal.Add(new WorkspaceItem((string)child.Attribute("ServiceId"), (string)child.Attribute("GUID")));
                }
                else if (child.Name == "Node")
                {
                    // Sub-folders are plain WorkspaceNodes that inherit this folder's read-only
                    // flag, whatever the top-level create delegate does.
                    node.AddNode(FromXml(child, (name, guid) => new WorkspaceNode(name, guid, node.IsReadOnly)));
                }
            }

            return node;
        }

        internal XElement ToXml(string elementName)
        {
            // Null Name and Description and a false Expanded are left out; FromXml reads them back
            // as null and false. Items are written before nodes, so any interleaving in the source
            // file is not kept.
            return new XElement(elementName,
                new XAttribute("GUID", GUID),
                Name == null ? null : new XAttribute("Name", Name),
                Description == null ? null : new XAttribute("Description", Description),
                Expanded ? new XAttribute("Expanded", true) : null,
                ItemsInternal.Select(i => new XElement("Item", new XAttribute("GUID", i.GUID), new XAttribute("ServiceId", i.ServiceId))),
                _nodes.Select(n => n.ToXml("Node")));
        }
    }

    /// <summary>The top folder of a landscape.</summary>
    public class Workspace : WorkspaceNode
    {
        public Workspace(string name, string guid = null, bool isReadOnly = false) : base(name, guid, isReadOnly)
        {
        }
    }

    /// <summary>A message server that GUI systems with group logon connect through.</summary>
    public class MessageServer
    {
        public MessageServer(string guid = null)
        {
            // As with folders, a null or empty guid gets a fresh one.
            GUID = string.IsNullOrEmpty(guid) ? Guid.NewGuid().ToString() : guid;
        }

        public string GUID { get; }

        public string Name { get; set; }

        public string Description { get; set; }

        public string Host { get; set; }

        public string Port { get; set; }

        public string Ldapid { get; set; }

        public string Routerid { get; set; }

        internal static MessageServer FromXml(XElement element)
        {
            return new MessageServer((string)element.Attribute("GUID"))
            {
                Name = (string)element.Attribute("Name"),
                Description = (string)element.Attribute("Description"),
                Host = (string)element.Attribute("Host"),
                Port = (string)element.Attribute("Port"),
                Ldapid = (string)element.Attribute("Ldapid"),
                Routerid = (string)element.Attribute("Routerid"),
            };
        }

        internal XElement ToXml()
        {
            // SetAttributeValue with a null value adds nothing, so unset properties are omitted,
            // and FromXml reads them back as null.
            var element = new XElement("Messageserver", new XAttribute("GUID", GUID));
            element.SetAttributeValue("Name", Name);
            element.SetAttributeValue("Description", Description);
            element.SetAttributeValue("Host", Host);
            element.SetAttributeValue("Port", Port);
            element.SetAttributeValue("Ldapid", Ldapid);
            element.SetAttributeValue("Routerid", Routerid);
            return element;
        }
    }
}
