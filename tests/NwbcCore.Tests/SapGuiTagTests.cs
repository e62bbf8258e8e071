/*
 * Checks SAPGUITagService.PublishScreenFields. It gets a program's tag list through the downloader
 * on HttpRuntime.INSTANCE and passes only the shown screen's tags to an extraction callback. The
 * extracted values then go into a DataContextInternal. Each test installs its own fake downloader
 * on that shared singleton and uses its own service and program names. The tests cover downloading
 * once per program, two first requests for the same program running at the same time, and the
 * IS_SAP_TAG flag.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.core.implementation.tag;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.nwbcruntime.core;
using dramevel.nw.nwbc.runtime.implementation.datacontext.core;
using dramevel.nw.nwbc.sapgui_com.api;
using Xunit;

namespace NwbcCore.Tests
{
    public class SapGuiTagTests
    {
        /// <summary>
        /// Records every URL it is asked for and returns either the given XML or a default list
        /// with one ZORDER tag for screen 100 and one for screen 200.
        /// </summary>
        private class Downloader : WebUtil.IXmlDownloader
        {
            public readonly List<string> Urls = new List<string>();
            private readonly string _xml;

            public Downloader(string xml = null)
            {
                _xml = xml;
            }

            public Task<string> DownloadXml(string url)
            {
                Urls.Add(url);
                return Task.FromResult(_xml ?? "<TAGS>" +
                    "<item><PROGRAM_NAME>ZORDER</PROGRAM_NAME><SCREEN_NUMBER>100</SCREEN_NUMBER><TAG_ID>SoldTo</TAG_ID><GUI_SCRIPT_ID>lid:/wnd[0]/usr/ctxtKUNNR</GUI_SCRIPT_ID></item>" +
                    "<item><PROGRAM_NAME>ZORDER</PROGRAM_NAME><SCREEN_NUMBER>200</SCREEN_NUMBER><TAG_ID>ShipTo</TAG_ID><GUI_SCRIPT_ID>lid:/wnd[0]/usr/ctxtKUNWE</GUI_SCRIPT_ID></item>" +
                    "</TAGS>");
            }
        }

        [Fact]
        public void TheTaggedFieldsOfAGuiScreenGoIntoTheCanvasDataContext()
        {
            var downloader = new Downloader();
            // The runtime is a process-wide singleton, so this downloader serves every later
            // request until another test replaces it.
            HttpRuntime.INSTANCE.XmlDownloader = downloader;
            Connection connection = NwbcConnection.Create(HttpRuntime.INSTANCE, new LandscapeServiceNwbc { Name = "TAGS", Url = "http://127.0.0.1:9/sap/bc/" });
            var context = new DataContextInternal();
            var asked = new List<string>();

            // Records the tag ids passed in and returns the value "4711" for the first of them
            // only.
            SapguiEnvironment.ExtractedFieldDataList Extract(List<SapGuiTagData> tags)
            {
                asked.AddRange(tags.Select(t => t.TagId));
                return new SapguiEnvironment.ExtractedFieldDataList { new SapguiEnvironment.ExtractedFieldData { TagId = tags[0].TagId, Value = "4711" } };
            }

            SAPGUITagService.PublishScreenFields("ZORDER", 100, connection, Extract, context);
            SAPGUITagService.PublishScreenFields("ZORDER", 200, connection, Extract, context);

            // Only the tags of the screen shown are extracted; the program's tags are downloaded once.
            Assert.Equal(new[] { "SoldTo", "ShipTo" }, asked);
            // The extracted value lands in the app data namespace under its tag id.
            Assert.Equal("4711", context.Read(context.NamespaceAppData, "SoldTo").value);
            Assert.Single(downloader.Urls);
        }

        private class TwoCallDownloader : WebUtil.IXmlDownloader
        {
            /// <summary>
            /// With two participants, each download blocks until the other arrives, so both callers
            /// must have missed the cache. The 5000 ms timeout lets a lone call continue instead of
            /// hanging.
            /// </summary>
            private readonly Barrier _bothAsking = new Barrier(2);

            public Task<string> DownloadXml(string url)
            {
                // Both requests have looked into the cache before either answer is stored.
                _bothAsking.SignalAndWait(5000);
                return Task.FromResult("<TAGS>" +
                    "<item><PROGRAM_NAME>ZPARALLEL</PROGRAM_NAME><SCREEN_NUMBER>100</SCREEN_NUMBER><TAG_ID>A</TAG_ID><GUI_SCRIPT_ID>lid:/wnd[0]/usr/txtA</GUI_SCRIPT_ID></item>" +
                    "<item><PROGRAM_NAME>ZPARALLEL</PROGRAM_NAME><SCREEN_NUMBER>200</SCREEN_NUMBER><TAG_ID>B</TAG_ID><GUI_SCRIPT_ID>lid:/wnd[0]/usr/txtB</GUI_SCRIPT_ID></item>" +
                    "</TAGS>");
            }
        }

        [Fact]
        public void TwoScreensOfANewProgramAskedAtOnceBothGetTheirTags()
        {
            HttpRuntime.INSTANCE.XmlDownloader = new TwoCallDownloader();
            Connection connection = NwbcConnection.Create(HttpRuntime.INSTANCE, new LandscapeServiceNwbc { Name = "TAGS2", Url = "http://127.0.0.1:9/sap/bc/" });
            var asked = new string[2];

            // Screens 100 and 200 come from 100 * (i + 1). LongRunning gives each task its own
            // thread, so both can wait at the barrier together. Each task writes only its own slot
            // in asked.
            Task Publish(int i) => Task.Factory.StartNew(() => SAPGUITagService.PublishScreenFields("ZPARALLEL", 100 * (i + 1), connection, tags =>
            {
                asked[i] = tags.Single().TagId;
                return new SapguiEnvironment.ExtractedFieldDataList();
            }, new DataContextInternal()), TaskCreationOptions.LongRunning);

            Task.WaitAll(Publish(0), Publish(1));

            // Each screen must get its own tag even though the two downloads raced, so neither
            // stored result may hide the other.
            Assert.Equal(new[] { "A", "B" }, asked);
        }

        [Fact]
        public void ATagTheBackEndMarksAsItsOwnIsNoCustomerTag()
        {
            // IS_SAP_TAG "X" marks a back-end tag and an empty value marks a customer tag. The
            // tags keep the order of the file.
            HttpRuntime.INSTANCE.XmlDownloader = new Downloader("<TAGS>" +
                "<item><PROGRAM_NAME>ZKINDS</PROGRAM_NAME><SCREEN_NUMBER>100</SCREEN_NUMBER><TAG_ID>Own</TAG_ID><GUI_SCRIPT_ID>lid:/wnd[0]/usr/txtA</GUI_SCRIPT_ID><IS_SAP_TAG>X</IS_SAP_TAG></item>" +
                "<item><PROGRAM_NAME>ZKINDS</PROGRAM_NAME><SCREEN_NUMBER>100</SCREEN_NUMBER><TAG_ID>Customer</TAG_ID><GUI_SCRIPT_ID>lid:/wnd[0]/usr/txtB</GUI_SCRIPT_ID><IS_SAP_TAG></IS_SAP_TAG></item>" +
                "</TAGS>");
            Connection connection = NwbcConnection.Create(HttpRuntime.INSTANCE, new LandscapeServiceNwbc { Name = "TAGS3", Url = "http://127.0.0.1:9/sap/bc/" });
            List<SapGuiTagData> asked = null;

            SAPGUITagService.PublishScreenFields("ZKINDS", 100, connection, tags =>
            {
                asked = tags;
                return new SapguiEnvironment.ExtractedFieldDataList();
            }, new DataContextInternal());

            Assert.Equal(new[] { "Own", "Customer" }, asked.Select(t => t.TagId));
            Assert.Equal(new[] { false, true }, asked.Select(t => t.CustomerTag));
        }
    }
}
