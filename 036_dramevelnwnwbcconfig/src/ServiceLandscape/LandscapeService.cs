/*
 * Models each service of a landscape file as a typed object whose settings sit in the property
 * store inherited from ConfigurationObject, read and written through CfgEnums ids. FromXml uses
 * Create to pick the subclass from the element's type attribute. It then copies every attribute
 * whose name parses as a CfgEnums id into the matching property, and sets Final according to
 * whether the file is the user's. ToXml writes the set, non-null properties back. Clone makes a
 * user copy under a fresh GUID. Subclasses add typed accessors and choose the connection type,
 * comment id and server the system list shows.
 */
using System;
using System.Linq;
using System.Xml.Linq;

namespace dramevel.nw.nwbc.config.ServiceLandscape
{
    /// <summary>An entry of a landscape the runtimes build connections from.</summary>
    public interface ILandscapeItem
    {
        string Name { get; }

        string GUID { get; }
    }

    /// <summary>What the system list shows of a connection entry.</summary>
    public interface IConnectionRecordDescriptor
    {
        string Id { get; }

        string Name { get; }

        string Description { get; }

        string Comment { get; }

        NwbcConnectionTypeID ConnectionType { get; }

        string Server { get; }

        string Url { get; }

        string SID { get; }

        string Client { get; }

        string User { get; }

        bool IsReadOnly { get; }

        /// <summary>The page that tells whether the system is available; null when there is none.</summary>
        string SingleSystemStatusUrl { get; }
    }

    /// <summary>Marks a record that stands for a landscape service.</summary>
    public interface IServiceRecord
    {
    }

    /// <summary>
    /// A service of a landscape file: one element <c>&lt;Service type=".." GUID=".." Name=".." .../&gt;</c>
    /// whose other attributes are its properties, named by their <see cref="CfgEnums"/> ids.
    /// </summary>
    public abstract class LandscapeService : ConfigurationObject, ILandscapeItem, IConnectionRecordDescriptor
    {
        private string _guid;

        /// <summary>
        /// A null or empty guid gets a new one, so a Service element without a GUID attribute gets
        /// a different id on every load. ToBeSaved starts true, so LandscapeFile.ToXDocument writes
        /// the service unless a caller clears it.
        /// </summary>
        protected LandscapeService(bool user = true, string guid = null)
        {
            _guid = string.IsNullOrEmpty(guid) ? Guid.NewGuid().ToString() : guid;
            Final = !user;
            ToBeSaved = true;
        }

        public abstract LandscapeServiceType ServiceType { get; }

        /// <summary>
        /// Folder items keep the service id as their own string, so changing the GUID here leaves
        /// existing WorkspaceItem.ServiceId values pointing at the old id.
        /// </summary>
        public override string GUID
        {
            get => _guid;
            set => _guid = value;
        }

        /// <summary>True for a service of the global (admin) landscape: it cannot be changed or deleted.</summary>
        public bool Final { get; internal set; }

        /// <summary>
        /// The system list's read-only flag is just Final: global services are read-only, user
        /// services are not.
        /// </summary>
        public bool IsReadOnly => Final;

        /// <summary>
        /// Reports the object as final to ConfigurationObject from the same flag, so it changes
        /// whenever Final is reassigned.
        /// </summary>
        internal override bool IsFinalObject => Final;

        /// <summary>False for a service that is only used while the program runs (not written to the file).</summary>
        public bool ToBeSaved { get; set; }

        public string Name
        {
            get => GetString(CfgEnums.Name);
            set
            {
                // The old name is read before the store changes, because afterwards Name would
                // return the new value.
                string oldName = Name;
                // The rename event fires only when the store reports a change, a name existed
                // before and the value differs. For example, setting "A" on an unnamed service
                // raises nothing, but then setting "B" raises (this, "A", "B").
                if (SetPropertyValue(CfgEnums.Name, value, false) && oldName != null && oldName != value)
                {
                    NwbcConfiguration.RaiseServiceRenamed(this, oldName, value);
                }
            }
        }

        public string Description
        {
            get => GetString(CfgEnums.DESCRIPTION);
            set => SetPropertyValue(CfgEnums.DESCRIPTION, value);
        }

        /// <summary>The id the comment is kept under (GUI entries keep it under their own id).</summary>
        protected virtual CfgEnums CommentId => CfgEnums.NWBC_COMMENT;

