/*
 * Exercises the browser-side bridge between canvases, side panels and the runtime. A shared data
 * context hands each author a facade for writing, publishing and reading values, and can be saved
 * to and loaded from XML. Event APIs route raised events between a side panel and the main canvas.
 * Connections create sessions that carry their own window-external objects. A tab manager stores
 * pinned tabs in a JSON file. Each test builds its own objects; only the runtime passed to
 * connections is the shared HttpRuntime.INSTANCE.
 */
using System.Collections.Generic;
using System.IO;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.fioriruntime.core;
using dramevel.nw.nwbc.fioriruntime.session;
using dramevel.nw.nwbc.fioriruntime.windowexternal;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.httpruntime.navigation.core;
using dramevel.nw.nwbc.httpruntime.session;
using dramevel.nw.nwbc.httpruntime.windowexternal.implementation;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.api.windowexternal;
using dramevel.nw.nwbc.model.api.windowexternal.implementation;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.runtime.implementation.datacontext.core;
using dramevel.nw.nwbc.uiutil.api;
using Xunit;

namespace NwbcRuntime.Tests
{
    public class WindowExternalTests
    {
        private static Node NodeOf(string id) => new MutableNode(null, id, id, "https://host/" + id, CanvasAppType.HTML);

        [Fact]
        public void DataContextCallsBackTheSubscribersOfChangedNamespacesAsTheirAuthors()
        {
            var context = new DataContextInternal();
            var canvas = Author.ForCanvas(NodeOf("main"));
            var callbacks = new List<string>();
            // The canvas subscribes to the app-data namespace with a callback that records
            // "method@recipient", so the assertion can check both which handler ran and which
            // author it ran for.
            context.GetComFacade(canvas, (obj, method, recipient) => callbacks.Add(method + "@" + recipient)).subscribe(context.NamespaceAppData, "onData");
            // The side panel is only a writer, so its facade gets no callback.
            var plugin = context.GetComFacade(Author.ForSidepanel(NodeOf("panel")), null);

            plugin.write("order", "4711");
            // This value goes to a namespace nobody subscribed to, so publishing it must not add a
            // second callback for the canvas.
            plugin.write("other", "1", "other.namespace");
            plugin.publishChanges();
            // The second publish finds nothing new, so the test expects exactly one callback in
            // all.
            plugin.publishChanges();

            Assert.Equal(new[] { "onData@" + canvas }, callbacks);
            // A fresh facade for the canvas reads what the side panel wrote, so the values are
            // shared across authors and not kept per facade.
            Assert.Equal("4711", context.GetComFacade(canvas, null).read("order"));
        }

        [Fact]
        public void DataContextXmlSnapshotReplacesOrMerges()
        {
            var source = new DataContextInternal();
            var author = Author.ForCanvas(NodeOf("main"));
            source.GetComFacade(author, null).write("a", "1");
            string xml = source.ToXml(author);

            var replaced = new DataContextInternal();
            replaced.GetComFacade(author, null).write("b", "2");
            // With false the snapshot replaces the existing content, so "b" is gone afterwards
            // while "a" is loaded.
            replaced.FromXml(author, xml, false);
            var merged = new DataContextInternal();
            merged.GetComFacade(author, null).write("b", "2");
            // With true the snapshot is merged, so both the earlier "b" and the loaded "a" are
            // kept.
            merged.FromXml(author, xml, true);

            Assert.Equal("1", replaced.GetComFacade(author, null).read("a"));
            Assert.Null(replaced.GetComFacade(author, null).read("b"));
            Assert.Equal("2", merged.GetComFacade(author, null).read("b"));
            Assert.Equal("1", merged.GetComFacade(author, null).read("a"));
        }

        [Fact]
        public void SidePanelEventsReachTheMainCanvasButShellEventsStayInTheSidePanel()
        {
            var main = new MainEpcmApi(EpcmApi.Features.GetSet, null);
            var heard = new List<string>();
            // The main API's listener records only event names, which shows which raised events
            // crossed over from the panel.
            main.RaiseEventListener += (string ns, string name, object data, ref object result) => heard.Add(name);
            var panelCalls = new List<string>();
            // The panel's script executor records each method it is asked to call and returns
            // null.
            var panel = new SidepanelEpcmApi(EpcmApi.Features.GetSet, (obj, method, args) => { panelCalls.Add(method); return null; });
            panel.subscribeEvent("ns", "refresh", null, "onRefresh");
            // The panel subscribes before it is linked to the main API; linking afterwards still
            // keeps that subscription.
            panel.SetMainEpcm(main);

            object result = null;
            // An event raised through the panel reaches the main canvas listener, giving
            // "updated".
            panel.raiseEvent("ns", "updated", "x", null, false, ref result);
            // This call stays inside the panel: it calls the panel's own subscriber "onRefresh"
            // through the executor and never reaches the main listener.
            panel.RaiseEventInSidepanel("ns", "refresh", "id", ref result);

            Assert.Equal(new[] { "updated" }, heard);
            Assert.Equal(new[] { "onRefresh" }, panelCalls);
        }

        [Fact]
        public void ConnectionsCreateTheSessionOfTheirKindWithItsWindowExternal()
        {
            var fiori = new FioriConnection(HttpRuntime.INSTANCE, new LandscapeServiceFiori { Name = "FLP", Url = "https://host/flp" });
            var node = NodeOf("app");

            var fioriSession = fiori.CreateSession(node) as SapFioriSession;
            var httpSession = NwbcConnectionOf("ABAP").CreateSession(node) as HttpSession;
            // The executor returns the name of the method it is asked to call, so the raised
            // event's result becomes the subscribed handler name "onE".
            httpSession.SetScriptExecutor((obj, method, args) => method);
            ((EpcmApi)httpSession.WindowExternal.epcm).subscribeEvent("ns", "e", null, "onE");
            object result = null;
            httpSession.WindowExternal.epcm.raiseEvent("ns", "e", null, null, null, ref result);

            // A Fiori session's window external holds a Fiori-specific event API, reached through
            // getPrivateEpcm.
            Assert.IsType<FioriEpcmApi>(((FioriRuntimeWindowExternal)fioriSession.WindowExternal).getPrivateEpcm());
            Assert.Equal("onE", result);
        }

        /// <summary>
        /// Connections of the NWBC kind are built through the factory method and not through a
        /// constructor.
        /// </summary>
        private static Connection NwbcConnectionOf(string name) =>
            dramevel.nw.nwbc.nwbcruntime.core.NwbcConnection.Create(HttpRuntime.INSTANCE, new LandscapeServiceNwbc { Name = name, Url = "https://host/abap" });

        [Fact]
        public void PinnedTabsAreKeptForTheNextStart()
        {
            // A GUID in the file name keeps each run's file apart from other runs.
            string file = Path.Combine(Path.GetTempPath(), "PinnedTabs-" + System.Guid.NewGuid() + ".json");
            var manager = new TabManager(file);
            manager.Reload().Wait();
            // The second manager below reads this tab back from the file, so this update (second
            // argument true) must have written it there.
            manager.UpdateTab(new Tab { TabId = "t1", Title = "Orders", IsPinned = true, Type = dramevel.nw.nwbc.util.TabType.NORMAL, CanvasType = CanvasAppType.HTML }, true);

            var next = new TabManager(file);
            next.Reload().Wait();

            Assert.True(next.HasPinnedTabs());
            Assert.Equal("Orders", next.GetTab("t1").Title);
            // An id that was never stored gives null, not an exception.
            Assert.Null(next.GetTab("t2"));
            File.Delete(file);
        }
    }
}
