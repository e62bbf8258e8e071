// Stand-in for the GUI scripting host (an outside COM server). The GUI wrapper creates it by its ProgId
// and drives it late-bound, as it would drive the real one. It keeps connections and sessions in memory:
// a connection is opened from a landscape entry's name or from a connection string, a shortcut file opens
// a connection and a session at once, and each session has a status bar. There is no back-end: a session
// shows the transaction it was told to start, and leaving a transaction returns to the empty start screen;
// its window has a title bar and a status bar, found by their ids. The OK code "/o<transaction>" opens a
// new session of the same connection, as the GUI does by itself, and the application's CreateSession event
// hands it to whoever listens. The logon pad's entry dialogs accept what they are given: the entry is
// written into the landscape file named in the call.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace SapGuiScriptingHost
{
    [ProgId("Sapgui.ScriptingHost")]
    [ComVisible(true)]
    public class GuiApplication
    {
        private int _lastConnection;

        public List<GuiConnection> Connections { get; } = new List<GuiConnection>();

        public string Version => "8.0";

        /// <summary>Raised with the session when the GUI opens a new session by itself.</summary>
        public event Action<object> CreateSession;

        internal void OnCreateSession(GuiSession session)
        {
            CreateSession?.Invoke(session);
        }

        /// <summary>Opens a connection to the landscape entry of that name.</summary>
        public GuiConnection OpenConnection(string description, bool sync = true)
        {
            if (string.IsNullOrEmpty(description))
            {
                throw new ArgumentException("No connection entry given", nameof(description));
            }
            return AddConnection(description, null);
        }

        /// <summary>Opens a connection from a connection string such as "/H/host/S/3200".</summary>
        public GuiConnection OpenConnectionByConnectionString(string connectString, bool sync = true)
        {
            if (string.IsNullOrEmpty(connectString) || !connectString.StartsWith("/"))
            {
                throw new ArgumentException("Invalid connection string: " + connectString, nameof(connectString));
            }
            return AddConnection(null, connectString);
        }

        /// <summary>
        /// Starts a shortcut file (an ini file with [System] Name/Client/GuiParm, [User] Name/Language and
        /// [Function] Command) and returns its session.
        /// </summary>
        public GuiSession StartShortcut(string path)
        {
            if (!File.Exists(path))
            {
                throw new FileNotFoundException("Shortcut not found", path);
            }
            var values = ReadIni(path);
            string Get(string key) => values.TryGetValue(key, out string v) ? v : "";
            string guiParm = Get("System.GuiParm");
            GuiConnection connection = AddConnection(Get("System.Description"), guiParm.StartsWith("/") ? guiParm : null);
            connection.SystemName = Get("System.Name");
            GuiSession session = connection.Sessions[0];
            session.Logon(Get("System.Client"), Get("User.Name"), Get("User.Language"));
            if (Get("Function.Command").Length > 0)
            {
                session.StartTransaction(Get("Function.Command"));
            }
            return session;
        }

        /// <summary>Writes a system entry (with its message server) into the landscape file, listed in the folder of that GUID.</summary>
        public GuiLandscapeEntry CreateConnectionEntry(string landscapeFile, string workspaceNodeUuid, string systemId, string messageServer, string msPort, string sapRouter)
        {
            XDocument document = LoadLandscape(landscapeFile);
            string messageServerId = Guid.NewGuid().ToString();
            Section(document, "Messageservers").Add(new XElement("Messageserver", new XAttribute("GUID", messageServerId),
                new XAttribute("Name", systemId ?? ""), new XAttribute("Host", messageServer ?? ""), new XAttribute("Port", msPort ?? "")));
            var service = new XElement("Service", new XAttribute("type", "SAPGUI"), new XAttribute("Name", systemId ?? ""),
                new XAttribute("SYSTEM_ID", systemId ?? ""), new XAttribute("MESSAGE_SERVER", messageServerId), new XAttribute("ROUTER", sapRouter ?? ""));
            return AddEntry(document, landscapeFile, workspaceNodeUuid, service);
        }

        /// <summary>Writes a shortcut of the session opened last (its system, client, user, language and transaction); null without a session.</summary>
        public GuiLandscapeEntry CreateShortcutEntry(string landscapeFile, string workspaceNodeUuid)
        {
            GuiSession session = Connections.SelectMany(c => c.Sessions).LastOrDefault();
            if (session == null)
            {
                return null;
            }
            GuiSessionInfo info = session.Info;
            var service = new XElement("Service", new XAttribute("type", "SHORTCUT"), new XAttribute("Name", info.SystemName + " " + info.Transaction),
                new XAttribute("SYSTEM_ID", info.SystemName), new XAttribute("CLIENT", info.Client), new XAttribute("USER", info.User),
                new XAttribute("LANG", info.Language), new XAttribute("SHORTCUT_COMMAND", info.Transaction));
            return AddEntry(LoadLandscape(landscapeFile), landscapeFile, workspaceNodeUuid, service);
        }

        /// <summary>Writes the entry of that GUID back under the given name; null when the file has no such entry.</summary>
        public GuiLandscapeEntry ModifyEntry(string landscapeFile, string uuid, string name)
        {
            XDocument document = LoadLandscape(landscapeFile);
            XElement service = Section(document, "Services").Elements("Service").FirstOrDefault(e => (string)e.Attribute("GUID") == uuid);
            if (service == null)
            {
                return null;
            }
            service.SetAttributeValue("Name", name);
            document.Save(landscapeFile);
            return new GuiLandscapeEntry(uuid, null);
        }

        private static XDocument LoadLandscape(string path) =>
            File.Exists(path) ? XDocument.Load(path) : new XDocument(new XElement("Landscape"));

        private static XElement Section(XDocument document, string name)
        {
            XElement section = document.Root.Element(name);
            if (section == null)
            {
                section = new XElement(name);
                document.Root.Add(section);
            }
            return section;
        }

        private static GuiLandscapeEntry AddEntry(XDocument document, string path, string workspaceNodeUuid, XElement service)
        {
            var entry = new GuiLandscapeEntry(Guid.NewGuid().ToString(), Guid.NewGuid().ToString());
            service.Add(new XAttribute("GUID", entry.Uuid));
            Section(document, "Services").Add(service);
            XElement workspaces = Section(document, "Workspaces");
            XElement folder = workspaces.Descendants().FirstOrDefault(e => (string)e.Attribute("GUID") == workspaceNodeUuid) ?? workspaces.Element("Workspace");
            if (folder == null)
            {
                folder = new XElement("Workspace", new XAttribute("GUID", Guid.NewGuid().ToString()), new XAttribute("Name", "Local"));
                workspaces.Add(folder);
            }
            folder.Add(new XElement("Item", new XAttribute("GUID", entry.ItemUuid), new XAttribute("ServiceId", entry.Uuid)));
            document.Save(path);
            return entry;
        }

        private GuiConnection AddConnection(string description, string connectString)
        {
            var connection = new GuiConnection(this, "con[" + _lastConnection++ + "]", description, connectString);
            Connections.Add(connection);
            return connection;
        }

        private static Dictionary<string, string> ReadIni(string path)
        {
            var values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            string section = "";
            foreach (string raw in File.ReadAllLines(path))
            {
                string line = raw.Trim();
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    section = line.Substring(1, line.Length - 2);
                }
                else if (line.Contains("="))
                {
                    int i = line.IndexOf('=');
                    values[section + "." + line.Substring(0, i).Trim()] = line.Substring(i + 1).Trim();
                }
            }
            return values;
        }
    }

    /// <summary>A landscape entry a dialog wrote: its GUID and the GUID of its item in the folder.</summary>
    public class GuiLandscapeEntry
    {
        public GuiLandscapeEntry(string uuid, string itemUuid)
        {
            Uuid = uuid;
            ItemUuid = itemUuid;
        }

        public string Uuid { get; }

        public string ItemUuid { get; }
    }

    public class GuiConnection
    {
        private readonly GuiApplication _application;
        private int _lastSession;

        internal GuiConnection(GuiApplication application, string id, string description, string connectString)
        {
            _application = application;
            Id = id;
            Description = description ?? "";
            ConnectionString = connectString ?? "";
            // A new connection comes with its first session, on the logon screen.
            CreateSession();
        }

        internal GuiApplication Application => _application;

        public string Id { get; }

        public string Description { get; }

        public string ConnectionString { get; }

        public string SystemName { get; set; } = "";

        public List<GuiSession> Sessions { get; } = new List<GuiSession>();

        public GuiSession CreateSession()
        {
            var session = new GuiSession(this, Id + "/ses[" + _lastSession + "]");
            session.Info.SessionNumber = ++_lastSession;
            Sessions.Add(session);
            return session;
        }

        public void CloseConnection()
        {
            foreach (GuiSession session in Sessions.ToArray())
            {
                session.CloseSession();
            }
            _application.Connections.Remove(this);
        }

        internal void Remove(GuiSession session)
        {
            Sessions.Remove(session);
        }
    }

    public class GuiSessionInfo
    {
        public string SystemName { get; set; } = "";
        public string Client { get; set; } = "";
        public string User { get; set; } = "";
        public string Language { get; set; } = "";
        /// <summary>The session's number within its connection, from 1.</summary>
        public int SessionNumber { get; set; }
        public string Transaction { get; set; } = "S000";
        public string Program { get; set; } = "SAPMSYST";
        public int ScreenNumber { get; set; } = 40;
        public int ResponseTime { get; set; }
        public int InterpretationTime { get; set; }
        public int RoundTrips { get; set; }
        public int Flushes { get; set; }
    }

    /// <summary>A screen element that shows a text (the window's title bar).</summary>
    public class GuiTextField
    {
        public GuiTextField(string id, string text)
        {
            Id = id;
            Text = text;
        }

        public string Id { get; }

        public string Text { get; }
    }

    public class GuiStatusbar
    {
        public string Id => "wnd[0]/sbar";

        public string Text { get; internal set; } = "";

        /// <summary>"" (none), "S" success, "W" warning, "E" error.</summary>
        public string MessageType { get; internal set; } = "";
    }

    public class GuiSession
    {
        private readonly GuiConnection _connection;

        internal GuiSession(GuiConnection connection, string id)
        {
            _connection = connection;
            Id = id;
            Info.SystemName = connection.SystemName;
        }

        public string Id { get; }

        public GuiSessionInfo Info { get; } = new GuiSessionInfo();

        public GuiStatusbar Statusbar { get; } = new GuiStatusbar();

        public string Title => Info.Transaction == "S000" ? "Start" : Info.Transaction;

        public bool IsClosed { get; private set; }

        /// <summary>The element of that id in the session's window ("wnd[0]/titl", "wnd[0]/sbar"); none is null, or an error when raise is set.</summary>
        public object FindById(string id, bool raise = true)
        {
            switch (id)
            {
                case "wnd[0]/titl":
                    return new GuiTextField(id, Title);
                case "wnd[0]/sbar":
                    return Statusbar;
            }
            if (raise)
            {
                throw new ArgumentException("The control could not be found by id: " + id, nameof(id));
            }
            return null;
        }

        public void Logon(string client, string user, string language)
        {
            Info.SystemName = _connection.SystemName;
            Info.Client = client ?? "";
            Info.User = user ?? "";
            Info.Language = language ?? "";
            Info.Transaction = "SESSION_MANAGER";
            Info.Program = "SAPLSMTR_NAVIGATION";
            Info.ScreenNumber = 100;
            Roundtrip("", "");
        }

        public void StartTransaction(string transaction)
        {
            if (string.IsNullOrEmpty(transaction))
            {
                Roundtrip("E", "No transaction given");
                return;
            }
            Info.Transaction = transaction.ToUpperInvariant();
            Info.Program = "SAPL" + Info.Transaction;
            Info.ScreenNumber = 1000;
            Roundtrip("", "");
        }

        /// <summary>Back to the empty start screen.</summary>
        public void EndTransaction()
        {
            Info.Transaction = "S000";
            Info.Program = "SAPMSYST";
            Info.ScreenNumber = 40;
            Roundtrip("", "");
        }

        /// <summary>
        /// An OK code: "/nXYZ" starts XYZ, "/n" ends the transaction, "/oXYZ" opens a new session of the connection
        /// (logged on as this one) that starts XYZ and tells the application; anything else is unknown.
        /// </summary>
        public void SendCommand(string command)
        {
            string c = command ?? "";
            if (c.Equals("/n", StringComparison.OrdinalIgnoreCase))
            {
                EndTransaction();
            }
            else if (c.StartsWith("/n", StringComparison.OrdinalIgnoreCase))
            {
                StartTransaction(c.Substring(2));
            }
            else if (c.StartsWith("/o", StringComparison.OrdinalIgnoreCase))
            {
                GuiSession session = _connection.CreateSession();
                session.Logon(Info.Client, Info.User, Info.Language);
                if (c.Length > 2)
                {
                    session.StartTransaction(c.Substring(2));
                }
                Roundtrip("", "");
                _connection.Application.OnCreateSession(session);
            }
            else
            {
                Roundtrip("E", "Function code " + c + " is not possible");
            }
        }

        /// <summary>A function key; 3 (back), 12 (cancel) and 15 (exit) leave the transaction.</summary>
        public void SendVKey(int key)
        {
            if (key == 3 || key == 12 || key == 15)
            {
                EndTransaction();
            }
            else
            {
                Roundtrip("", "");
            }
        }

        public void CloseSession()
        {
            IsClosed = true;
            _connection.Remove(this);
        }

        private void Roundtrip(string type, string text)
        {
            Info.RoundTrips++;
            Info.Flushes++;
            Statusbar.MessageType = type;
            Statusbar.Text = text;
        }
    }
}