        public string Comment
        {
            // Reads through the virtual CommentId, so a GUI entry reads and writes SNC_COMMENT
            // rather than NWBC_COMMENT.
            get => GetString(CommentId);
            set => SetPropertyValue(CommentId, value);
        }

        public string Url
        {
            get => GetString(CfgEnums.Url);
            set => SetPropertyValue(CfgEnums.Url, value);
        }

        /// <summary>
        /// The record id is the GUID itself, so a lookup by Id and a lookup by GUID find the same
        /// service.
        /// </summary>
        public string Id => GUID;

        public virtual NwbcConnectionTypeID ConnectionType => NwbcConnectionTypeID.NwbcConnection;

        /// <summary>
        /// HTTP-style services show their URL as the server. GUI entries override this with the
        /// application or message server.
        /// </summary>
        public virtual string Server => Url;

        public virtual string SID => GetString(CfgEnums.SYSTEM_ID);

        /// <summary>
        /// These are explicit interface members, so they are visible only through
        /// IConnectionRecordDescriptor. The GUI class's public User and Client read the same ids
        /// and therefore give the same values.
        /// </summary>
        string IConnectionRecordDescriptor.Client => GetString(CfgEnums.CLIENT);

        string IConnectionRecordDescriptor.User => GetString(CfgEnums.USER);

        public string SingleSystemStatusUrl => GetString(CfgEnums.SINGLE_SYSTEM_STATUS_URL);

        public static LandscapeService Create(LandscapeServiceType type, bool user, string guid)
        {
            // Each type with its own class maps to that class. Every other value falls to default.
            switch (type)
            {
                case LandscapeServiceType.SAPGUI:
                    return new LandscapeServiceSapGui(user, guid);
                case LandscapeServiceType.SHORTCUT:
                    return new LandscapeServiceShortcut(user, guid);
                case LandscapeServiceType.FIORI:
                    return new LandscapeServiceFiori(user, guid);
                case LandscapeServiceType.SIDEPANEL:
                    return new LandscapeServiceSidePanel(user, guid);
                case LandscapeServiceType.GLOBAL_SEARCH_PROVIDER:
                    return new LandscapeServiceSearchProvider(user, guid);
                default:
                    // A type without its own class becomes an HTTP connection whose Kind remembers
                    // the type, so ServiceType, and with it ToXml, writes back the same type that
                    // was read.
                    return new LandscapeServiceNwbc(user, guid) { Kind = type };
            }
        }

        internal static LandscapeService FromXml(XElement element, bool user)
        {
            // The type attribute is parsed ignoring case. A missing or unknown type gives null,
            // and LandscapeFile.Read and the file look-ups then skip the element.
            if (!Enum.TryParse((string)element.Attribute("type"), true, out LandscapeServiceType type))
            {
                return null;
            }

            // The service is created as a user service, so while its properties are filled in,
            // IsFinalObject is false. Final is set from the file kind only after the copy.
            LandscapeService service = Create(type, true, (string)element.Attribute("GUID"));
            foreach (XAttribute attribute in element.Attributes())
            {
                // This TryParse overload is case-sensitive, so an attribute name must match a
                // CfgEnums id exactly. Names that match none, such as "type", are ignored.
                if (Enum.TryParse(attribute.Name.LocalName, out CfgEnums id))
                {
                    service.GetPropertyById(id).Value = attribute.Value;
                }
            }

            service.Final = !user;
            return service;
        }

        internal XElement ToXml()
        {
            // type and GUID come first, then the properties in ascending id order, which keeps the
            // attribute order stable between saves.
            var element = new XElement("Service", new XAttribute("type", ServiceType), new XAttribute("GUID", GUID));
            // Unset properties and null values are left out, so a cleared property disappears from
            // the element rather than being written empty.
            foreach (CfgProperty property in Properties.Where(p => p.IsSet && p.Value != null).OrderBy(p => p.PropertyId))
            {
                // SetAttributeValue replaces an attribute of the same name, so two ids that map to
                // one name keep only the later value.
                element.SetAttributeValue(CfgProperty.NameOf(property.PropertyId), property.ValueAsString);
            }

            return element;
        }

        /// <summary>A copy with the same properties and a new GUID, for a service the user adds.</summary>
        public LandscapeService Clone()
        {
            // The copy is a user service (not Final) under a new GUID and is marked ToBeSaved.
            // Folder entries are not copied: the caller lists it, for instance through
            // WorkspaceNode.AddChildItem.
            LandscapeService copy = Create(ServiceType, true, null);
            foreach (CfgProperty property in Properties.Where(p => p.IsSet))
            {
                // Only set properties are copied, so the copy's unset ones stay at their defaults.
                copy.GetPropertyById(property.PropertyId).Value = property.Value;
            }

            return copy;
        }

