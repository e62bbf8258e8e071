using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Linq;
using System.Threading.Tasks;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using Xunit;

namespace NwbcModel.Tests
{
    public class ModelTests
    {
        /// <summary>The smallest connection a runtime makes: it goes online when connected.</summary>
        private class TestConnection : PrimaryConnection
        {
            public TestConnection(ILandscapeItem service) : base(null, null, service)
            {
            }

            public override Task Connect(SncSsoLogonMode sncssoMode, CanvasWindowId windowId)
            {
                SncSsoMode = sncssoMode;
                SetStatus(ConnectionState.Online);
                FireUICallBackLogonFinished(windowId, Task.FromResult(true));
                return Task.CompletedTask;
            }
        }

        [Fact]
        public async Task ConnectionTakesItsServiceDetailsAndReportsStateChangesOnce()
        {
            var service = new LandscapeServiceNwbc { Name = "Portal", Url = "https://host/nwbc", Description = "P" };
            var connection = new TestConnection(service);
            var states = new List<ConnectionState>();
            CanvasWindowId loggedOnFor = null;
            connection.StatusChanged += (c, s) => states.Add(s);
            connection.LogonFinished += (c, id, result) => loggedOnFor = id;

            Assert.Equal(("Portal", "https://host/nwbc", false), (connection.Name, connection.Url, connection.CreatedByAdmin));
            var window = new CanvasWindowId();
            await connection.Connect(window);
            connection.SetStatus(ConnectionState.Online);
            connection.Name = "Renamed";

            Assert.Equal(ConnectionState.Online, Assert.Single(states));
            Assert.Same(window, loggedOnFor);
            Assert.Equal(SncSsoLogonMode.Automatic, connection.SncSsoMode);
            Assert.Equal("Renamed", connection.Name);
            Assert.Equal(ConnectionType.Netweaver_SapGui, ConnectionType.SapGui);
        }

        [Fact]
        public void NodesAreFilteredByMenuAndMutableCopiesChangeAlone()
        {
            var root = new Node(null, "root", "0", null, CanvasAppType.None);
            var favorite = new Node(null, "fav", "1", "u1", CanvasAppType.InPlace) { Flags = FilterFlags.OnlyFavorites };
            var hidden = new Node(null, "srv", "2", "u2", CanvasAppType.InPlace) { Flags = FilterFlags.OnlyInvisibleServerNodes };
            var plain = new Node(null, "plain", "3", "u3", CanvasAppType.InPlace) { Flags = FilterFlags.ShowWorkcenters };
            root.AddChild(favorite);
            root.AddChild(hidden);
            root.AddChild(plain);

            Assert.Equal(new[] { "1", "2" }, root.FilterChildren(FilterFlags.OnlyFavorites | FilterFlags.OnlyInvisibleServerNodes).Select(n => n.Id));
            Assert.Equal(3, root.FilterChildren(FilterFlags.All).Count);
            Assert.True(favorite.IsFavorite && !plain.IsFavorite);

            var copy = new MutableNode(favorite);
            copy.Change.NavigationMode = LsapiNavMode.NewTabOrNewWindow;
            copy.Change.Url = "changed";
            Assert.Equal(favorite, copy);
            Assert.Equal(("u1", LsapiNavMode.Default), (favorite.Url, favorite.NavigationMode));
            Assert.Equal(("changed", LsapiNavMode.NewTabOrNewWindow), (copy.Url, new NavigationContext(copy).NavigationMode));
            Assert.Same(root, copy.Parent);
        }

        [Fact]
        public void TheBestIconIsTheValidOneOfTheMostPreferredKind()
        {
            var icons = new Node(null, "n", "1", null, CanvasAppType.InPlace).IconUris;
            icons.AddOrReplaceIconUri(new NodeIconUri("default.png", NodeIconType.DefaultIconUri));
            icons.AddOrReplaceIconUri(new NodeIconUri("http://h/app.png", NodeIconType.APPLICATION));
            Assert.Equal("app.png", icons.BestValidIconUri.IconName);
            Assert.True(icons.ContainsIconUrisThisUrl(NodeIconType.APPLICATION, "http://h/app.png"));

            icons.InvalidateIconUri(NodeIconType.APPLICATION);
            Assert.Equal("default.png", icons.BestValidIconUrl);
        }

        [Fact]
        public void PostbodyIsReadBackAsDecodedQuery()
        {
            var body = new Postbody("");
            Assert.False(body.IsSet());
            body.Append("a=1+2&b=%C3%A4");
            Assert.Equal("a=1 2&b=ä", body.AsStringQuery);
            Assert.Equal("a=1+2&b=%C3%A4", body.ToString());
        }
    
        [Fact]
        public void UrlParametersAreReplacedOrAppendedBeforeTheFragment()
        {
            string url = "https://h/ui?sap-theme=old&x=1#Shell-home";
            BaseUrlUtil.AddOrReplaceUrlParameter(ref url, "sap-theme", "new");
            BaseUrlUtil.AddOrReplaceUrlParameter(ref url, "sap-rtl", "X");
            Assert.Equal("https://h/ui?sap-theme=new&x=1&sap-rtl=X#Shell-home", url);

            string plain = "https://h/ui";
            BaseUrlUtil.AddOrReplaceUrlParameter(ref plain, "a", "b");
            Assert.Equal("https://h/ui?a=b", plain);
        }
    
        [Fact]
        public async Task ErrorAnswersAreReturnedWithTheirBodyAndContextGoesAlong()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            WebRequest.DefaultWebProxy = null;
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            try
            {
                Task serve = Task.Run(async () =>
                {
                    HttpListenerContext context = await listener.GetContextAsync();
                    byte[] body = Encoding.UTF8.GetBytes("missing " + context.Request.Url.Query);
                    context.Response.StatusCode = 404;
                    context.Response.OutputStream.Write(body, 0, body.Length);
                    context.Response.Close();
                });
                var connection = new TestConnection(new LandscapeServiceNwbc()) { Client = "100" };

                using (WebUtil.ResponseData response = await WebUtil.SendHttpRequestAsync("http://127.0.0.1:" + port + "/x", connection,
                           setContextInformation: true))
                {
                    Assert.False(response.IsSuccessful);
                    Assert.Equal("missing ?sap-client=100", response.ContentString);
                }

                await serve;
            }
            finally
            {
                listener.Close();
            }
        }
    }
}
