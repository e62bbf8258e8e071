using System.Collections.Generic;
using System.Linq;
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
        private class Downloader : WebUtil.IXmlDownloader
        {
            public readonly List<string> Urls = new List<string>();

            public Task<string> DownloadXml(string url)
            {
                Urls.Add(url);
                return Task.FromResult("<TAGS>" +
                    "<item><PROGRAM_NAME>ZORDER</PROGRAM_NAME><SCREEN_NUMBER>100</SCREEN_NUMBER><TAG_ID>SoldTo</TAG_ID><GUI_SCRIPT_ID>lid:/wnd[0]/usr/ctxtKUNNR</GUI_SCRIPT_ID></item>" +
                    "<item><PROGRAM_NAME>ZORDER</PROGRAM_NAME><SCREEN_NUMBER>200</SCREEN_NUMBER><TAG_ID>ShipTo</TAG_ID><GUI_SCRIPT_ID>lid:/wnd[0]/usr/ctxtKUNWE</GUI_SCRIPT_ID></item>" +
                    "</TAGS>");
            }
        }

        [Fact]
        public void TheTaggedFieldsOfAGuiScreenGoIntoTheCanvasDataContext()
        {
            var downloader = new Downloader();
            HttpRuntime.INSTANCE.XmlDownloader = downloader;
            Connection connection = NwbcConnection.Create(HttpRuntime.INSTANCE, new LandscapeServiceNwbc { Name = "TAGS", Url = "http://127.0.0.1:9/sap/bc/" });
            var context = new DataContextInternal();
            var asked = new List<string>();

            SapguiEnvironment.ExtractedFieldDataList Extract(List<SapGuiTagData> tags)
            {
                asked.AddRange(tags.Select(t => t.TagId));
                return new SapguiEnvironment.ExtractedFieldDataList { new SapguiEnvironment.ExtractedFieldData { TagId = tags[0].TagId, Value = "4711" } };
            }

            SAPGUITagService.PublishScreenFields("ZORDER", 100, connection, Extract, context);
            SAPGUITagService.PublishScreenFields("ZORDER", 200, connection, Extract, context);

            // Only the tags of the screen shown are extracted; the program's tags are downloaded once.
            Assert.Equal(new[] { "SoldTo", "ShipTo" }, asked);
            Assert.Equal("4711", context.Read(context.NamespaceAppData, "SoldTo").value);
            Assert.Single(downloader.Urls);
        }
    }
}
