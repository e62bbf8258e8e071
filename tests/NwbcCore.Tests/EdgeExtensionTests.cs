/*
 * Checks how BrowserFactory reads an unpacked extension's manifest.json and how it compares
 * version strings. The test expects the id to be taken from the folder above the version folder,
 * the icon to be the 128 entry, and the action and options pages to be read. A file that is not
 * JSON must give null rather than an exception.
 */
using System;
using System.IO;
using dramevel.nw.nwbc.core.implementation.canvas.browser;
using Xunit;

namespace NwbcCore.Tests
{
    public class EdgeExtensionTests : IDisposable
    {
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "nwbc-ext-" + Guid.NewGuid().ToString("N"));

        public EdgeExtensionTests()
        {
            Directory.CreateDirectory(_folder);
        }

        public void Dispose()
        {
            Directory.Delete(_folder, true);
        }

        [Fact]
        public void ReadsAnUnpackedExtensionFromItsManifest()
        {
            // The id/version_n layout is what the Id check relies on: "abcdef" is the parent of
            // the version folder.
            string versionFolder = Path.Combine(_folder, "abcdef", "1.2.0_0");
            Directory.CreateDirectory(versionFolder);
            string manifest = Path.Combine(versionFolder, "manifest.json");
            File.WriteAllText(manifest, "{\"name\":\"Notes\",\"version\":\"1.2.0\",\"description\":\"Takes notes\"," +
                "\"icons\":{\"16\":\"i16.png\",\"128\":\"i128.png\",\"48\":\"i48.png\"}," +
                "\"options_ui\":{\"page\":\"options.html\"},\"action\":{\"default_popup\":\"popup.html\"}}");

            var extension = BrowserFactory.ReadManifest(manifest);

            Assert.Equal("abcdef", extension.Id);
            Assert.Equal("Notes", extension.Name);
            Assert.Equal("1.2.0", extension.Version);
            // IconPath must be the 128 icon joined to the manifest's folder, although "128" is
            // neither the first nor the last icon key.
            Assert.Equal(Path.Combine(versionFolder, "i128.png"), extension.IconPath);
            Assert.Equal("options.html", extension.OptionsPage);
            Assert.Equal("popup.html", extension.PopupPage);
            // HasAction follows from the "action" object. Installed stays false for a manifest
            // read from this folder.
            Assert.True(extension.HasAction);
            Assert.False(extension.Installed);
        }

        [Fact]
        public void AnUnreadableManifestGivesNoExtension()
        {
            string manifest = Path.Combine(_folder, "manifest.json");
            File.WriteAllText(manifest, "{ not json");

            Assert.Null(BrowserFactory.ReadManifest(manifest));
        }

        [Theory]
        [InlineData("1.10", "1.9", 1)]
        [InlineData("2.0", "2", 0)]
        [InlineData("1.2.3", "1.2.4", -1)]
        public void VersionsCompareByNumberPerPart(string left, string right, int expected)
        {
            Assert.Equal(expected, Math.Sign(BrowserFactory.CompareVersions(left, right)));
        }
    }
}
