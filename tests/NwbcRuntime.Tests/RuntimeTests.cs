using System;
using System.IO;
using System.Linq;
using dramevel.nw.nwbc.httpruntime.login.api;
using dramevel.nw.nwbc.httpruntime.services;
using dramevel.nw.nwbc.httpruntime.login.data;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.nwbcruntime.core;
using dramevel.nw.nwbc.runtime.implementation;
using Xunit;

namespace NwbcRuntime.Tests
{
    public class RuntimeTests : IClassFixture<RuntimeFixture>
    {
        private readonly RuntimeFixture _fixture;

        public RuntimeTests(RuntimeFixture fixture) => _fixture = fixture;

        [Fact]
        public void ActivatesAConnectionOfTheLandscapeAgainstTheServer()
        {
            var shell = new TestShell();
            var runtime = new FederatedRuntime(shell);
            int requests = _fixture.Requests;

            Connection connection = runtime.ActivateConnection("g-dev", null);

            Assert.Equal("DEV", connection.Name);
            Assert.True(_fixture.Requests > requests);
            Assert.Equal(ConnectionState.Online, connection.Status.State);
            Assert.Same(connection, runtime.ActivePrimaryConnection);
            Assert.True(runtime.IsLoggedIn(null));
            Assert.Equal("DEV", shell.StartupFinishedFor);
            Assert.Equal(1, shell.ShellWindowsCreated);
            Assert.Equal("DEV", runtime.RecentSystemsManager.GetRecentSystems(5).First().ServiceName);
            Assert.Same(connection, runtime.LastUsedConnection);

            // What the logon found out goes to the connection and, as login data, to the desktop agent.
            var loginData = Assert.IsType<LoginData>(shell.LoginDataSent);
            Assert.Equal(("TESTER", "100", _fixture.ServerUrl), (loginData.LoginUser, loginData.Client, loginData.ConnectionUrl));
            Assert.Equal(("TESTER", "100"), (connection.CurrentUser, connection.Client));
        }

        [Theory]
        [InlineData("g-off", LogonState.ConnectionUnreachable, true)]
        [InlineData("g-broken", LogonState.ConnectionUnreachable, true)]
        [InlineData("g-dev", LogonState.Cancelled, false)]
        public void AnUnsuccessfulLogonThrowsWithItsState(string serviceGuid, LogonState state, bool userLogsOn)
        {
            var runtime = new FederatedRuntime(new TestShell { UserLogsOn = userLogsOn });
            runtime.FindConnectionById(serviceGuid).SetStatus(ConnectionState.DISCONNECTED);

            var e = Assert.Throws<LogonUnsuccessfulException>(() => runtime.ActivateConnection(serviceGuid, null));

            Assert.Equal(state, e.State);
            Assert.Equal(serviceGuid, e.Connection.LandscapeService.GUID);
            Assert.Equal(ConnectionState.DISCONNECTED, e.Connection.Status.State);
            Assert.Null(runtime.ActivePrimaryConnection);
        }

        [Fact]
        public void FindsConnectionsByNameIdAndServer()
        {
            var runtime = new FederatedRuntime(new TestShell());

            Assert.Equal(new[] { "DEV", "BROKEN", "OFF" }, runtime.Connections.Select(c => c.Name));
            Assert.Equal("DEV", runtime.FindConnectionById("G-DEV").Name);
            Assert.Equal("g-dev", runtime.FindConnection("DEV").LandscapeService.GUID);
            Assert.Null(runtime.FindConnection(null));

            // The first connection on the same scheme, host and port; another port or scheme is another server.
            Uri server = new Uri(_fixture.ServerUrl);
            Assert.Equal("DEV", runtime.FindConnectionByUrl("http://127.0.0.1:" + server.Port + "/other/path?x=1").Name);
            Assert.Null(runtime.FindConnectionByUrl("https://127.0.0.1:" + server.Port + "/"));
            Assert.Null(runtime.FindConnectionByUrl("http://127.0.0.2:" + server.Port + "/"));

            // A start URL of an unknown server makes a temporary connection that is found afterwards.
            Connection temporary = runtime.GetOrCreateConnectionForStartup("http://127.0.0.1:9/x/", null);
            Assert.True(temporary.IsTemporaryConnection);
            Assert.IsType<NwbcConnection>(temporary);
            Assert.Same(temporary, runtime.GetOrCreateConnectionForStartup("http://127.0.0.1:9/y", null));
        }
    
        [Fact]
        public void ASearchProviderAPageAnnouncesIsReadFromItsDescription()
        {
            var runtime = new FederatedRuntime(new TestShell());
            string url = new Uri(new Uri(_fixture.ServerUrl), "/opensearch.xml").ToString();
            OpenSearchProvider provider = DynamicOpenSearchProvider.GetOrCreateOpenSearchProvider(url, null, "n1");
            Assert.Same(provider, DynamicOpenSearchProvider.GetOrCreateOpenSearchProvider(url, null, "n2"));

            runtime.ResolveDynamicOpenSearchServicesInBackground(provider).Wait();

            Assert.Equal("Orders", provider.DisplayName);
            Assert.Equal("http://127.0.0.1/find?q=a%20b&p=", provider.CreateSearchUrl("a b"));
            runtime.ResetSearchProviders();
            Assert.Empty(DynamicOpenSearchProvider.GetProviders());
        }
    }
}
