/*
 * Tests the GUI runtime singleton against a landscape file prepared by LandscapeFixture. The
 * fixture points XDG_CONFIG_HOME at a fresh temporary folder (on Unix .NET resolves
 * ApplicationData from it) and writes Landscape.xml there with two GUI services and one HTTP
 * service. xUnit creates one fixture for the whole class, and every test works on the shared
 * SapGuiRuntime.Instance, Landscape.Instance and Settings.INSTANCE. Changes a test makes, such as
 * temporary connections, a connection's status or added services, stay visible to the tests that
 * run after it.
 */
using System;
using System.IO;
using System.Linq;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.remoting.implementation;
using dramevel.nw.nwbc.sapguiruntime.core;
using dramevel.nw.nwbc.settings;
using Xunit;
using ConnectionType = dramevel.nw.nwbc.model.api.runtime.ConnectionType;

namespace NwbcSapGuiRuntime.Tests
{
    /// <summary>
    /// The user's landscape file lives in a temporary configuration folder (XDG_CONFIG_HOME), set before the
    /// runtime reads it: two GUI entries (a system and a shortcut) and one HTTP entry.
    /// </summary>
    public class LandscapeFixture : IDisposable
    {
        private readonly string home;

        public LandscapeFixture()
        {
            // A GUID keeps each fixture's folder separate from those of other runs.
            home = Path.Combine(Path.GetTempPath(), "sapguiruntime-tests-" + Guid.NewGuid().ToString("N"));
            // The variable is set before ApplicationData is resolved on the next line, so the
            // folder lands inside the temporary home.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", home);
            string folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SAP", "NWBC");
            Directory.CreateDirectory(folder);
            // Two services are GUI entries (a system and a shortcut with client 200 and command
            // SU01), and the third is of type NWBC, which the GUI runtime does not load.
            File.WriteAllText(Path.Combine(folder, "Landscape.xml"),
                "<Landscape><Services>" +
                "<Service type=\"SAPGUI\" GUID=\"g-abc\" Name=\"ABC Development\" SYSTEM_ID=\"ABC\" CLIENT=\"100\" LANG=\"EN\" APPLICATION_SERVER=\"host1\" SNC_NO_SSO=\"true\"/>" +
                "<Service type=\"SHORTCUT\" GUID=\"g-abc-su01\" Name=\"ABC Users\" SYSTEM_ID=\"ABC\" CLIENT=\"200\" SHORTCUT_COMMAND=\"SU01\"/>" +
                "<Service type=\"NWBC\" GUID=\"g-web\" Name=\"Web\" Url=\"http://127.0.0.1:1/\"/>" +
                "</Services></Landscape>");
        }

        /// <summary>
        /// The recursive delete removes the landscape file together with its folders.
        /// </summary>
        public void Dispose() => Directory.Delete(home, true);
    }

    public class SapGuiRuntimeTests : IClassFixture<LandscapeFixture>
    {
        private static SapGuiConnection Named(string name) =>
            SapGuiRuntime.Instance.Connections.OfType<SapGuiConnection>().Single(c => c.Name == name);

        /// <summary>
        /// Writes a shortcut file, parses it into SapShortcut and deletes it at once, so the
        /// shortcut must have read everything in its constructor.
        /// </summary>
        private static SapShortcut Shortcut(string system, string client, string user, string language)
        {
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".sap");
            // An empty user or language is written as a bare "Name=" or "Language=" line.
            File.WriteAllText(path, "[System]\nName=" + system + "\nClient=" + client + "\n[User]\nName=" + user + "\nLanguage=" + language + "\n[Function]\nCommand=SU01\n");
            var shortcut = new SapShortcut(path);
            File.Delete(path);
            return shortcut;
        }

        [Fact]
        public void LoadsTheGuiConnectionsOfTheLandscape()
        {
            var connections = SapGuiRuntime.Instance.LoadConnections();

            // Only the two GUI services become connections; the names are sorted so load order
            // does not matter.
            Assert.Equal(new[] { "ABC Development", "ABC Users" }, connections.Select(c => c.Name).OrderBy(n => n));
            SapGuiConnection abc = connections.OfType<SapGuiConnection>().Single(c => c.Name == "ABC Development");
            Assert.Equal(ConnectionType.Netweaver_SapGui, abc.Type);
            Assert.Equal("ABC", abc.SystemId);
            Assert.Equal("host1", abc.ServerName);
            Assert.True(abc.SncNoSso);
            // Before any connect, the status is Unknown.
            Assert.Equal(ConnectionState.Unknown, abc.Status.State);
        }

