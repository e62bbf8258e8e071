/*
 * Runs the landscape configuration classes against real XML files in a temporary folder per test.
 * LandscapeLocal reads and saves the user file, LandscapeGlobal reads the admin file, and
 * Landscape merges both through factory delegates. Several tests rewrite the file behind an
 * already loaded LandscapeLocal, as another tool would, and then call the reread methods to check
 * that the in-memory entries follow. Two tests subscribe to events on the NwbcConfiguration
 * singleton and remove their handlers in finally blocks, so the handlers cannot fire during later
 * tests.
 */
using System;
using System.IO;
using System.Linq;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using Xunit;

namespace NwbcConfig.Tests
{
    public class LandscapeTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets its own folder. The GUID in
        /// "N" format is 32 hex digits without dashes. The constructor creates the folder and
        /// Dispose deletes it with its contents.
        /// </summary>
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "nwbccfg-" + Guid.NewGuid().ToString("N"));

        public LandscapeTests() => Directory.CreateDirectory(_dir);

        public void Dispose() => Directory.Delete(_dir, true);

        /// <summary>
        /// Overwrites any earlier file of that name and returns the full path that the landscape
        /// constructors take.
        /// </summary>
        private string Write(string name, string xml)
        {
            string path = Path.Combine(_dir, name);
            File.WriteAllText(path, xml);
            return path;
        }

        /// <summary>
        /// Shared fixture holding one SAPGUI, one SHORTCUT and one NWBC service, a workspace with a
        /// top-level item and a folder node, and a message server. Links go by GUID: g1 names
        /// message server m1, shortcut s1 points to g1, and items i1 and i2 point to g1 and s1.
        /// </summary>
        private const string LocalXml = @"<Landscape>
  <Services>
    <Service type='SAPGUI' GUID='g1' Name='DEV' SYSTEM_ID='DEV' CLIENT='100' MESSAGE_SERVER='m1' SNC_CHOICE='9' />
    <Service type='SHORTCUT' GUID='s1' Name='DEV SE80' SHORTCUT_COMMAND='SE80' SHORTCUT_LINK_TO='g1' />
    <Service type='NWBC' GUID='n1' Name='Portal' Url='https://host/nwbc' />
  </Services>
  <Workspaces>
    <Workspace GUID='w1' Name='Local'>
      <Item GUID='i1' ServiceId='g1' />
      <Node GUID='f1' Name='Tools' Expanded='true'><Item GUID='i2' ServiceId='s1' /></Node>
    </Workspace>
  </Workspaces>
  <Messageservers>
    <Messageserver GUID='m1' Name='DEVMS' Host='ms.host' Port='3600' />
  </Messageservers>