        /// <summary>
        /// For example, a GUI service named X gives "SAPGUI X (guid)".
        /// </summary>
        public override string ToString() => ServiceType + " " + Name + " (" + GUID + ")";
    }

    /// <summary>A classic GUI system: application server or message server group, with its logon settings.</summary>
    public class LandscapeServiceSapGui : LandscapeService
    {
        public LandscapeServiceSapGui() : this(true, null)
        {
        }

        public LandscapeServiceSapGui(bool user = true, string guid = null) : base(user, guid)
        {
        }

        public override LandscapeServiceType ServiceType => LandscapeServiceType.SAPGUI;

        /// <summary>
        /// GUI entries keep their comment under SNC_COMMENT, so Comment on them never touches
        /// NWBC_COMMENT.
        /// </summary>
        protected override CfgEnums CommentId => CfgEnums.SNC_COMMENT;

        public override NwbcConnectionTypeID ConnectionType => NwbcConnectionTypeID.GUI_NO_SNC_DIRECT;

        /// <summary>The application server, else the name of the message server of a group logon.</summary>
        public override string Server => AppServer ?? Landscape.Instance.GetMessageServerByUuid(MsgServerID)?.Name;

        public override string SID => SystemID;

        public string User { get => GetString(CfgEnums.USER); set => SetPropertyValue(CfgEnums.USER, value); }

        public string Client { get => GetString(CfgEnums.CLIENT); set => SetPropertyValue(CfgEnums.CLIENT, value); }

        public string Language { get => GetString(CfgEnums.LANG); set => SetPropertyValue(CfgEnums.LANG, value); }

        public string SystemID { get => GetString(CfgEnums.SYSTEM_ID); set => SetPropertyValue(CfgEnums.SYSTEM_ID, value); }

        public string AppServer { get => GetString(CfgEnums.APPLICATION_SERVER); set => SetPropertyValue(CfgEnums.APPLICATION_SERVER, value); }

        /// <summary>The system number.</summary>
        public string Database { get => GetString(CfgEnums.SYSTEM_NUMBER); set => SetPropertyValue(CfgEnums.SYSTEM_NUMBER, value); }

        /// <summary>The GUID of the <see cref="MessageServer"/> of a group logon.</summary>
        public string MsgServerID { get => GetString(CfgEnums.MESSAGE_SERVER); set => SetPropertyValue(CfgEnums.MESSAGE_SERVER, value); }

        public string Router { get => GetString(CfgEnums.ROUTER); set => SetPropertyValue(CfgEnums.ROUTER, value); }

        public int SncChoice
        {
            // Converts the raw stored value to an int through CfgProperty.ConvertTo rather than
            // reading it as a string.
            get => CfgProperty.ConvertTo<int>(GetPropertyById(CfgEnums.SNC_CHOICE).Value);
            set => SetPropertyValue(CfgEnums.SNC_CHOICE, value);
        }

        public string SncName { get => GetString(CfgEnums.SNC_NAME); set => SetPropertyValue(CfgEnums.SNC_NAME, value); }

        public bool SncNoSso { get => GetBool(CfgEnums.SNC_NO_SSO); set => SetPropertyValue(CfgEnums.SNC_NO_SSO, value); }

        public string SapCpg { get => GetString(CfgEnums.SAPCPG); set => SetPropertyValue(CfgEnums.SAPCPG, value); }

        public string CodepageIndex { get => GetString(CfgEnums.CODEPAGE_INDEX); set => SetPropertyValue(CfgEnums.CODEPAGE_INDEX, value); }

        public string EncodingID { get => GetString(CfgEnums.ENCODING_ID); set => SetPropertyValue(CfgEnums.ENCODING_ID, value); }

        public string Origin { get => GetString(CfgEnums.ORIGIN); set => SetPropertyValue(CfgEnums.ORIGIN, value); }

        public bool Utf8Off { get => GetBool(CfgEnums.UTF8_OFF); set => SetPropertyValue(CfgEnums.UTF8_OFF, value); }
    }

    /// <summary>A GUI shortcut: a system entry with a start command (transaction, report ...).</summary>
    public class LandscapeServiceShortcut : LandscapeServiceSapGui
    {
        public LandscapeServiceShortcut() : this(true, null)
        {
        }

