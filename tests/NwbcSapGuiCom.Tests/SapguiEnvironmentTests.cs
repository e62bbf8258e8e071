/*
 * Drives the GUI environment singleton SapguiEnvironment.INSTANCE through a scripting host. The
 * class constructor creates the environment with no shell, pipe listener or logon pad, and Dispose
 * shuts it down, so every test begins with a fresh instance. Tests that need one of those
 * listeners first shut that instance down and create their own, passing the nested Shell or
 * LogonPad. Sessions are opened by URL or shortcut file, then driven by okcodes and back keys.
 * Outcomes are read from session properties, session counts, extracted screen fields and events
 * sent to the listeners. Other tests cover URL parsing, caching of reusable sessions, and the
 * dialogs that write landscape entries.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.sapgui_com.api;
using Xunit;

namespace NwbcSapGuiCom.Tests
{
    /// <summary>Each test starts its own environment over the scripting host stand-in and shuts it down.</summary>
    public class SapguiEnvironmentTests : IDisposable
    {
        /// <summary>
        /// The query supplies client 100, language EN and system ABC; the transaction parameter
        /// "*SU01 P1=X" (with %20 as an encoded space) yields transaction SU01, as ParsesGuiUrls
        /// asserts.
        /// </summary>
        private const string AbcUrl = "http://host1:8000/sap/bc/gui/sap/its/webgui?sap-client=100&sap-language=EN&sap-system=ABC&~transaction=*SU01%20P1=X";

        public SapguiEnvironmentTests()
        {
            // The last three arguments are, in order, the session service, the pipe listener and
            // the logon dialog listener, as the later tests that pass Shell or LogonPad show; here
            // all three are null.
            SapguiEnvironment.Create(null, SapguiUrl.Theme.Default, 1.0, null, null, null);
        }

        public void Dispose()
        {
            // The null-conditional call does nothing when no instance is set.
            SapguiEnvironment.INSTANCE?.DoShutdown("test end");
        }

        /// <summary>
        /// Opens a session for the URL with client 100, language EN and user DEV unless another
        /// user is given. The session starts with an empty id, and the environment assigns the
        /// SessionId that later calls use.
        /// </summary>
        private static SapguiSession Open(string url, string user = "DEV")
        {
            var session = new SapguiSession("");
            var p = new SapguiEnvironment.CreateSessionParameter { Url = new SapguiUrl(url), User = user, Client = "100", Language = "EN" };
            SapguiEnvironment.CreateSession(p, session, null);
            return session;
        }

        [Fact]
        public void OpensASessionThroughTheScriptingHost()
        {
            // Before any session is opened, the environment reports the Windows GUI as usable.
            Assert.Equal(SapguiEnvironment.WinguiProblem.OK, SapguiEnvironment.INSTANCE.WinguiUsage);

            SapguiSession session = Open(AbcUrl);
            // A freshly opened session still has to run its start transaction; once
            // TryToNavigateInNewBackendSession has done so, the same check returns false.
            Assert.True(SapguiEnvironment.NeedToStartTransaction(session.SessionId));
            SapguiEnvironment.TryToNavigateInNewBackendSession(session.SessionId);

            Assert.True(SapguiEnvironment.IsSapguiRunning);
            // Transaction and host come from the URL (SU01, host1); client and user in the status
            // bar come from the parameter.
            Assert.Equal("SU01", session.CurrentTransaction);
            Assert.Equal("host1", session.CurrentHost);
            Assert.Equal("100", session.StatusBarInfo.Client);
            Assert.Equal("DEV", session.StatusBarInfo.User);
            Assert.False(SapguiEnvironment.NeedToStartTransaction(session.SessionId));

            SapguiEnvironment.DestroySession(session.SessionId);
            Assert.Equal(StateT.DESTROYED, session.State);
            // After the session is destroyed, sending an okcode to its id fails with false.
            Assert.False(SapguiEnvironment.SendOkCode(session.SessionId, "/nSM50"));
        }

        /// <summary>The shell's side: host controls are made in the parent control and disposed on request.</summary>
        private class Shell : ISapguiSessionService, IPipeListener
        {
            /// <summary>
            /// Holds the last wrapper the environment asked the shell to dispose.
            /// </summary>
            public SapguiWrapper Disposed;
            /// <summary>
            /// Holds the last waiting session the shell handed out, so a test can read the index
            /// reported to it.
            /// </summary>
            public WaitingSession Waiting;
            /// <summary>
            /// Set when the pipe reports it is up; it stays 0 unless Shell is passed as the pipe
            /// listener.
            /// </summary>
            public int ProtocolVersion;

            public SapguiSession GetNewSession(IntPtr hWndMainFrame) => new SapguiSession("");
            public SapguiSession GetNewWaitingSession() => Waiting = new WaitingSession();
            public void HideWrapper(SapguiWrapper wrapper, IntPtr wrapperHandle) { }
            public void OnPipeUpAndRunning(int protocolVersion, int productVersion) => ProtocolVersion = protocolVersion;
            public void OnPipesShutdown(string reason) { }
            public void DisposeWrapper(SapguiWrapper wrapper) => Disposed = wrapper;

            /// <summary>
            /// Adding the wrapper to the parent is what lets a test find it again at
            /// parent.Controls[0].
            /// </summary>
            public SapguiWrapper CreateWrapper(Control parent)
            {
                var wrapper = new SapguiWrapper();
                parent.Controls.Add(wrapper);
                return wrapper;
            }
        }

        [Fact]
        public void ASessionWithAParentIsShownInAHostControl()
        {
            // The constructor's instance has no shell, so it is shut down and replaced by one that
            // has a session service.
            SapguiEnvironment.INSTANCE.DoShutdown("restart with a shell");
            var shell = new Shell();
            SapguiEnvironment.Create(null, SapguiUrl.Theme.Default, 1.0, shell, null, null);
            var parent = new Control();
            var session = new SapguiSession("tab1");

            // Because a ParentWindow is given, the session is shown in a wrapper the shell creates
            // inside that control.
            SapguiEnvironment.CreateSession(new SapguiEnvironment.CreateSessionParameter { Url = new SapguiUrl(AbcUrl), ParentWindow = parent }, session, null);
            // The parent started empty, so the shell's wrapper is its only child.
            var wrapper = (SapguiWrapper)parent.Controls[0];
            // Destroying the session hands its wrapper back to the shell's DisposeWrapper, which
            // the Assert.Same checks.
            SapguiEnvironment.DestroySession("tab1");

            Assert.Equal("tab1", wrapper.SessionId);
            // The session's main frame is the wrapper's own window handle.
            Assert.Equal(wrapper.Handle, session.MainFrameWindowHandle);
            Assert.Same(wrapper, shell.Disposed);
        }

        /// <summary>The shell's waiting session: it keeps the index the environment tells it.</summary>
        private class WaitingSession : SapguiSession
        {
            /// <summary>
            /// Stays null until the environment reports a new backend session to this waiting
            /// session.
            /// </summary>
            public int? Index;

            public WaitingSession() : base("")
            {
            }

            public override void OnEventNewBackendSessionReceived(string sessionId, ISapguiEvent msg)
            {
                msg.GetValue("index", out int index);
                Index = index;
            }
        }

        [Fact]
        public void ASessionTheGuiOpensGoesToTheWaitingSessionAndThenToItsTab()
        {
            SapguiEnvironment.INSTANCE.DoShutdown("restart with a shell");
            var shell = new Shell();
            SapguiEnvironment.Create(null, SapguiUrl.Theme.Default, 1.0, shell, null, null);
            // The shell here is the session service only; Open still works as in the tests without
            // a shell.
            SapguiSession first = Open(AbcUrl);

            // The /o prefix opens the transaction in a new GUI session, so the environment asks
            // the shell for a waiting session and reports that session's index to it.
            Assert.True(SapguiEnvironment.SendOkCode(first.SessionId, "/oVA01"));
            // As the shell's empty GUI tab takes the waiting session's GUI session.
            var parent = new Control();
            var tab = new SapguiSession("tab2");
            // The reported index and the waiting session's id move that GUI session into a new tab
            // with its own parent control.
            SapguiEnvironment.SetParentForBackendSession(shell.Waiting.Index.Value, shell.Waiting.SessionId, parent, tab);

            // The test expects the new GUI session to have index 2.
            Assert.Equal(2, shell.Waiting.Index);
            Assert.NotEqual(StateT.DESTROYED, tab.State);
            Assert.Equal("VA01", tab.CurrentTransaction);
            Assert.Equal("DEV", tab.StatusBarInfo.User);
            Assert.Equal(((SapguiWrapper)parent.Controls[0]).Handle, tab.MainFrameWindowHandle);
            // The first session keeps its own transaction, so VA01 ran only in the new session.
            Assert.NotEqual("VA01", first.CurrentTransaction);
        }

        [Fact]
        public void TheShellIsToldTheHostRunsInAProtocolVersionThatShowsTitlePrefixes()
        {
            SapguiEnvironment.INSTANCE.DoShutdown("restart with a shell");
            var shell = new Shell();

            // Shell is also passed as the pipe listener, so OnPipeUpAndRunning records the
            // protocol version.
            SapguiEnvironment.Create(null, SapguiUrl.Theme.Default, 1.0, shell, shell, null);

            // The test requires protocol version 16 or later, the level the test name ties to
            // title prefixes.
            Assert.True(shell.ProtocolVersion >= 16);
        }

        [Fact]
        public void StartsAShortcutFile()
        {
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".sap");
            // The shortcut uses INI-style sections: System gives the system id, client and
            // connection parameters; User gives the user and language; Function gives the start
            // command.
            File.WriteAllText(path, "[System]\nName=XYZ\nClient=300\nGuiParm=/H/host2/S/3200\n[User]\nName=BOB\nLanguage=DE\n[Function]\nCommand=VA01\n");
            var session = new SapguiSession("s1");

            SapguiEnvironment.StartSapShortcut(path, null, session);
            // The file is deleted right after the start, and the asserts still pass, so the
            // session needs nothing from the file afterwards.
            File.Delete(path);

            Assert.Equal("VA01", session.CurrentTransaction);
            Assert.Equal("300", session.CurrentClient);
            // The count is keyed by system, client, user and language, all taken from the shortcut
            // file.
            Assert.Equal(1, SapguiEnvironment.INSTANCE.GetSessionCount("XYZ", "300", "BOB", "DE", null));
        }

        [Fact]
        public void ParsesGuiUrls()
        {
            var url = new SapguiUrl(AbcUrl);

            Assert.Equal("SU01", url.Transaction);
            Assert.Equal("ABC", url.SystemId);
            Assert.Equal("100", url.Client);
            Assert.Equal("EN", url.Language);
            Assert.Null(url.User);
            // Text that is not a URL gives a null transaction instead of an exception.
            Assert.Null(new SapguiUrl("not a url").Transaction);
        }

        [Fact]
        public void CommandsAreReportedAsRoundTrips()
        {
            SapguiSession session = Open(AbcUrl);

            // The /n prefix switches transactions within the same session; a successful switch
            // leaves no session message.
            Assert.True(SapguiEnvironment.SendOkCode(session.SessionId, "/nSM50"));
            Assert.Equal("SM50", session.CurrentTransaction);
            Assert.Null(session.CurrentSessionMessage);

            // An okcode that is not a transaction leaves an error message of type "E".
            SapguiEnvironment.SendOkCode(session.SessionId, "XYZ");
            Assert.Equal("E", session.CurrentSessionMessage.Type);

            // Back keys put the session into BACK_KEY_PENDING and show transaction S000 with the
            // screen number asserted below.
            SapguiEnvironment.SendBackKeys(session.SessionId);
            Assert.Equal(StateT.BACK_KEY_PENDING, session.State);
            Assert.Equal("S000", session.CurrentTransaction);
            Assert.Equal(0x28, session.CurrentScreenNo);
        }

        [Fact]
        public void ASessionThatCannotBeOpenedIsReportedFailed()
        {
            // A relative URL cannot be opened: the session ends destroyed with an error message,
            // and no GUI process is left running.
            SapguiSession session = Open("relative/url");

            Assert.Equal(StateT.DESTROYED, session.State);
            Assert.Equal("E", session.CurrentSessionMessage.Type);
            Assert.False(SapguiEnvironment.IsSapguiRunning);
        }

        [Fact]
        public void OneSessionPerSystemClientAndUserIsCachedAndReused()
        {
            SapguiSession first = Open(AbcUrl);
            SapguiSession second = Open(AbcUrl);
            // Both sessions share system, client, user and language, so they count twice.
            Assert.Equal(2, SapguiEnvironment.INSTANCE.GetSessionCount("ABC", "100", "DEV", "EN", null));
            // RFC destination details with client 200 override the client argument, so no session
            // matches.
            Assert.Equal(0, SapguiEnvironment.INSTANCE.GetSessionCount("ABC", "100", "DEV", "EN", new RfcDestinationDetails { Client = "200" }));

            // The first session is taken into the cache; the second, with the same key, is not,
            // and afterwards only one session is counted.
            Assert.True(first.AddSessionToCacheIfNecessary());
            Assert.False(second.AddSessionToCacheIfNecessary());
            Assert.Equal(1, SapguiEnvironment.INSTANCE.GetSessionCount("ABC", "100", "DEV", "EN", null));
            // The cached session's user is the one offered for reuse on that system, client and
            // language.
            Assert.Equal("DEV", SapguiEnvironment.INSTANCE.GetUserForReusableSessions("ABC", "100", "EN"));

            // Opening with an empty user reuses the cached session, so the environment returns the
            // first session's id.
            SapguiSession reused = Open(AbcUrl, user: "");
            Assert.Equal(first.SessionId, reused.SessionId);
        }

        [Fact]
        public void TaggedFieldsOfTheShownScreenGetTheirTextsFromTheSession()
        {
            SapguiSession session = Open(AbcUrl);
            SapguiEnvironment.TryToNavigateInNewBackendSession(session.SessionId);
            // The invalid okcode puts an error message into the status bar for the Message tag to
            // read.
            SapguiEnvironment.SendOkCode(session.SessionId, "XYZ");
            // Two tags belong to screen SAPLSU01/1000 and one to screen 2000; only the first two
            // may produce data. The title path has a leading slash after "lid:" and the status bar
            // paths do not, and both forms are resolved.
            var tags = new List<SapGuiTagData>
            {
                new SapGuiTagData("SAPLSU01", "1000", "Title", "lid:/wnd[0]/titl", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("SAPLSU01", "1000", "Message", "lid:wnd[0]/sbar", false, SapGuiTagData.LifetimeT.TEMPORARY),
                new SapGuiTagData("SAPLSU01", "2000", "Other", "lid:wnd[0]/sbar", false, SapGuiTagData.LifetimeT.TEMPORARY),
            };

            SapguiEnvironment.INSTANCE.ExtractDynproData(session.SessionId, IntPtr.Zero, tags, out SapguiEnvironment.ExtractedFieldDataList data);

            // Results follow the order of the tag list, and the tag for the other screen is left
            // out.
            Assert.Equal(new[] { "Title=SU01", "Message=Function code XYZ is not possible" }, data.Select(d => d.TagId + "=" + d.Value));
        }

        /// <summary>The logon pad's side: it is told the entries the host's dialogs wrote.</summary>
        private class LogonPad : ISapGuiLogonDialogListener
        {
            /// <summary>
            /// Collects every event the host reports, in order: creations and modifications alike.
            /// </summary>
            public readonly List<ISapguiEvent> Told = new List<ISapguiEvent>();

            public void OnConnectionEntryCreated(ISapguiEvent msg) => Told.Add(msg);
            public void OnConnectionEntryModified(ISapguiEvent msg) => Told.Add(msg);
            public void OnShortcutEntryCreated(ISapguiEvent msg) => Told.Add(msg);
            public void OnShortcutEntryModified(ISapguiEvent msg) => Told.Add(msg);
        }

        [Fact]
        public void TheEntryDialogsWriteTheLandscapeFileAndReportTheEntry()
        {
            // This time the environment is recreated with only a logon dialog listener.
            SapguiEnvironment.INSTANCE.DoShutdown("restart with a logon pad");
            var pad = new LogonPad();
            SapguiEnvironment.Create(null, SapguiUrl.Theme.Default, 1.0, null, null, pad);
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".xml");
            // The landscape file has one workspace with a single node n1, under which the new
            // entry is placed.
            File.WriteAllText(path, "<Landscape><Workspaces><Workspace GUID=\"w1\" Name=\"Local\"><Node GUID=\"n1\" Name=\"Dev\"/></Workspace></Workspaces></Landscape>");

            // The create dialog reports the new entry's uuid, its item uuid and a return value as
            // the first event.
            Assert.True(SapguiEnvironment.CreateConnectionEntry(new CreateConnectionEntryParams { LocalLandscapeFile = path, WorkspaceNodeUuid = "n1", SystemId = "ABC", MessageServer = "ms1", MsPort = "3600" }));
            pad.Told[0].GetValue("uuid", out string uuid);
            pad.Told[0].GetValue("ItemUuid", out string itemUuid);
            pad.Told[0].GetValue("ReturnValue", out int result);
            // As the shell takes the entry over from the file.
            var landscape = new LandscapeLocal(path);
            // The landscape reads the new service from the file by the uuid and item uuid the
            // event carried.
            var service = (LandscapeServiceSapGui)landscape.GetNewServiceByIdFromXml(uuid, itemUuid);
            // The message server written with the entry is registered here, so
            // GetMessageServerByUuid can later return host ms1.
            landscape.UpdateMessageServersByNewlyCreated(service);
            // Renaming the entry writes the new name into the file and sends a second event with
            // the same uuid.
            SapguiEnvironment.ModifyConnectionEntry(IntPtr.Zero, "EN", "ABC Development", uuid, path);
            // The file is read before it is deleted so the name can be checked.
            string text = File.ReadAllText(path);
            File.Delete(path);

            Assert.Equal(1, result);
            Assert.Equal("ABC", service.SystemID);
            Assert.Equal("ms1", landscape.GetMessageServerByUuid(service.MsgServerID).Host);
            landscape.GetWorkspaceItemByServiceId(uuid, out WorkspaceNode folder);
            Assert.Equal("n1", folder.GUID);
            pad.Told[1].GetValue("uuid", out string modified);
            Assert.Equal(uuid, modified);
            Assert.Contains("Name=\"ABC Development\"", text);
        }
    }
}