        [Fact]
        public async System.Threading.Tasks.Task ShortcutOfUnknownSystemGetsOneTemporaryConnection()
        {
            // XYZ is not in the landscape, so a temporary connection named after the system is
            // created; it is not saved and is added to the runtime's connections.
            Connection first = await SapGuiRuntime.Instance.FindOrCreateTemporaryConnection(Shortcut("XYZ", "300", "BOB", "DE"));
            Connection again = await SapGuiRuntime.Instance.FindOrCreateTemporaryConnection(Shortcut("XYZ", "300", "BOB", "DE"));

            Assert.Equal("XYZ", first.Name);
            Assert.True(first.IsTemporaryConnection);
            Assert.False(first.LandscapeService.ToBeSaved);
            Assert.Equal("300", first.Client);
            // A second shortcut with the same values finds the same connection object instead of
            // creating another.
            Assert.Same(first, again);
            Assert.Contains(first, SapGuiRuntime.Instance.Connections);
        }

        [Fact]
        public async System.Threading.Tasks.Task ShortcutMatchesOnlyOnTheValuesItSets()
        {
            // User and language are empty here, so only system and client are compared: client 200
            // matches "ABC Users".
            Connection byClient = await SapGuiRuntime.Instance.FindOrCreateTemporaryConnection(Shortcut("ABC", "200", "", ""));
            // No landscape entry has client 999 (the system entry has 100), so a temporary
            // connection named "ABC" is created.
            Connection otherClient = await SapGuiRuntime.Instance.FindOrCreateTemporaryConnection(Shortcut("ABC", "999", "", ""));

            Assert.Equal("ABC Users", byClient.Name);
            Assert.True(otherClient.IsTemporaryConnection);
            Assert.Equal("ABC", otherClient.Name);
        }

        [Fact]
        public void LandscapeValuesWinOverValuesSetOnTheConnection()
        {
            SapGuiConnection users = Named("ABC Users");
            // Client 999 is overridden by the landscape's CLIENT 200, while Language, which the
            // shortcut entry does not set, keeps the assigned "FR".
            users.Client = "999";
            users.Language = "FR";

            Assert.Equal("200", users.Client);
            Assert.Equal("FR", users.Language);
        }

        [Fact]
        public async System.Threading.Tasks.Task ConnectGoesOnlineAndTheUserIsRememberedOnlyThen()
        {
            SapGuiConnection abc = Named("ABC Development");
            bool logonFinished = false;
            // The handler records whether the logon succeeded.
            abc.LogonFinished += (c, w, r) => logonFinished = r.Result;

            // A user set before connecting is not stored in the settings under the service GUID
            // g-abc.
            abc.User = "EARLY";
            Assert.Equal("", Settings.INSTANCE.Fetch("g-abc", "", Settings.ConnectionUsers));

            await abc.Connect(null);
            // Once the connection is online, setting the user stores it in the settings and makes
            // it the current user.
            abc.User = "DEV";

            Assert.Equal(ConnectionState.Online, abc.Status.State);
            Assert.True(logonFinished);
            Assert.Equal("DEV", Settings.INSTANCE.Fetch("g-abc", "", Settings.ConnectionUsers));
            Assert.Equal("DEV", abc.CurrentUser);
        }

        [Fact]
        public void ServicesAddedAndDeletedInTheLandscapeFollowUnlessOnline()
        {
            var added = new LandscapeServiceSapGui { Name = "DEF", SystemID = "DEF" };
            var online = new LandscapeServiceSapGui { Name = "GHI", SystemID = "GHI" };
            Assert.NotEmpty(SapGuiRuntime.Instance.Connections);
            Landscape.Instance.AddService(added);
            Landscape.Instance.AddService(online);
            // GHI gets a connection from being added to the landscape and is then marked online.
            Named("GHI").SetStatus(ConnectionState.Online);

            // Deleting the online service keeps its connection, while DEF, which is not online,
            // stays until its own deletion below.
            Landscape.Instance.DeleteService(online);
            Assert.Contains(SapGuiRuntime.Instance.Connections, c => c.Name == "DEF");
            Landscape.Instance.DeleteService(added);

            // After its service is deleted, DEF's connection is gone.
            Assert.DoesNotContain(SapGuiRuntime.Instance.Connections, c => c.Name == "DEF");
            Assert.Contains(SapGuiRuntime.Instance.Connections, c => c.Name == "GHI");
        }
    }
}
