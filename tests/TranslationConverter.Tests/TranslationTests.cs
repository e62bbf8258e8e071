/*
 * Checks that Translation.Get fills text placeholders, with null shown as "?". It also checks the
 * converter: mode "s" writes the language text file, a slim XML file and the NwbcTextID class, and
 * mode "d" turns the XML back into a text file that is identical line by line.
 */
using System;
using System.IO;
using dramevel.nw.nwbc.translation.api;
using Xunit;

namespace dramevel.nw.nwbc.translation.Tests
{
    public class TranslationTests
    {
        [Fact]
        public void GetFillsPlaceholdersFromTheMasterTexts()
        {
            Assert.Equal("OK", Translation.Get(NwbcTextID.SH_OK_BUTTON));
            Assert.Equal("GUI too old: 7.70, 3", Translation.Get(NwbcTextID.SH_SAPGUI_TOO_OLD, "7.70", 3));
            Assert.Equal("GUI too old: ?, 3", Translation.Get(NwbcTextID.SH_SAPGUI_TOO_OLD, null, 3));
        }

        [Fact]
        public void ConverterWritesLanguageFileSlimXmlAndIdClass()
        {
            string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            string oldDirectory = Environment.CurrentDirectory;
            Directory.CreateDirectory(folder);
            // The ID class is written to the current directory, so the test switches it to the
            // temp folder and restores it in finally.
            Environment.CurrentDirectory = folder;
            try
            {
                string target = Path.Combine(folder, "lang", "nwbcv2.txt");

                Assert.Equal(0, global::translation.Program.Main(new[] { "s", target }));

                // The OK button's text appears under its short id Sh9 in the fixed-width line
                // format.
                Assert.Contains("Sh9                              255 \"OK\"", File.ReadAllLines(target));
                Assert.Contains("grpName=\"XBUT\"", File.ReadAllText(Path.Combine(folder, "lang", "nwbcv2.xml")));
                Assert.Contains("SH_OK_BUTTON = new NwbcTextID(\"SH_OK_BUTTON\", \"Sh9\")", File.ReadAllText(Path.Combine(folder, "NwbcTextID.cs")));

                // The "*.xml" wildcard selects the XML files to convert into the out folder.
                Assert.Equal(0, global::translation.Program.Main(new[] { "d", Path.Combine(folder, "lang", "*.xml"), Path.Combine(folder, "out") }));
                Assert.Equal(File.ReadAllLines(target), File.ReadAllLines(Path.Combine(folder, "out", "nwbcv2.txt")));
            }
            finally
            {
                Environment.CurrentDirectory = oldDirectory;
                Directory.Delete(folder, true);
            }
        }
    }
}
