/*
 * Runs the GUI scripting host for the shell: one environment instance holds the dynamic host
 * object, a table of host sessions keyed by the shell's session id, and a list of cached sessions,
 * with both collections guarded by locking the table. Create must run first; after that the static
 * commands look up INSTANCE and the session's entry. Commands that talk to a session go through
 * Roundtrip, which wraps the host call in RequestStarted and RequestEnded events. Sessions arrive
 * by three paths: CreateSession (a cached or newly opened session), StartSapShortcut, and sessions
 * the host opens itself (OnHostSessionCreated, then SetParentForBackendSession). Each path ends in
 * Attach, except that a host-opened session is only recorded until SetParentForBackendSession
 * passes it to Attach. DoShutdown or OnShutdown empties both collections and clears INSTANCE,
 * after which the static calls report failure or do nothing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security;
using System.Windows;
using System.Windows.Forms;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.sapgui_com.implementation;
using dramevel.nw.nwbc.settings;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.sapgui_com.api
{
    /// <summary>
    /// The GUI environment: it creates the GUI scripting host once (<see cref="Create"/>), opens GUI
    /// sessions on it for the shell's session objects, passes the shell's commands (navigate, OK code,
    /// function keys, back, stop, close) to them and reports every round trip back to the session
    /// object as events. Sessions left on the start screen can be kept for reuse (the cache).
    /// </summary>
    public class SapguiEnvironment
    {
        public enum LogonTicketType
        {
            TYPE_NO_LOGON_TICKET,
            TYPE_SSO2,
            TYPE_CERT,
            TYPE_SAP_SHORTCUT,
        }

        /// <summary>
        /// The constructor only sets OK or WINGUI_NOT_INSTALLED; CANT_START is what
        /// CanBeOpenedInWinGui reports once the browser fallback is on.
        /// </summary>
        public enum WinguiProblem
        {
            OK,
            CANT_START,
            TOO_OLD,
            WINGUI_NOT_INSTALLED,
            Os64Bit,
        }

        public enum ShortcutCommandType
        {
            NotAnCommand,
            Transaction,
            Report,
            SystemCommand,
        }

        /// <summary>Everything a new session is opened with.</summary>
        public class CreateSessionParameter
        {
            public SapguiUrl Url;
            public string User;
            public string Language;
            public string Client;
            public SecureString Password;
            public SecureString PasswordEncrypted;
            public SecureString LogonTicket;
            public LogonTicketType LogonTicketType = LogonTicketType.TYPE_NO_LOGON_TICKET;
            public Control ParentWindow;
            /// <summary>
            /// OpenHostSession tries this name first, before guiParam, the URL host and the system
            /// ID.
            /// </summary>
            public string SaplogonSystemDescriptionUuid;
            public string SaplogonSystemDescriptionName;
            public SapguiAppearance SapguiAppearance;
            public SapGuiLogonMode LogonMode;
            public RfcDestinationDetails rfcDetails;
            public bool SncNoSso;
            public bool isGuiConnection;
            public AccSettings AccSettings;
            /// <summary>
            /// Taken as a connection string only when it starts with '/'; any other value is passed
            /// over.
            /// </summary>
            public string guiParam;
        }

        public class ExtractedFieldData
        {
            public string TagId { get; set; }
            public string ScriptId { get; set; }
            public string Value { get; set; }
        }

        public class ExtractedFieldDataList : List<ExtractedFieldData>
        {
        }

        /// <summary>A host session and what it was opened for.</summary>
        private class Entry
        {
            /// <summary>
            /// Set by Attach or OnHostSessionCreated, so every entry that Find can return has its
            /// session object.
            /// </summary>
            public SapguiSession Session;
            /// <summary>
            /// The host's session object; every command and every screen event reads it through
            /// dynamic calls.
            /// </summary>
            public dynamic Host;
            /// <summary>
            /// Only present when Attach had a parent control and the session service created a
            /// wrapper; DestroySession disposes it.
            /// </summary>
            public SapguiWrapper Wrapper;
            /// <summary>
            /// True when the URL named a transaction; TryToNavigateInNewBackendSession clears it,
            /// so the transaction starts at most once.
            /// </summary>
            public bool NeedsTransaction;
            public string Transaction;
            public string HostName;
            /// <summary>
            /// SystemId, Client, User and Language are the keys for cache matching, reuse lookups
            /// and session counts.
            /// </summary>
            public string SystemId;
            public string Client;
            public string User;
            public string Language;
        }

        /// <summary>The protocol this wrapper speaks with the host.</summary>
        public const int ProtocolVersion = 16;

        /// <summary>The tag of a navigation that opens an empty GUI tab.</summary>
        public const string NewGuiTabTag = "NewGuiTab";

        /// <summary>
        /// Set by Create and cleared by DoShutdown and OnShutdown, so Create can build a new
        /// environment after a shutdown.
        /// </summary>
        public static SapguiEnvironment INSTANCE { get; private set; }

        /// <summary>The shell's accessibility settings; the shell sets where they come from.</summary>
        public static Func<AccSettings> CurrentAccSettings = () => new AccSettings();

        /// <summary>How new sessions look; the shell sets where it comes from.</summary>
        public static Func<SapguiAppearance> CurrentSapguiAppearance = () => new SapguiAppearance();

        /// <summary>
        /// Set by MarkToSetWorkplaceMode and consumed by ActivateWorkplaceModeFallback.
        /// </summary>
        private static bool _markedToSetWorkplaceMode;

        private readonly dynamic _host;
        private readonly ISapguiSessionService _sessionService;
        private readonly IPipeListener _pipeListener;
        private readonly ISapGuiLogonDialogListener _logonDialogListener;
        /// <summary>
        /// Its lock also guards _cache, so moving an entry between the two collections happens as
        /// one step.
        /// </summary>
        private readonly Dictionary<string, Entry> _sessions = new Dictionary<string, Entry>();
        /// <summary>
        /// Cached entries are not in _sessions, so Find and every command keyed by session id no
        /// longer see them.
        /// </summary>
        private readonly List<Entry> _cache = new List<Entry>();
        private bool _fallbackToWebgui;
        /// <summary>
        /// Written on activation and focus; cleared on deactivation only if it still names that
        /// session.
        /// </summary>
        private string _activeSessionId;
        private string _visibleSessionId;

        private SapguiEnvironment(object host, SapguiUrl.Theme theme, double fontSize, ISapguiSessionService sessionService,
            IPipeListener pipeListener, ISapGuiLogonDialogListener logonDialogListener)
        {
            _host = host;
            Theme = theme;
            FontSize = fontSize;
            _sessionService = sessionService;
            _pipeListener = pipeListener;
            _logonDialogListener = logonDialogListener;
            // Without a host every later request fails, and this value reports why.
            WinguiUsage = host == null ? WinguiProblem.WINGUI_NOT_INSTALLED : WinguiProblem.OK;
            if (host != null)
            {
                // The host raises this when it opens a session by itself; OnHostSessionCreated
                // hands it to a waiting session object.
                _host.CreateSession += new Action<object>(OnHostSessionCreated);
            }
        }

        public SapguiUrl.Theme Theme { get; }

        public double FontSize { get; }

        public WinguiProblem WinguiUsage { get; private set; }

        public bool IsWinguiInstalled => _host != null;

        /// <summary>True when workplace mode was switched on as the fallback for an old host.</summary>
        public static bool WorkplaceModeActive { get; private set; }

        /// <summary>
        /// Creates the environment and the scripting host once; a second call while it exists does nothing.
        /// Without a host the environment still exists and reports WINGUI_NOT_INSTALLED.
        /// </summary>
        public static void Create(string serverExePath, SapguiUrl.Theme theme, double fontSize, ISapguiSessionService sessionService,
            IPipeListener pipeListener, ISapGuiLogonDialogListener logonDialogListener)
        {
            // The parameters of a second call are ignored while the first environment exists.
            if (INSTANCE != null)
            {
                return;
            }
            using (new Footprint("SapguiEnvironment.Create: theme=", theme))
            {
                object host = null;
                // A host that fails to start is logged, not thrown; the environment is still
                // built, with a null host.
                try
                {
                    host = ScriptingHost.Create();
                }
                catch (Exception e)
                {
                    Log.LogException(e, "The GUI scripting host could not be started");
                }
                // INSTANCE must be set before InitPipes, which reads it.
                INSTANCE = new SapguiEnvironment(host, theme, fontSize, sessionService, pipeListener, logonDialogListener);
                InitPipes();
            }
        }

        /// <summary>
        /// True only with a host that has at least one open connection.
        /// </summary>
        public static bool IsSapguiRunning => INSTANCE != null && INSTANCE._host != null && INSTANCE._host.Connections.Count > 0;

        /// <summary>
        /// Taken from the assembly of the host object's runtime type.
        /// </summary>
        public static string SapguiServerExePath => INSTANCE?._host == null ? null : ((object)INSTANCE._host).GetType().Assembly.Location;

        public static string SapGuiVersion => INSTANCE?._host == null ? null : (string)INSTANCE._host.Version;

        /// <summary>
        /// True only for a string tag equal to NewGuiTabTag; null or any other object gives false.
        /// </summary>
        public static bool IsNewGuiTab(object tag) => NewGuiTabTag.Equals(tag);

        public static void MarkToSetWorkplaceMode()
        {
            _markedToSetWorkplaceMode = true;
        }

        /// <summary>Switches workplace mode on once it was marked as needed.</summary>
        public static void ActivateWorkplaceModeFallback()
        {
            // A one-shot switch: each mark allows one activation, and a second call without a new
            // mark changes nothing; WorkplaceModeActive is not switched off here.
            if (_markedToSetWorkplaceMode)
            {
                WorkplaceModeActive = true;
                _markedToSetWorkplaceMode = false;
            }
        }

        /// <summary>Tells the pipe listener the host is up; false without a host.</summary>
        public static bool InitPipes()
        {
            SapguiEnvironment env = INSTANCE;
            if (env == null || env._host == null)
            {
                return false;
            }
            string version = (string)env._host.Version;
            // The host version as a number times 100 and truncated, e.g. "7.70" gives 770; a
            // version that is not a plain number makes double.Parse throw out of Create.
            int productVersion = (int)(double.Parse(version, System.Globalization.CultureInfo.InvariantCulture) * 100);
            // The listener is optional; the method still returns true without one.
            env._pipeListener?.OnPipeUpAndRunning(ProtocolVersion, productVersion);
            return true;
        }

        public bool CanBeOpenedInWinGui(SapguiUrl url, RfcDestinationDetails rfcDestinationDetails, bool trace, out WinguiProblem errorCode)
        {
            // With a host and the fallback set, the answer is CANT_START; without a host it is
            // WINGUI_NOT_INSTALLED whether or not the fallback is set.
            errorCode = _fallbackToWebgui && WinguiUsage == WinguiProblem.OK ? WinguiProblem.CANT_START : WinguiUsage;
            if (trace && errorCode != WinguiProblem.OK)
            {
                Log.Verbose("GUI cannot open ", url, ": ", errorCode);
            }
            return errorCode == WinguiProblem.OK;
        }

        /// <summary>From now on GUI URLs open in the browser.</summary>
        public void SetFallbackToWebgui()
        {
            _fallbackToWebgui = true;
        }

        /// <summary>
        /// Opens a session for the shell's session object: a cached session of the same system, client,
        /// user and language is taken over, else the host opens a connection (the logon description's
        /// entry, the shortcut's connection string, the URL's host, or the system ID) and logs on.
        /// The session object gets OnEventSessionCreated, or OnEventSessionCreatedFailed.
        /// </summary>
        public static void CreateSession(CreateSessionParameter p, SapguiSession session, object tag)
        {
            SapguiEnvironment env = INSTANCE;
            using (new Footprint("SapguiEnvironment.CreateSession: ", p.Url))
            {
                if (env == null || env._host == null)
                {
                    session.OnEventSessionCreatedFailed(session.SessionId, Failure("The GUI is not installed"), IntPtr.Zero, HRESULT.T.E_FAIL);
                    return;
                }
                // Without a URL the system id is "", and the cache is searched for that.
                string systemId = p.Url?.SystemId ?? "";
                // Taken before the try block; a cached entry skips OpenHostSession entirely and
                // keeps its host session.
                Entry entry = env.TakeFromCache(systemId, p.Client, p.User, p.Language);
                try
                {
                    if (entry == null)
                    {
                        // OpenHostSession can throw from the host's connection or logon; the catch
                        // reports that as a failed creation carrying the exception message.
                        entry = new Entry { Host = env.OpenHostSession(p), SystemId = systemId, Client = p.Client, User = p.User, Language = p.Language };
                    }
                }
                catch (Exception e)
                {
                    Log.LogException(e, "The GUI session could not be opened");
                    session.OnEventSessionCreatedFailed(session.SessionId, Failure(e.Message), IntPtr.Zero, HRESULT.T.E_FAIL);
                    return;
                }
                // Host and transaction are set from the new URL even for a cached entry, so the
                // old request's values are replaced.
                entry.HostName = p.Url?.Host;
                entry.Transaction = p.Url?.Transaction;
                // NeedToStartTransaction and TryToNavigateInNewBackendSession read this later to
                // start the transaction after creation.
                entry.NeedsTransaction = entry.Transaction.IsSet();
                env.Attach(entry, session, p.ParentWindow);
            }
        }

        private dynamic OpenHostSession(CreateSessionParameter p)
        {
            dynamic connection;
            if (p.SaplogonSystemDescriptionName.IsSet())
            {
                connection = _host.OpenConnection(p.SaplogonSystemDescriptionName, true);
            }
            else if (p.guiParam.IsSet() && p.guiParam.StartsWith("/"))
            {
                connection = _host.OpenConnectionByConnectionString(p.guiParam, true);
            }
            else if (p.Url != null && p.Url.Host.IsSet())
            {
                // The port is "32" followed by the service, e.g. host "h" and service "00" give
                // "/H/h/S/3200"; without a service only "/H/h" is used.
                string service = p.Url.Service.IsSet() ? "/S/32" + p.Url.Service : "";
                connection = _host.OpenConnectionByConnectionString("/H/" + p.Url.Host + service, true);
            }
            else
            {
                // The last resort opens by system ID, which is null when there is no URL.
                connection = _host.OpenConnection(p.Url?.SystemId, true);
            }
            // Only the connection's first session is used and logged on with client, user and
            // language.
            dynamic hostSession = connection.Sessions[0];
            hostSession.Logon(p.Client, p.User, p.Language);
            return hostSession;
        }

        /// <summary>Opens the session of a shortcut file for the shell's session object.</summary>
        public static void StartSapShortcut(string sapShortcutPath, Control parentalControl, SapguiSession session)
        {
            SapguiEnvironment env = INSTANCE;
            using (new Footprint("SapguiEnvironment.StartSapShortcut: ", sapShortcutPath))
            {
                if (env == null || env._host == null)
                {
                    session.OnEventSessionCreatedFailed(session.SessionId, Failure("The GUI is not installed"), IntPtr.Zero, HRESULT.T.E_FAIL);
                    return;
                }
                dynamic hostSession;
                try
                {
                    // An exception from the host is reported as a failed creation with its
                    // message.
                    hostSession = env._host.StartShortcut(sapShortcutPath);
                }
                catch (Exception e)
                {
                    Log.LogException(e, "The shortcut could not be started");
                    session.OnEventSessionCreatedFailed(session.SessionId, Failure(e.Message), IntPtr.Zero, HRESULT.T.E_FAIL);
                    return;
                }
                // Cache keys come from the host's session info, since a shortcut gives no URL.
                var entry = new Entry
                {
                    Host = hostSession,
                    SystemId = (string)hostSession.Info.SystemName,
                    Client = (string)hostSession.Info.Client,
                    User = (string)hostSession.Info.User,
                    Language = (string)hostSession.Info.Language,
                };
                env.Attach(entry, session, parentalControl);
            }
        }

        /// <summary>Gives a session the GUI opened itself (a waiting one) to the shell's session object.</summary>
        public static void SetParentForBackendSession(int waitingSessionIndex, string waitingSessionId, Control parentalControl, SapguiSession session)
        {
            SapguiEnvironment env = INSTANCE;
            // With no environment the entry is null too, so the failure event is sent; the index
            // only appears in its message.
            Entry entry = env?.Find(waitingSessionId);
            if (entry == null)
            {
                session.OnEventSessionCreatedFailed(session.SessionId, Failure("No waiting session " + waitingSessionIndex), IntPtr.Zero, HRESULT.T.E_INVALIDARG);
                return;
            }
            // Removed under the waiting id before Attach re-adds it under the session object's id,
            // which can differ.
            env.Remove(waitingSessionId);
            env.Attach(entry, session, parentalControl);
        }

        /// <summary>
        /// The host opened a session by itself (an OK code "/o&lt;transaction&gt;"): the shell's waiting session takes it, under
        /// the waiting session's id, and is told the host's session number as "index"; the shell then hands it to a GUI tab
        /// (<see cref="SetParentForBackendSession"/>).
        /// </summary>
        private void OnHostSessionCreated(object hostSession)
        {
            // Without a session service or a waiting session the host's session is not recorded.
            SapguiSession waiting = _sessionService?.GetNewWaitingSession();
            if (waiting == null)
            {
                return;
            }
            dynamic h = hostSession;
            var entry = new Entry
            {
                Host = h,
                Session = waiting,
                SystemId = (string)h.Info.SystemName,
                Client = (string)h.Info.Client,
                User = (string)h.Info.User,
                Language = (string)h.Info.Language,
            };
            // A waiting session without an id takes the host session's id, which then keys the
            // entry.
            if (!waiting.SessionId.IsSet())
            {
                waiting.SessionId = (string)h.Id;
            }
            lock (_sessions)
            {
                _sessions[waiting.SessionId] = entry;
            }
            // The host's session number goes out as "index"; the shell later passes it back to
            // SetParentForBackendSession with the waiting id.
            waiting.OnEventNewBackendSessionReceived(waiting.SessionId, new SapguiEvent("NewBackendSessionReceived").Set("index", (int)h.Info.SessionNumber));
        }

        private void Attach(Entry entry, SapguiSession session, Control parent)
        {
            // An id is assigned from the host when missing, so the entry always has a key.
            if (!session.SessionId.IsSet())
            {
                session.SessionId = (string)entry.Host.Id;
            }
            entry.Session = session;
            lock (_sessions)
            {
                _sessions[session.SessionId] = entry;
            }
            IntPtr hWndMainFrame = IntPtr.Zero;
            // Without a parent control or a session service no wrapper is made, and the main frame
            // handle stays IntPtr.Zero.
            if (parent != null && _sessionService != null)
            {
                entry.Wrapper = _sessionService.CreateWrapper(parent);
                if (entry.Wrapper != null)
                {
                    entry.Wrapper.SessionId = session.SessionId;
                    hWndMainFrame = entry.Wrapper.Handle;
                }
            }
            // The event carries the current screen data read from the host (see ScreenEvent).
            session.OnEventSessionCreated(session.SessionId, ScreenEvent("SessionCreated", entry), hWndMainFrame);
        }

        public static bool NeedToStartTransaction(string sessionId)
        {
            Entry entry = INSTANCE?.Find(sessionId);
            return entry != null && entry.NeedsTransaction;
        }

        /// <summary>Starts the transaction a new session was opened for (once).</summary>
        public static bool TryToNavigateInNewBackendSession(string sessionId)
        {
            Entry entry = INSTANCE?.Find(sessionId);
            if (entry == null || !entry.NeedsTransaction)
            {
                return false;
            }
            // Cleared before the round trip, so a failed start is not tried again.
            entry.NeedsTransaction = false;
            string transaction = entry.Transaction;
            return Roundtrip(sessionId, h => h.StartTransaction(transaction));
        }

        public static bool NavigateTo(string sessionId, SapguiUrl url)
        {
            // Only the URL's transaction is used; the session keeps its connection.
            return Roundtrip(sessionId, h => h.StartTransaction(url.Transaction));
        }

        public static bool SendOkCode(string sessionId, string okcode)
        {
            return Roundtrip(sessionId, h => h.SendCommand(okcode));
        }

        public static bool StopTransaction(string sessionId)
        {
            return Roundtrip(sessionId, h => h.EndTransaction());
        }

        public static bool SendFkey(string sessionId, uint[] keycodes)
        {
            // All keys go in array order within one round trip; an empty array still raises both
            // request events.
            return Roundtrip(sessionId, h =>
            {
                foreach (uint key in keycodes)
                {
                    h.SendVKey((int)key);
                }
            });
        }

        /// <summary>Sends Shift+F3; the session stays BACK_KEY_PENDING until its owner ends that.</summary>
        public static bool SendBackKeys(string sessionId)
        {
            Entry entry = INSTANCE?.Find(sessionId);
            if (entry == null)
            {
                return false;
            }
            // The state is set before sending and stays set even if the send fails.
            entry.Session.SetState(StateT.BACK_KEY_PENDING);
            return Roundtrip(sessionId, h => h.SendVKey(15));
        }

        private static bool Roundtrip(string sessionId, Action<dynamic> action)
        {
            Entry entry = INSTANCE?.Find(sessionId);
            if (entry == null)
            {
                Log.Warn("Unknown GUI session: ", sessionId);
                return false;
            }
            // Started and ended events bracket every command, including one that throws.
            entry.Session.OnEventRequestStarted(sessionId, new SapguiEvent("RequestStarted"));
            bool ok = true;
            try
            {
                // Exceptions from the host are logged and turned into a false result, not
                // rethrown.
                action(entry.Host);
            }
            catch (Exception e)
            {
                Log.LogException(e, "GUI request failed");
                ok = false;
            }
            // The screen data is read after the action, so the event shows the screen the command
            // led to.
            entry.Session.OnEventRequestEnded(sessionId, ScreenEvent("RequestEnded", entry));
            return ok;
        }

        /// <summary>Closes the host session and tells the session object.</summary>
        public static void DestroySession(string sessionId)
        {
            SapguiEnvironment env = INSTANCE;
            Entry entry = env?.Find(sessionId);
            if (entry == null)
            {
                return;
            }
            // Removed before closing, so commands arriving meanwhile find no session; the session
            // object is then told S_OK.
            env.Remove(sessionId);
            entry.Host.CloseSession();
            if (entry.Wrapper != null)
            {
                env._sessionService?.DisposeWrapper(entry.Wrapper);
            }
            entry.Session.OnEventSessionDestroyed(sessionId, HRESULT.T.S_OK);
        }

        /// <summary>Forgets a session without closing it in the host.</summary>
        public static void RemoveSessionFromSessionList(string sessionId)
        {
            // The host session stays open and any wrapper is not disposed.
            INSTANCE?.Remove(sessionId);
        }

        public static void DestroyCachedSessions()
        {
            SapguiEnvironment env = INSTANCE;
            if (env == null)
            {
                return;
            }
            List<Entry> cached;
            lock (env._sessions)
            {
                // Copied and cleared under the lock; the host sessions are then closed outside it.
                cached = env._cache.ToList();
                env._cache.Clear();
            }
            foreach (Entry entry in cached)
            {
                entry.Host.CloseSession();
            }
        }

        public static SessionId GetSessionIdFromList(string sessionId)
        {
            // Null when the id is not an open session.
            return INSTANCE?.Find(sessionId)?.Session.SessionIdObject;
        }

        /// <summary>Keeps a session on the start screen for reuse, one per system, client and user.</summary>
        internal bool AddToCache(SapguiSession session)
        {
            lock (_sessions)
            {
                Entry entry = Find(session.SessionId);
                // One slot per system, client and user, whatever the language: with a cached entry
                // for S/100/U, a second session of S/100/U is refused and false returned; an
                // unknown id also gives false.
                if (entry == null || _cache.Any(c => c.SystemId == entry.SystemId && c.Client == entry.Client && c.User == entry.User))
                {
                    return false;
                }
                // Leaving the table means commands for this id fail from now on, until a later
                // CreateSession takes the entry back.
                _sessions.Remove(session.SessionId);
                _cache.Add(entry);
                return true;
            }
        }

        private Entry TakeFromCache(string systemId, string client, string user, string language)
        {
            lock (_sessions)
            {
                // With no match FirstOrDefault gives null; removing null leaves the list
                // unchanged, and null is returned.
                Entry entry = _cache.FirstOrDefault(c => c.SystemId == systemId && c.Client == client &&
                    c.User.IsEqualOnlyIfSet(user) && c.Language.IsEqualOnlyIfSet(language));
                _cache.Remove(entry);
                return entry;
            }
        }

        /// <summary>The user of an open or cached session on that system, client and language ("" if none).</summary>
        public string GetUserForReusableSessions(string systemId, string client, string language)
        {
            lock (_sessions)
            {
                // Open sessions are searched before cached ones; only entries with a user set
                // count.
                Entry entry = _sessions.Values.Concat(_cache).FirstOrDefault(e => e.SystemId == systemId && e.Client == client &&
                    e.Language.IsEqualOnlyIfSet(language) && e.User.IsSet());
                return entry?.User ?? "";
            }
        }

        /// <summary>The open sessions on that system and client for that user and language (an RFC destination's client and language win).</summary>
        public int GetSessionCount(string systemId, string client, string user, string language, RfcDestinationDetails rfcDetails)
        {
            if (rfcDetails != null)
            {
                // An RFC destination's client and language replace the given ones only when set,
                // e.g. client "100" with an RFC client "200" counts client "200".
                client = rfcDetails.Client.IsSet() ? rfcDetails.Client : client;
                language = rfcDetails.Language.IsSet() ? rfcDetails.Language : language;
            }
            lock (_sessions)
            {
                // Cached entries are not counted, since only the table is searched.
                return _sessions.Values.Count(e => e.SystemId == systemId && e.Client == client &&
                    e.User.IsEqualOnlyIfSet(user) && e.Language.IsEqualOnlyIfSet(language));
            }
        }

        public static bool TabChanged(string sessionIdToHide, string sessionIdToShow)
        {
            SapguiEnvironment env = INSTANCE;
            if (env == null)
            {
                return false;
            }
            // The visible id is kept only when it names a known session; otherwise it is cleared.
            env._visibleSessionId = env.Find(sessionIdToShow) != null ? sessionIdToShow : null;
            // True when either id names a known session.
            return env.Find(sessionIdToHide) != null || env._visibleSessionId != null;
        }

        public static void OnMainframeActivated(string sessionId, bool restoreFocus)
        {
            if (INSTANCE != null)
            {
                // Recorded whether or not the id is known.
                INSTANCE._activeSessionId = sessionId;
            }
        }

        public static void OnMainframeDeactivated(string sessionId)
        {
            if (INSTANCE != null && INSTANCE._activeSessionId == sessionId)
            {
                INSTANCE._activeSessionId = null;
            }
        }

        public static void OnMainframeSizeMove(string sessionId, bool enter)
        {
            Log.Verbose("GUI main frame size/move ", sessionId, enter ? " starts" : " ends");
        }

        public static bool SetFocus(string sessionId, FocusAction action, bool groupMode, Rect currentScreenFocusRect)
        {
            SapguiEnvironment env = INSTANCE;
            if (env?.Find(sessionId) == null)
            {
                return false;
            }
            // Setting focus only marks the session as active, and only for a known session.
            env._activeSessionId = sessionId;
            return true;
        }

        /// <summary>The host's object of a session, for scripting.</summary>
        public object GetGuiSessionObject(string sessionId, IntPtr hwndMainFrame)
        {
            // Null when the id is unknown.
            return Find(sessionId)?.Host;
        }

        public void InitExtractorPlugin(string sessionId)
        {
            Log.Verbose("Field extraction for ", sessionId);
        }

        /// <summary>The tagged fields of the session's current screen (program and screen number match), with their texts.</summary>
        public void ExtractDynproData(string sessionId, IntPtr hWndMainFrame, List<SapGuiTagData> fieldsToExtract, out ExtractedFieldDataList extractedData)
        {
            extractedData = new ExtractedFieldDataList();
            Entry entry = Find(sessionId);
            SapguiSession session = entry?.Session;
            // No session or no list gives an empty result, never null.
            if (session == null || fieldsToExtract == null)
            {
                return;
            }
            // The screen number is compared as text, e.g. current screen 100 matches "100".
            foreach (SapGuiTagData field in fieldsToExtract.Where(f => f.ProgramName == session.CurrentProgram &&
                f.ScreenNumber == session.CurrentScreenNo.ToString()))
            {
                extractedData.Add(new ExtractedFieldData { TagId = field.TagId, ScriptId = field.ScriptId, Value = FieldText(entry.Host, field.ScriptId) });
            }
        }

        /// <summary>The text of the screen element of that script id ("lid:" prefix and leading '/' dropped); null when the screen has none.</summary>
        private static string FieldText(dynamic host, string scriptId)
        {
            // Both prefixes are removed, e.g. "lid:/a/b" is looked up as "a/b"; FindById's false
            // argument makes a missing element give null instead of an error.
            string id = scriptId.StartsWith("lid:") ? scriptId.Substring(4) : scriptId;
            dynamic element = host.FindById(id.TrimStart('/'), false);
            return element == null ? null : (string)element.Text;
        }

        // The landscape entry dialogs run in the host: it writes the entry into the landscape file, and the
        // listener is told the entry (ReturnValue 1 Ok, 0 cancelled, 3 entry not found).
        public static bool CreateConnectionEntry(CreateConnectionEntryParams p) =>
            EntryDialog("ConnectionEntryCreated", h => h.CreateConnectionEntry(p.LocalLandscapeFile, p.WorkspaceNodeUuid, p.SystemId, p.MessageServer, p.MsPort, p.SapRouter),
                (l, e) => l.OnConnectionEntryCreated(e), 0);

        public static bool CreateShortcutEntry(CreateShortcutEntryParams p) =>
            EntryDialog("ShortcutEntryCreated", h => h.CreateShortcutEntry(p.LocalLandscapeFile, p.WorkspaceNodeUuid), (l, e) => l.OnShortcutEntryCreated(e), 0);

        /// <summary>
        /// The uuid is added to the event before the listener gets it; a missing entry reports
        /// ReturnValue 3.
        /// </summary>
        public static bool ModifyConnectionEntry(IntPtr parentWindowHwnd, string language, string name, string uuid, string landscapeFile) =>
            EntryDialog("ConnectionEntryModified", h => h.ModifyEntry(landscapeFile, uuid, name), (l, e) => l.OnConnectionEntryModified(e.Set("uuid", uuid)), 3);

        public static bool ModifyShortcutEntry(IntPtr parentWindowHwnd, string language, string name, string uuid, string landscapeFile) =>
            EntryDialog("ShortcutEntryModified", h => h.ModifyEntry(landscapeFile, uuid, name), (l, e) => l.OnShortcutEntryModified(e.Set("uuid", uuid)), 3);

        private static bool EntryDialog(string what, Func<dynamic, object> dialog, Action<ISapGuiLogonDialogListener, SapguiEvent> report, int noEntryResult)
        {
            // The dialog returns the entry it wrote, or null; ReturnValue is 1 with an entry, else
            // noEntryResult (0 for the create dialogs, 3 for the modify dialogs).
            SapguiEnvironment env = INSTANCE;
            if (env?._host == null)
            {
                Log.Warn(what, ": the GUI is not installed");
                return false;
            }
            dynamic entry = dialog(env._host);
            var msg = new SapguiEvent(what).Set("ReturnValue", entry == null ? noEntryResult : 1).Set("LandscapeModified", entry != null);
            if (entry != null)
            {
                msg.Set("uuid", (string)entry.Uuid).Set("ItemUuid", (string)entry.ItemUuid);
            }
            // The listener is optional; the result only tells whether an entry came back.
            if (env._logonDialogListener != null)
            {
                report(env._logonDialogListener, msg);
            }
            return entry != null;
        }

        /// <summary>The shell shuts down: every session is closed and told, and the environment is gone.</summary>
        public void DoShutdown(string reason)
        {
            // Host sessions are closed here; OnShutdown skips that because the host is gone.
            // Cached entries keep their last session object, so that object is told as well.
            foreach (Entry entry in TakeAll())
            {
                entry.Host.CloseSession();
                entry.Session?.OnShutdown(entry.Session.SessionId, reason);
            }
            // With INSTANCE cleared, Create can build a new environment.
            INSTANCE = null;
        }

        /// <summary>The host went away: every session is told, and the environment is gone.</summary>
        public void OnShutdown(string reason)
        {
            foreach (Entry entry in TakeAll())
            {
                entry.Session?.OnShutdown(entry.Session.SessionId, reason);
            }
            INSTANCE = null;
        }

        private List<Entry> TakeAll()
        {
            lock (_sessions)
            {
                // Both collections are emptied under one lock, so the callbacks after it run
                // without holding the lock.
                List<Entry> all = _sessions.Values.Concat(_cache).ToList();
                _sessions.Clear();
                _cache.Clear();
                return all;
            }
        }

        private Entry Find(string sessionId)
        {
            // A null id is answered without a lookup, since Dictionary rejects null keys.
            if (sessionId == null)
            {
                return null;
            }
            lock (_sessions)
            {
                Entry entry;
                return _sessions.TryGetValue(sessionId, out entry) ? entry : null;
            }
        }

        private void Remove(string sessionId)
        {
            lock (_sessions)
            {
                _sessions.Remove(sessionId);
            }
        }

        /// <summary>
        /// Failure events always carry the message with message type "E".
        /// </summary>
        private static SapguiEvent Failure(string message) => new SapguiEvent("Failure").Set("message", message).Set("messageType", "E");

        private static SapguiEvent ScreenEvent(string name, Entry entry)
        {
            dynamic h = entry.Host;
            dynamic info = h.Info;
            // Timing counters go out as strings while screenNo stays an int; titlePrefix and
            // systemName both carry the entry's SystemId.
            return new SapguiEvent(name)
                .Set("transaction", (string)info.Transaction)
                .Set("program", (string)info.Program)
                .Set("screenNo", (int)info.ScreenNumber)
                .Set("host", entry.HostName)
                .Set("client", (string)info.Client)
                .Set("title", (string)h.Title)
                .Set("titlePrefix", entry.SystemId)
                .Set("message", (string)h.Statusbar.Text)
                .Set("messageType", (string)h.Statusbar.MessageType)
                .Set("systemName", entry.SystemId)
                .Set("user", (string)info.User)
                .Set("language", (string)info.Language)
                .Set("responseTime", ((int)info.ResponseTime).ToString())
                .Set("interpretationTime", ((int)info.InterpretationTime).ToString())
                .Set("roundTrips", ((int)info.RoundTrips).ToString())
                .Set("flushes", ((int)info.Flushes).ToString());
        }
    }
}
