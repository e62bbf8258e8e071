using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;

namespace dramevel.nw.nwbc.config.ServiceLandscape
{
    /// <summary>Look-ups and changes common to a landscape file and to the combined landscape.</summary>
    public abstract class LandscapeAccessor
    {
        public abstract IEnumerable<LandscapeService> Services { get; }

        public abstract IEnumerable<MessageServer> MessageServers { get; }

        public abstract IEnumerable<Workspace> Workspaces { get; }

        public abstract void Save();

        /// <summary>The services of exactly this kind (GUI systems do not include GUI shortcuts).</summary>
        public List<T> GetServices<T>() where T : LandscapeService =>
            Services.Where(s => s.GetType() == typeof(T)).Cast<T>().ToList();

        public LandscapeService GetServiceById(string guid) =>
            guid == null ? null : Services.FirstOrDefault(s => string.Equals(s.GUID, guid, StringComparison.OrdinalIgnoreCase));

        public LandscapeService GetServiceByName(string name) =>
            name == null ? null : Services.FirstOrDefault(s => s.Name == name);

        public MessageServer GetMessageServerByUuid(string guid) =>
            MessageServers.FirstOrDefault(m => string.Equals(m.GUID, guid, StringComparison.OrdinalIgnoreCase));

        public MessageServer GetMessageServerByName(string name) => MessageServers.FirstOrDefault(m => m.Name == name);

        /// <summary>True when a service of the kind exists that the user cannot change.</summary>
        public bool AreServicesReadOnly(LandscapeServiceType type) => Services.Any(s => s.ServiceType == type && s.Final);

        public WorkspaceItem GetWorkspaceItemByServiceId(string serviceId, out WorkspaceNode workspace)
        {
            foreach (Workspace root in Workspaces)
            {
                WorkspaceItem item = root.FindItem(serviceId, out workspace);
                if (item != null)
                {
                    return item;
                }
            }

            workspace = null;
            return null;
        }

        /// <summary>Removes the folder entry of a service (the service itself stays).</summary>
        public virtual bool DeleteWorkspaceItemByServiceId(string serviceId)
        {
            WorkspaceItem item = GetWorkspaceItemByServiceId(serviceId, out WorkspaceNode node);
            return item != null && !node.IsReadOnly && node.ItemsInternal.Remove(item);
        }
    }

    /// <summary>
    /// One landscape file:
    /// <c>&lt;Landscape&gt;&lt;Services&gt;&lt;Service/&gt;..&lt;/Services&gt;&lt;Workspaces&gt;&lt;Workspace&gt;&lt;Item/&gt;&lt;Node/&gt;..&lt;/Workspace&gt;&lt;/Workspaces&gt;&lt;Messageservers&gt;&lt;Messageserver/&gt;..&lt;/Messageservers&gt;&lt;/Landscape&gt;</c>.
    /// A missing file is an empty landscape.
    /// </summary>
    public abstract class LandscapeFile : LandscapeAccessor
    {
        protected readonly List<LandscapeService> _services = new List<LandscapeService>();
        protected readonly List<MessageServer> _messageServers = new List<MessageServer>();
        protected readonly List<Workspace> _workspaces = new List<Workspace>();

        protected LandscapeFile(string landscapeFilePath, bool user)
        {
            LandscapeFilePath = landscapeFilePath;
            IsUserLandscape = user;
            if (!string.IsNullOrEmpty(landscapeFilePath) && File.Exists(landscapeFilePath))
            {
                Read(XDocument.Load(landscapeFilePath));
            }
        }

        public string LandscapeFilePath { get; }

        public bool IsUserLandscape { get; }

        public override IEnumerable<LandscapeService> Services => _services;

        public override IEnumerable<MessageServer> MessageServers => _messageServers;

        public override IEnumerable<Workspace> Workspaces => _workspaces;

        private void Read(XDocument document)
        {
            XElement root = document.Root;
            foreach (XElement element in root.Elements("Services").Elements("Service"))
            {
                LandscapeService service = LandscapeService.FromXml(element, IsUserLandscape);
                if (service != null)
                {
                    _services.Add(service);
                }
            }

            _messageServers.AddRange(root.Elements("Messageservers").Elements("Messageserver").Select(MessageServer.FromXml));
            foreach (XElement element in root.Elements("Workspaces").Elements("Workspace"))
            {
                _workspaces.Add(WorkspaceNode.FromXml(element, (name, guid) => new Workspace(name, guid, !IsUserLandscape)));
            }
        }

