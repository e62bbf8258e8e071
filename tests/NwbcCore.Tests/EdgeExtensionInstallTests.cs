/*
 * Runs one install, list and uninstall cycle of BrowserFactory against a throwaway home folder.
 * The XDG config and data variables are pointed at subfolders of that folder. The field
 * initializers capture the previous values before the constructor body runs. Dispose restores
 * those values and deletes the folder.
 */
using System;
using System.IO;
using System.Linq;
using dramevel.nw.nwbc.core.implementation.canvas.browser;
using Xunit;

namespace NwbcCore.Tests
{
    public class EdgeExtensionInstallTests : IDisposable
    {
        private readonly string _home = Path.Combine(Path.GetTempPath(), "nwbc-home-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Either variable may be null. Passing null to SetEnvironmentVariable in Dispose removes
        /// the variable again.
        /// </summary>
        private readonly string _config = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME");
        private readonly string _data = Environment.GetEnvironmentVariable("XDG_DATA_HOME");

        public EdgeExtensionInstallTests()
        {
            // Under Mono the user's application data folders are these variables.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(_home, "config"));
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(_home, "data"));
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _config);
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", _data);
            Directory.Delete(_home, true);
        }

        [Fact]
        public void AnExtensionOfTheProfileIsInstalledListedAndUninstalled()
        {
            // Sets up an importable extension under ImportFolder: id folder abcdef, version folder
            // 1.0_0 and a minimal manifest.
            string version = Path.Combine(BrowserFactory.ImportFolder, "abcdef", "1.0_0");
            Directory.CreateDirectory(version);
            File.WriteAllText(Path.Combine(version, "manifest.json"), "{\"name\":\"Notes\",\"version\":\"1.0\"}");
            BrowserFactory factory = BrowserFactory.Instance;

            // After installing, the extension lives under InstalledExtensionsFolder and is no
            // longer offered for import.
            factory.InstallEdgeExtension(factory.GetImportableEdgeExtensions().Single());

            var installed = factory.GetInstalledEdgeExtensions().Single();
            Assert.Equal("Notes", installed.Name);
            Assert.True(File.Exists(Path.Combine(installed.Path, "manifest.json")));
            Assert.StartsWith(BrowserFactory.InstalledExtensionsFolder, installed.Path);
            Assert.Empty(factory.GetImportableEdgeExtensions());

            // Uninstalling must delete the installed folder itself, checked through the path
            // recorded before.
            factory.UnInstallEdgeExtension(installed);

            Assert.Empty(factory.GetInstalledEdgeExtensions());
            Assert.False(Directory.Exists(installed.Path));
        }
    }
}
