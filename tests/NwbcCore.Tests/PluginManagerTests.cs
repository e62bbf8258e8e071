/*
 * Checks PluginManager loading extension instances from the DLL files of a folder. The test copies
 * its own assembly in as a plugin next to a text file named like a DLL. A folder that does not
 * exist must give an empty result, not an error.
 */
using System;
using System.IO;
using System.Linq;
using dramevel.nw.nwbc.extension_api.datacontext;
using dramevel.nw.nwbc.extension_api.plugins;
using Xunit;

namespace NwbcCore.Tests
{
    /// <summary>
    /// A public extension type in this test assembly. Copying the assembly into the plugin folder
    /// makes the type findable.
    /// </summary>
    public class TestDataContextUser : DataContextUser
    {
    }

    public class PluginManagerTests : IDisposable
    {
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "nwbc-plugins-" + Guid.NewGuid().ToString("N"));

        public PluginManagerTests()
        {
            Directory.CreateDirectory(_folder);
        }

        public void Dispose()
        {
            Directory.Delete(_folder, true);
        }

        [Fact]
        public void FindsTheExtensionsOfThePluginFolderOnceAndSkipsFilesThatAreNoAssembly()
        {
            File.Copy(typeof(TestDataContextUser).Assembly.Location, Path.Combine(_folder, "TestPlugin.dll"));
            // Broken.dll is plain text and must be skipped without stopping the scan.
            File.WriteAllText(Path.Combine(_folder, "Broken.dll"), "no assembly");
            var manager = new PluginManager(_folder);

            var users = manager.GetExtensions<DataContextUser>(null).ToList();

            Assert.Single(users);
            // The types are compared by FullName, because a Type comparison would fail if the
            // copied file is loaded as its own assembly.
            Assert.Equal(typeof(TestDataContextUser).FullName, users[0].GetType().FullName);
            // A second call returns the same instance, so extensions are created once. The
            // "OtherPlugin" filter finds nothing in TestPlugin.dll.
            Assert.Same(users[0], manager.GetExtensions<DataContextUser>(null).Single());
            Assert.Empty(manager.GetExtensions<DataContextUser>("OtherPlugin"));
        }

        [Fact]
        public void NoPluginFolderGivesNoExtensions()
        {
            var manager = new PluginManager(Path.Combine(_folder, "missing"));

            Assert.Empty(manager.GetExtensions<DataContextUser>(null));
        }
    }
}