</Landscape>";

        [Fact]
        public void LocalLandscapeIsReadAndWrittenWithServicesFoldersAndMessageServers()
        {
            string path = Write("Landscape.xml", LocalXml);
            var local = new LandscapeLocal(path);

            LandscapeServiceSapGui gui = local.GetServices<LandscapeServiceSapGui>().Single();
            // SNC_CHOICE must come back as the integer 9, while CLIENT stays the string "100".
            Assert.Equal(("DEV", "100", 9), (gui.SystemID, gui.Client, gui.SncChoice));
            Assert.Equal("s1", local.GetServices<LandscapeServiceShortcut>().Single().GUID);
            Assert.Equal("https://host/nwbc", local.GetServiceByName("Portal").Url);
            // The message server is resolved through the GUID held on the service (m1), not by its
            // name.
            Assert.Equal("ms.host", local.GetMessageServerByUuid(gui.MsgServerID).Host);
            // The out parameter is only read when an item was found; here s1 sits in node f1.
            Assert.Equal("f1", local.GetWorkspaceItemByServiceId("s1", out WorkspaceNode folder) != null ? folder.GUID : null);

            // The first entry goes into folder f1, found above. The second has ToBeSaved = false,
            // and the single "QAS" result after rereading shows it was not written.
            var added = new LandscapeServiceSapGui { Name = "QAS", SystemID = "QAS", User = "ME" };
            local.AddService(added, folder);
            var temporary = new LandscapeServiceSapGui { Name = "tmp", ToBeSaved = false };
            local.AddService(temporary);
            // Deleting g1 must also drop its workspace item i1, as the reread copy confirms.
            Assert.True(local.DeleteService(local.GetServiceById("g1")));
            local.Save();

            // A second instance over the same path sees only what Save wrote, so the checks below
            // test persistence rather than memory.
            var reread = new LandscapeLocal(path);
            Assert.Equal(new[] { "QAS" }, reread.GetServices<LandscapeServiceSapGui>().Select(s => s.Name));
            Assert.Equal("ME", ((LandscapeServiceSapGui)reread.GetServiceById(added.GUID)).User);
            Assert.Null(reread.GetWorkspaceItemByServiceId("g1", out _));
            Assert.Equal("Tools", reread.GetWorkspaceItemByServiceId(added.GUID, out WorkspaceNode node) != null ? node.Name : null);
            Assert.True(reread.Workspaces.Single().Nodes.Single().Expanded);
            Assert.Equal("3600", reread.GetMessageServerByName("DEVMS").Port);
        }

        [Fact]
        public void EntriesTheGuiToolWritesToTheFileAreTakenOver()
        {
            string path = Write("Landscape.xml", LocalXml);
            var local = new LandscapeLocal(path);
            // Adds service g2, item i3 in folder f1 and message server m2 to the file after
            // loading. The loaded instance knows nothing of them until it is asked.
            File.WriteAllText(path, LocalXml
                .Replace("<Item GUID='i2' ServiceId='s1' />", "<Item GUID='i2' ServiceId='s1' /><Item GUID='i3' ServiceId='g2' />")
                .Replace("</Services>", "<Service type='SAPGUI' GUID='g2' Name='QAS' CLIENT='200' MESSAGE_SERVER='m2' /></Services>")
                .Replace("</Messageservers>", "<Messageserver GUID='m2' Name='QASMS' /></Messageservers>"));

            // Takes g2 and item i3 over from the current file. The message servers are taken over
            // in a separate call; only after it does g2's MsgServerID resolve to m2.
            var created = (LandscapeServiceSapGui)local.GetNewServiceByIdFromXml("g2", "i3");
            local.UpdateMessageServersByNewlyCreated(created);
            Assert.Equal("Tools", local.GetWorkspaceItemByServiceId("g2", out WorkspaceNode folder) != null ? folder.Name : null);
            Assert.Equal("QASMS", local.GetMessageServerByUuid(created.MsgServerID).Name);

            // Only CLIENT changes in the file. The modify call must update the existing object in
            // place and return that same reference.
            File.WriteAllText(path, File.ReadAllText(path).Replace("CLIENT='200'", "CLIENT='300'"));
            Assert.Same(created, local.ModifyExistingServiceByIdFromXml("g2"));
            Assert.Equal("300", created.Client);
        }

        [Fact]
        public void AValueTheGuiToolClearsInTheFileIsClearedOnTheEntryAndStaysOutOfTheFile()
        {
            // The file starts with a USER value on g1 and is then rewritten without it. The modify
            // call must set User to null, and Save must not write the old value back.
            string path = Write("Landscape.xml", LocalXml.Replace("CLIENT='100'", "USER='ANNA' CLIENT='100'"));
            var local = new LandscapeLocal(path);
            var gui = (LandscapeServiceSapGui)local.GetServiceById("g1");
            File.WriteAllText(path, LocalXml.Replace("CLIENT='100'", "CLIENT='200'"));

            Assert.Same(gui, local.ModifyExistingServiceByIdFromXml("g1"));
            local.Save();

            var reread = (LandscapeServiceSapGui)new LandscapeLocal(path).GetServiceById("g1");
            Assert.Equal((null, "200", null, "200"), (gui.User, gui.Client, reread.User, reread.Client));
        }

        [Fact]
        public void ADeletedTopFolderLeavesTheSavedFileButNotItsServicesAndAnAdminOneStays()
        {
            var local = new LandscapeLocal(Write("Landscape.xml", LocalXml));
            var global = new LandscapeGlobal(Write("Global.xml", "<Landscape><Workspaces><Workspace GUID='a1' Name='Admin' /></Workspaces></Landscape>"));

            // The admin workspace cannot be removed, while the local one can. Removing a workspace
            // keeps the services it listed, so all three remain after saving.
            Assert.False(global.RemoveWorkspace(global.Workspaces.Single()));
            Assert.True(local.RemoveWorkspace(local.Workspaces.Single()));
            local.Save();

            var reread = new LandscapeLocal(local.LandscapeFilePath);
            Assert.Empty(reread.Workspaces);
            Assert.Equal(3, reread.Services.Count());
            Assert.Single(global.Workspaces);
        }

        [Fact]
        public void GlobalServicesComeFirstAndCannotBeChanged()
        {
            // A service from the global file is Final. Its USER property reports IsReadOnly, and
            // assigning User leaves the value unchanged.
            var global = new LandscapeGlobal(Write("Global.xml",
                "<Landscape><Services><Service type='SAPGUI' GUID='a1' Name='PRD' USER='ADMIN' /></Services></Landscape>"));
            var local = new LandscapeLocal(Write("Landscape.xml", LocalXml));
            // The factories return the objects built above, so reads through Landscape match the
            // files just written.
            var landscape = new Landscape(() => local, () => global);

            // The global a1 is listed before the local g1, although both are SAPGUI services.
            Assert.Equal(new[] { "a1", "g1" }, landscape.GetServices<LandscapeServiceSapGui>().Select(s => s.GUID));
            // Looking up "A1" finds GUID 'a1', so the id comparison ignores case.
            var admin = (LandscapeServiceSapGui)landscape.GetServiceById("A1");
            Assert.True(admin.Final && admin.GetPropertyById(CfgEnums.USER).IsReadOnly);
            admin.User = "OTHER";
            Assert.Equal("ADMIN", admin.User);
            // Read-only is decided per service type. It is true for SAPGUI, where the global file
            // holds an entry, and false for NWBC.
            Assert.True(landscape.AreServicesReadOnly(LandscapeServiceType.SAPGUI));
            Assert.False(landscape.AreServicesReadOnly(LandscapeServiceType.NWBC));
            Assert.False(global.DeleteService(admin));
        }

        [Fact]
        public void AnEntryAddedInAnAdminFolderIsListedInAUserFolderAndKept()
        {
            var global = new LandscapeGlobal(Write("Global.xml", "<Landscape><Workspaces><Workspace GUID='aw' Name='Admin' /></Workspaces></Landscape>"));
            string path = Write("Landscape.xml", LocalXml);
            var local = new LandscapeLocal(path);
            // Adding into the admin workspace leaves it unchanged. After saving, the item is found
            // in the local "Local" workspace and the service keeps its URL.
            var copy = new LandscapeServiceNwbc { Name = "QAS", Url = "http://127.0.0.1:8000/sap/bc/ui2/nwbc" };
            local.AddService(copy, global.Workspaces.Single());
            Assert.Empty(global.Workspaces.Single().Items);
            local.Save();

            var reread = new LandscapeLocal(path);
            Assert.Equal("Local", reread.GetWorkspaceItemByServiceId(copy.GUID, out WorkspaceNode folder) != null ? folder.Name : null);
            Assert.Equal("http://127.0.0.1:8000/sap/bc/ui2/nwbc", reread.GetServiceByName("QAS").Url);
        }

        [Fact]
        public void TheMigrationFindsTheCommonFoldersGlobalLandscapeFileAndWritesItAgain()
        {
            // The global file path must equal the common-folder path. The loaded file is saved
            // again, and a reread service from it still reports Final.
            Assert.Equal(CfgUtil.LandscapeGlobalCommonFolderPath, CfgUtil.GetLandscapeGlobalFilePath());
            string path = Write("Global.xml", "<Landscape><Services><Service type='SAPGUI' GUID='a1' Name='PRD' /></Services></Landscape>");
            new LandscapeGlobal(path).Save();
            Assert.True(new LandscapeGlobal(path).GetServiceById("a1").Final);
        }

        [Fact]
        public void TheSidePanelPageShowsAndSetsTheNameAndUrlTheSidePanelReadsAndTheFileKeeps()
        {
            // A SIDEPANEL service shows its Name and Url attributes both under the side panel
            // action property ids and under NameKey and UrlKey. Writing through one pair must show
            // through the other.
            string path = Write("Landscape.xml",
                "<Landscape><Services><Service type='SIDEPANEL' GUID='p1' Name='Wiki' Url='http://127.0.0.1/wiki' /></Services></Landscape>");
            var local = new LandscapeLocal(path);
            LandscapeServiceSidePanel panel = local.GetServices<LandscapeServiceSidePanel>().Single();
            Assert.Equal("Wiki", panel.GetPropertyById(CfgEnums.SIDEPANEL_SERVICE_ACTION_NAME).Value);
            Assert.Equal("http://127.0.0.1/wiki", panel.GetPropertyById(CfgEnums.SIDEPANEL_SERVICE_ACTION_SERVICE).Value);

            panel.GetPropertyById(CfgEnums.SIDEPANEL_SERVICE_ACTION_NAME).Value = "News";
            panel.GetPropertyById(CfgEnums.SIDEPANEL_SERVICE_ACTION_SERVICE).Value = "http://127.0.0.1/news";
            Assert.Equal(("News", "http://127.0.0.1/news"),
                (panel.GetPropertyValue(CfgEnums.NameKey), panel.GetPropertyValue(CfgEnums.UrlKey)));
            local.Save();
            var service = System.Xml.Linq.XDocument.Load(path).Root.Element("Services").Element("Service");
            // Save must write exactly these four attributes in this order, so the side panel
            // properties add no attributes of their own.
            Assert.Equal(new[] { "type", "GUID", "Name", "Url" }, service.Attributes().Select(a => a.Name.LocalName));
            Assert.Equal(("News", "http://127.0.0.1/news"), ((string)service.Attribute("Name"), (string)service.Attribute("Url")));
        }

        [Fact]
        public void AnEntryDeletedOnItsSettingsPageLeavesTheLandscapeAndTheSavedFile()
        {
            // No file exists at this path yet. LandscapeLocal starts empty, and the reread after
            // Save finds the saved entries.
            string path = Path.Combine(_dir, "Landscape.xml");
            var local = new LandscapeLocal(path);
            // The global factory returns a LandscapeGlobal built with a null path.
            var landscape = new Landscape(() => local, () => new LandscapeGlobal(null));
            var old = new LandscapeServiceSidePanel { Name = "Old" };
            landscape.AddSidePanelService(old);
            landscape.AddSearchProviderService(new LandscapeServiceSearchProvider { Name = "Mail", Url = "http://127.0.0.1/mail?q=" });
            object deleted = null;
            // The handler is kept in a variable so that the same delegate can be removed in
            // finally, because the singleton outlives this test.
            Action<ConfigurationObject> onDeleted = s => deleted = s;
            NwbcConfiguration.Instance.ServiceDeleted += onDeleted;
            try
            {
                // Deleting by service id must raise ServiceDeleted with the side panel object. The
                // search provider stays and is saved.
                Assert.True(landscape.DeleteWorkspaceItemByServiceId(old.GUID));
                Assert.Same(old, deleted);
            }
            finally
            {
                NwbcConfiguration.Instance.ServiceDeleted -= onDeleted;
            }

            landscape.Save();
            var reread = new LandscapeLocal(path);
            Assert.Empty(reread.GetServices<LandscapeServiceSidePanel>());
            Assert.Equal("http://127.0.0.1/mail?q=", reread.GetServiceByName("Mail").Url);
        }

        [Fact]
        public void AddedAndDeletedServicesAreAnnouncedByTheConfiguration()
        {
            // The file does not exist. AddService must still work and must create a workspace
            // named "Local" for the new item.
            var local = new LandscapeLocal(Path.Combine(_dir, "none.xml"));
            object added = null, deleted = null;
            Action<LandscapeService> onAdded = s => added = s;
            Action<ConfigurationObject> onDeleted = s => deleted = s;
            NwbcConfiguration.Instance.ServiceAdded += onAdded;
            NwbcConfiguration.Instance.ServiceDeleted += onDeleted;
            try
            {
                var service = new LandscapeServiceSapGui { Name = "NEW" };
                local.AddService(service);
                Assert.Same(service, added);
                Assert.Equal("Local", local.Workspaces.Single().Name);
                local.DeleteService(service);
                Assert.Same(service, deleted);
            }
            finally
            {
                NwbcConfiguration.Instance.ServiceAdded -= onAdded;
                NwbcConfiguration.Instance.ServiceDeleted -= onDeleted;
            }
        }
    }
}
