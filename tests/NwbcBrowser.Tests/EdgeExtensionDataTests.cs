/*
 * Checks that InstalledEdgeExtensionData.ComputeHash over an extension folder gives a 64-character
 * string that stays the same across calls and changes when a file in a subfolder changes. Each run
 * uses a fresh temporary folder.
 */
using System.IO;
using dramevel.nw.nwbc.browser;
using Xunit;

namespace NwbcBrowser.Tests
{
    public class EdgeExtensionDataTests
    {
        [Fact]
        public void TheHashOfAnInstalledExtensionFollowsItsFiles()
        {
            string folder = Path.Combine(Path.GetTempPath(), "ext-" + System.Guid.NewGuid());
            Directory.CreateDirectory(Path.Combine(folder, "js"));
            File.WriteAllText(Path.Combine(folder, "manifest.json"), "{\"name\":\"x\"}");
            File.WriteAllText(Path.Combine(folder, "js", "a.js"), "var a;");
            var extension = new InstalledEdgeExtensionData { Name = "x", Path = folder };

            string hash = extension.ComputeHash();
            Assert.Equal(64, hash.Length);
            Assert.Equal(hash, extension.ComputeHash());

            // Only the text of js/a.js changes, at the same length, so the new hash shows that
            // nested file contents are read.
            File.WriteAllText(Path.Combine(folder, "js", "a.js"), "var b;");
            Assert.NotEqual(hash, extension.ComputeHash());
            Directory.Delete(folder, true);
        }
    }
}