        public LandscapeServiceShortcut(bool user = true, string guid = null) : base(user, guid)
        {
        }

        /// <summary>
        /// A shortcut inherits every GUI logon property. LandscapeAccessor.GetServices matches the
        /// exact type, so asking for GUI systems does not return shortcuts.
        /// </summary>
        public override LandscapeServiceType ServiceType => LandscapeServiceType.SHORTCUT;

        public override NwbcConnectionTypeID ConnectionType => NwbcConnectionTypeID.GUI_SNC_SHORTCUT;

        public string Command { get => GetString(CfgEnums.SHORTCUT_COMMAND); set => SetPropertyValue(CfgEnums.SHORTCUT_COMMAND, value); }

        public string CommandType { get => GetString(CfgEnums.SHORTCUT_COMMAND_TYPE); set => SetPropertyValue(CfgEnums.SHORTCUT_COMMAND_TYPE, value); }

        /// <summary>The GUID of the system entry the shortcut starts on.</summary>
        public string LinkTo { get => GetString(CfgEnums.SHORTCUT_LINK_TO); set => SetPropertyValue(CfgEnums.SHORTCUT_LINK_TO, value); }

        /// <summary>True when the shortcut opens its window maximized.</summary>
        public bool WindowSize { get => GetBool(CfgEnums.SHORTCUT_WINDOW_SIZE); set => SetPropertyValue(CfgEnums.SHORTCUT_WINDOW_SIZE, value); }

        public string WorkDirectory { get => GetString(CfgEnums.SHORTCUT_WORK_DIRECTORY); set => SetPropertyValue(CfgEnums.SHORTCUT_WORK_DIRECTORY, value); }

        public string TraceLevel { get => GetString(CfgEnums.TRACE_LEVEL); set => SetPropertyValue(CfgEnums.TRACE_LEVEL, value); }
    }

    /// <summary>An HTTP connection of the shell (and the kinds of service the file names without own properties).</summary>
    public class LandscapeServiceNwbc : LandscapeService
    {
        public LandscapeServiceNwbc() : this(true, null)
        {
        }

        public LandscapeServiceNwbc(bool user = true, string guid = null) : base(user, guid)
        {
        }

        /// <summary>
        /// Set only by Create for types without their own class; a service built directly stays
        /// NWBC.
        /// </summary>
        internal LandscapeServiceType Kind { get; set; } = LandscapeServiceType.NWBC;

        /// <summary>
        /// Returning Kind instead of a constant lets one class stand for several service types on a
        /// round trip.
        /// </summary>
        public override LandscapeServiceType ServiceType => Kind;

        public override NwbcConnectionTypeID ConnectionType => NwbcConnectionTypeID.NWBC_LOGON;

        public string SsoParameter { get => GetString(CfgEnums.SSO_PARAMETER); set => SetPropertyValue(CfgEnums.SSO_PARAMETER, value); }
    }

    public class LandscapeServiceFiori : LandscapeService
    {
        public LandscapeServiceFiori() : this(true, null)
        {
        }

        public LandscapeServiceFiori(bool user = true, string guid = null) : base(user, guid)
        {
        }

        public override LandscapeServiceType ServiceType => LandscapeServiceType.FIORI;

        /// <summary>
        /// Like the side panel and search provider classes below, it only fixes the type and adds
        /// no properties of its own.
        /// </summary>
        public override NwbcConnectionTypeID ConnectionType => NwbcConnectionTypeID.FIORI_LOGON;
    }

    public class LandscapeServiceSidePanel : LandscapeService
    {
        public LandscapeServiceSidePanel() : this(true, null)
        {
        }

        public LandscapeServiceSidePanel(bool user = true, string guid = null) : base(user, guid)
        {
        }

        /// <summary>
        /// Keeps the base connection type NwbcConnection, unlike the Fiori and HTTP classes.
        /// </summary>
        public override LandscapeServiceType ServiceType => LandscapeServiceType.SIDEPANEL;
    }

    public class LandscapeServiceSearchProvider : LandscapeService
    {
        public LandscapeServiceSearchProvider() : this(true, null)
        {
        }

        public LandscapeServiceSearchProvider(bool user = true, string guid = null) : base(user, guid)
        {
        }

        public override LandscapeServiceType ServiceType => LandscapeServiceType.GLOBAL_SEARCH_PROVIDER;
    }
}
