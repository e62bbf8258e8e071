/*
 * Tests the settings singleton, which keeps values per scope in a cache and writes each scope to a
 * file. Every test uses a fresh scope built from a GUID so files never collide. Store writes into
 * the cache, Persist writes the scope to its file, DeleteSettingsInCache drops the cached copy so
 * the next Fetch reads the file again, and DeleteSettings removes the scope. Settings.Instance and
 * Settings.INSTANCE both appear and are used on scopes in the same way.
 */
using System;
using System.IO;
using dramevel.nw.nwbc.util;
using Xunit;

namespace dramevel.nw.nwbc.settings.Tests
{
    public class SettingsTests
    {
        private static string NewScope()
        {
            // Gives "test" followed by 32 hex digits, since the "N" format omits hyphens.
            return "test" + Guid.NewGuid().ToString("N");
        }

        [Fact]
        public void StoredSettingIsPersistedAndFetchedBackFromTheFile()
        {
            string scope = NewScope();
            var settings = Settings.Instance;
            try
            {
                // The key holds angle brackets and the value holds an ampersand and quotes; all
                // must come back unchanged from the file.
                settings.Store("Window<1>", "a&b \"c\"", scope);
                settings.Store("Count", "42", scope);
                settings.Persist(scope);
                // With the cache dropped, the fetches below read the file instead of memory.
                settings.DeleteSettingsInCache(scope);

                Assert.NotNull(settings.GetLastWriteTime(scope));
                Assert.Equal("a&b \"c\"", settings.Fetch("Window<1>", "none", scope));
                // FetchInteger parses the stored "42" into the integer 42.
                Assert.Equal(42, settings.FetchInteger("Count", 0, scope));
                Assert.Equal("none", settings.Fetch("Missing", "none", scope));
            }
            finally
            {
                settings.DeleteSettings(scope);
            }
        }

        [Fact]
        public void StoreIntoAScopeNotYetReadKeepsTheKeysOfItsFile()
        {
            string scope = NewScope();
            var settings = Settings.Instance;
            try
            {
                settings.Store("First", "1", scope);
                settings.Persist(scope);
                settings.DeleteSettingsInCache(scope);

                // The scope is not cached when "Second" is stored, yet "First" from the file must
                // survive the next Persist.
                settings.Store("Second", "2", scope);
                settings.Persist(scope);
                settings.DeleteSettingsInCache(scope);

                Assert.Equal("1", settings.Fetch("First", "none", scope));
                Assert.Equal("2", settings.Fetch("Second", "none", scope));
            }
            finally
            {
                settings.DeleteSettings(scope);
            }
        }

        [Fact]
        public void DeletedSettingsOfAScopeWithSpacesAreGone()
        {
            // The scope contains a space and a slash, and deleting it must still work.
            string scope = NewScope() + " DEV/100";
            var settings = Settings.Instance;
            settings.Store("Key", "value", scope);
            settings.Persist(scope);

            // DeleteSettings returns true when the scope's settings were removed.
            Assert.True(settings.DeleteSettings(scope));

            // After deletion, fetching the key gives the default.
            Assert.Equal("none", settings.Fetch("Key", "none", scope));
        }

        [Fact]
        public void FileWithOlderMd5KeysIsStillRead()
        {
            string scope = NewScope();
            string folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SAP\\NWBC");
            Directory.CreateDirectory(folder);
            // Each entry is an element named "_" plus the key's MD5 hash (via the Md5 extension),
            // with the key in its name attribute and the value in its value attribute.
            File.WriteAllText(Path.Combine(folder, scope + "NwbcSettings.dll.settings"),
                "<configuration><_" + "OldKey".Md5() + " value=\"old\" name=\"OldKey\" /></configuration>");
            try
            {
                // The scope is not in the cache, so Fetch reads the hand-written file and finds
                // the entry under "OldKey".
                Assert.Equal("old", Settings.INSTANCE.Fetch("OldKey", "none", scope));
            }
            finally
            {
                Settings.INSTANCE.DeleteSettings(scope);
            }
        }
    }
}