        /// <summary>The file as it is on disk (an empty landscape when there is none).</summary>
        public Task<XDocument> LoadLandscapeAsXDocument() => Task.Run(() => LoadFile());

        private XDocument LoadFile() =>
            File.Exists(LandscapeFilePath) ? XDocument.Load(LandscapeFilePath) : new XDocument(new XElement("Landscape"));

        public XDocument ToXDocument()
        {
            return new XDocument(new XElement("Landscape",
                new XElement("Services", _services.Where(s => s.ToBeSaved).Select(s => s.ToXml())),
                new XElement("Workspaces", _workspaces.Select(w => w.ToXml("Workspace"))),
                new XElement("Messageservers", _messageServers.Select(m => m.ToXml()))));
        }

        public override void Save()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(LandscapeFilePath)));
            ToXDocument().Save(LandscapeFilePath);
        }

        /// <summary>
        /// Adds a service, listed in the given folder (else, or when that is a read-only admin folder, in the first one,
        /// which is created if there is none).
        /// </summary>
        public void AddService(LandscapeService service, WorkspaceNode folder = null)
        {
            _services.Add(service);
            if (folder == null || folder.IsReadOnly)
            {
                if (_workspaces.Count == 0)
                {
                    _workspaces.Add(new Workspace("Local"));
                }

                folder = _workspaces[0];
            }

            folder.AddChildItem(service.GUID);
            NwbcConfiguration.RaiseServiceAdded(service);
        }

        /// <summary>Removes a service and its folder entries; a final one stays.</summary>
        public bool DeleteService(LandscapeService service)
        {
            if (service.Final || !_services.Remove(service))
            {
                return false;
            }

            while (DeleteWorkspaceItemByServiceId(service.GUID))
            {
            }

            NwbcConfiguration.RaiseServiceDeleted(service);
            return true;
        }

        public void AddMessageServer(MessageServer messageServer) => _messageServers.Add(messageServer);

        private XElement ReadServiceFromFile(string uuid, out XDocument document)
        {
            document = LoadFile();
            return document.Root.Elements("Services").Elements("Service")
                .FirstOrDefault(e => string.Equals((string)e.Attribute("GUID"), uuid, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Takes over a service another program (the GUI logon tool) added to the landscape file: it is listed
        /// in the folder that holds the file's item <paramref name="itemUuid"/>. Null when the file has no such service.
        /// </summary>
        public LandscapeService GetNewServiceByIdFromXml(string uuid, string itemUuid)
        {
            XElement element = ReadServiceFromFile(uuid, out XDocument document);
            LandscapeService service = element == null ? null : LandscapeService.FromXml(element, IsUserLandscape);
            if (service == null)
            {
                return null;
            }

            LandscapeService known = GetServiceById(uuid);
            if (known != null)
            {
                _services.Remove(known);
            }

            string folderId = (string)document.Root.Descendants("Item")
                .FirstOrDefault(i => (string)i.Attribute("GUID") == itemUuid)?.Parent?.Attribute("GUID");
            WorkspaceNode folder = _workspaces.SelectMany(Flatten).FirstOrDefault(n => n.GUID == folderId);
            if (GetWorkspaceItemByServiceId(uuid, out _) == null)
            {
                AddService(service, folder);
            }
            else
            {
                _services.Add(service);
                NwbcConfiguration.RaiseServiceAdded(service);
            }

            return service;
        }

        /// <summary>Reads the properties of a service another program changed in the landscape file again, cleared ones included.</summary>
        public LandscapeService ModifyExistingServiceByIdFromXml(string uuid)
        {
            LandscapeService known = GetServiceById(uuid);
            if (known == null)
            {
                return GetNewServiceByIdFromXml(uuid, null);
            }

            XElement element = ReadServiceFromFile(uuid, out _);
            LandscapeService changed = element == null ? null : LandscapeService.FromXml(element, IsUserLandscape);
            if (changed == null || changed.GetType() != known.GetType())
            {
                return null;
            }

            foreach (CfgEnums id in known.Properties.Concat(changed.Properties).Where(p => p.IsSet).Select(p => p.PropertyId).Distinct().ToList())
            {
                known.SetPropertyValue(id, changed.GetPropertyValue(id, true));
            }

            return known;
        }

        /// <summary>Takes over the message servers another program added to the landscape file (for a new GUI entry).</summary>
        public void UpdateMessageServersByNewlyCreated(LandscapeService service)
        {
            foreach (XElement element in LoadFile().Root.Elements("Messageservers").Elements("Messageserver"))
            {
                if (GetMessageServerByUuid((string)element.Attribute("GUID")) == null)
                {
                    _messageServers.Add(MessageServer.FromXml(element));
                }
            }
        }

        private static IEnumerable<WorkspaceNode> Flatten(WorkspaceNode node) => new[] { node }.Concat(node.Nodes.SelectMany(Flatten));

        public Workspace AddWorkspace(string name)
        {
            var workspace = new Workspace(name, null, !IsUserLandscape);
            _workspaces.Add(workspace);
            return workspace;
        }

        /// <summary>Removes a top folder (its services stay); an admin one stays.</summary>
        public bool RemoveWorkspace(Workspace workspace) => !workspace.IsReadOnly && _workspaces.Remove(workspace);
    }

    /// <summary>The user's own landscape file.</summary>
    public class LandscapeLocal : LandscapeFile
    {
        private static LandscapeLocal _instance;

        public LandscapeLocal(string landscapeFilePath) : base(landscapeFilePath, true)
        {
        }

        public static LandscapeLocal Instance => _instance ?? (_instance = new LandscapeLocal(CfgUtil.GetLandscapeLocalFilePath()));

        /// <summary>Forgets the loaded file; the next <see cref="Instance"/> reads it again.</summary>
        public void ResetInstance()
        {
            if (_instance == this)
            {
                _instance = null;
            }
        }
    }

    /// <summary>
    /// The landscape file the administrator provides; its services, folders and message servers are read-only
    /// to the user (only the program's own migration saves it).
    /// </summary>
    public class LandscapeGlobal : LandscapeFile
    {
        private static LandscapeGlobal _instance;

        public LandscapeGlobal(string landscapeFilePath) : base(landscapeFilePath, false)
        {
        }

        public static LandscapeGlobal Instance => _instance ?? (_instance = new LandscapeGlobal(CfgUtil.GetLandscapeGlobalFilePath()));

        public void ResetInstance()
        {
            if (_instance == this)
            {
                _instance = null;
            }
        }
    }

    /// <summary>
    /// The landscape the program works with: the global services first, then the user's. New services
    /// are added to (and saved in) the user's file.
    /// </summary>
    public class Landscape : LandscapeAccessor
    {
        private readonly Func<LandscapeLocal> _local;
        private readonly Func<LandscapeGlobal> _global;

        public static Landscape Instance { get; } = new Landscape(() => LandscapeLocal.Instance, () => LandscapeGlobal.Instance);

        public Landscape(Func<LandscapeLocal> local, Func<LandscapeGlobal> global)
        {
            _local = local;
            _global = global;
        }

        public LandscapeLocal Local => _local();

        public LandscapeGlobal Global => _global();

        public override IEnumerable<LandscapeService> Services => Global.Services.Concat(Local.Services);

        public override IEnumerable<MessageServer> MessageServers => Global.MessageServers.Concat(Local.MessageServers);

        public override IEnumerable<Workspace> Workspaces => Global.Workspaces.Concat(Local.Workspaces);

        public override void Save() => Local.Save();

        public void AddService(LandscapeService service) => Local.AddService(service);

        public void AddSidePanelService(LandscapeServiceSidePanel service) => Local.AddService(service);

        public void AddSearchProviderService(LandscapeServiceSearchProvider service) => Local.AddService(service);

        public bool DeleteService(LandscapeService service) => Local.DeleteService(service);

        /// <summary>Removes a user's service with its folder entries (what the settings pages delete); a global one stays.</summary>
        public override bool DeleteWorkspaceItemByServiceId(string serviceId) =>
            Local.GetServiceById(serviceId) is LandscapeService service && Local.DeleteService(service);
    }
}
