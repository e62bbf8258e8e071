using System.Collections.Generic;
using System.Linq;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.api.runtime.search;
using dramevel.nw.nwbc.model.api.windowexternal;
using dramevel.nw.nwbc.model.api.windowexternal.implementation;
using Xunit;

namespace NwbcModel.Tests
{
    public class WindowExternalTests
    {
        [Fact]
        public void MainEpcmTellsTheShellAndCallsTheSubscribersOfTheEvent()
        {
            var calls = new List<string>();
            var epcm = new MainEpcmApi(EpcmApi.Features.GetSet, (obj, method, args) => { calls.Add(method); return "answer"; });
            var heard = new List<string>();
            epcm.RaiseEventListener += (string ns, string name, object data, ref object result) => heard.Add(ns + "/" + name + "=" + data);
            epcm.subscribeEvent("ns", "changed", null, "onChanged");
            epcm.subscribeEvent("ns", "other", null, "onOther");

            object returned = null;
            Assert.True(epcm.raiseEvent("ns", "changed", "x", null, null, ref returned));
            Assert.False(epcm.raiseEvent("ns", "unknown", "y", null, false, ref returned));

            Assert.Equal(new[] { "onChanged" }, calls);
            Assert.Equal("answer", returned);
            Assert.Equal(new[] { "ns/changed=x", "ns/unknown=y" }, heard);
        }

        [Fact]
        public void AuthorsAreEqualForTheSameKindAndNode()
        {
            var node = new MutableNode(null, "Orders", "n1", "https://host/orders", CanvasAppType.HTML);
            var other = new MutableNode(null, "Users", "n2", "https://host/users", CanvasAppType.HTML);

            Assert.True(Author.ForCanvas(node) == Author.ForCanvas(node));
            Assert.True(Author.ForCanvas(node) != Author.ForSidepanel(node));
            Assert.True(Author.ForCanvas(node) != Author.ForCanvas(other));
        }

        [Fact]
        public void SearchHitHighlightsEveryOccurrenceOfTheQuery()
        {
            var node = new MutableNode(null, "Order list of orders", "n1", "https://host/o", CanvasAppType.HTML);

            Match match = Match.Find(node, "ORDER", 1);

            Assert.Equal(new[] { "[Order]", " list of ", "[order]", "s" }, match.Select(t => t.ToString()));
            Assert.Null(Match.Find(node, "user", 1));
        }

        [Fact]
        public void SearchFindsNodesBelowTheRootsOnceAndSkipsFolders()
        {
            var root = new Node(null, "Menu", "root", null, CanvasAppType.None);
            var folder = new MutableNode(null, "Orders", "f", null, CanvasAppType.None);
            var create = new MutableNode(null, "Create order", "c", "https://host/c", CanvasAppType.HTML);
            root.AddChild(folder);
            folder.AddChild(create);
            root.AddChild(new MutableNode(null, "Users", "u", "https://host/u", CanvasAppType.HTML));

            List<Match> hits = Match.FindAll(new Node[] { root, new MutableNode(create) }, "order", 2);

            Assert.Same(create, Assert.Single(hits).NavigationNodeOrLink);
            Assert.Equal(2, hits[0]._priority);
        }
    }
}
