/*
 * Checks rules of the runtime that need no shared fixture: how a link resolves to a navigation
 * node, how URL parameters are stripped, and which logon query arguments and form fields each
 * back-end kind uses. It also checks the message exchange between the agent client and a process
 * agent over a named pipe. In that test the local Agent class plays the process agent. It creates
 * the server end under the name the client looks for and accepts on a second thread. It then reads
 * the client's parameter messages, sends a command, and reads back the client's answer.
 */
using System;
using System.Diagnostics;
using System.Text;
using System.Threading;
using dramevel.nw.nwbc.httpruntime.login.backend;
using dramevel.nw.nwbc.httpruntime.navigation.core;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.nwbcruntime.util;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.processagent.contract;
using dramevel.nw.nwbc.processagent.utils;
using dramevel.nw.nwbc.remoting.implementation;
using dramevel.nw.nwbc.runtime.implementation;
using Xunit;
using ConnectionType = dramevel.nw.nwbc.model.api.runtime.ConnectionType;

namespace NwbcRuntime.Tests
{
    public class RulesTests
    {
        [Theory]
        [InlineData("sap-nwbc://http://127.0.0.1:8000/sap/bc/ui2/nwbc/~canvas;window=app/transaction/SU01", "TR:SU01", "http://127.0.0.1:8000/sap/bc/ui2/nwbc", LsapiNavMode.NewWindow)]
        [InlineData("sap-nwbc://http://127.0.0.1:8000/sap/bc/ui2/nwbc/~canvas;window=main/url/sap/public/info", "SYNTH:sap/public/info", "http://127.0.0.1:8000/sap/public/info", LsapiNavMode.Standard)]
        public void ALinkResolvesToANodeOnItsServer(string link, string id, string url, LsapiNavMode mode)
        {
            // There is no shell here, so in this test resolution depends only on the parsed link.
            var runtime = new FederatedRuntime(null);

            Node node = runtime.ResolveNavigationUrl(null, new SapNwbcUrl(link));

            // The first link has a window=app segment and a transaction path, which gives a
            // TR:SU01 node on the server's nwbc base URL in a new window. The second has
            // window=main and a url path, which gives a synthetic node whose URL swaps the canvas
            // path for sap/public/info, in standard mode.
            Assert.Equal((id, url, mode), (node.Id, node.Url, node.NavigationMode));
            // Only ids with the TR: prefix must come back as transaction nodes.
            Assert.Equal(id.StartsWith("TR:"), node is AbapTransactionNode);
        }

        [Fact]
        public void UrlParametersAreRemovedByName()
        {
            string url = "http://h/p?sap-theme=x&a=1&SAP-CONTEXTID=2#frag";
            // Removing by name drops only that parameter and its separator, and leaves the
            // fragment in place.
            UrlTools.RemoveURLParamater(ref url, "sap-theme");
            Assert.Equal("http://h/p?a=1&SAP-CONTEXTID=2#frag", url);
            // SAP-CONTEXTID is written in capitals yet is still removed as a dynamic parameter.
            UrlTools.RemoveDynamicParams(ref url);
            Assert.Equal("http://h/p?a=1#frag", url);
            // Removing the last remaining parameter also drops the '?', while the fragment stays.
            UrlTools.RemoveURLParamater(ref url, "a");
            Assert.Equal("http://h/p#frag", url);
        }

        [Fact]
        public void TheLogonOfABackEndTakesItsOwnParameters()
        {
            BackendSpecifics abap = BackendSpecifics.Get(ConnectionType.HTTP);
            // For the HTTP back end each argument starts with '&', the user is URL-encoded so the
            // space becomes %20, and a null language adds nothing.
            Assert.Equal("&sap-user=A%20B&sap-client=100", abap.UrlQueryArguments.User("A B") + abap.UrlQueryArguments.Client("100") + abap.UrlQueryArguments.Language(null));
            // A portal back end adds no client argument, and ConnectionType.None has no specifics
            // at all.
            Assert.Equal("", BackendSpecifics.Get(ConnectionType.CONNECTION_TYPE_PORTAL).UrlQueryArguments.Client("100"));
            Assert.Null(BackendSpecifics.Get(ConnectionType.None));

            bool found = false;
            // A field written as SAP-CLIENT in capitals still matches the client field, and found
            // reports the match.
            Assert.Equal("200", abap.GetFormField(new[] { "sap-user=U", "SAP-CLIENT=200" }, abap.ClientField, ref found));
            Assert.True(found);
            found = false;
            // A missing field gives null and leaves found false.
            Assert.Null(abap.GetFormField(new[] { "sap-user=U" }, abap.LanguageField, ref found));
            Assert.False(found);
        }

        /// <summary>
        /// Stands in for the client's owner: it records the startup command joined with its type
        /// and accepts it, while every other callback does nothing.
        /// </summary>
        private class Listener : IClientListener
        {
            public string StartupCmd;

            public void CommandReceived(string cmdName)
            {
            }

            public void RefreshJumpList()
            {
            }

            public void SyncData(string serviceId, DataSource dataSource)
            {
            }

            public void ConfigPropertyChanged(int propertyId, string sNewValue)
            {
            }

            public bool TryExecStartupCmd(string startupCmd, StartupType type)
            {
                StartupCmd = startupCmd + " " + type;
                return true;
            }
        }

        /// <summary>The process agent's end of the pipe.</summary>
        private class Agent : PipeBase
        {
            /// <summary>
            /// Creates the server end of the pipe under the given name and sets the name and handle
            /// fields that PipeBase's ReadMessage and WriteMessage work on.
            /// </summary>
            public Agent(string name)
            {
                _PipeName = name;
                _hPipe = NamedPipeInterop.CreateNamedPipe(name, 1);
            }

            /// <summary>
            /// Blocks until a client connects, which is why the test calls it on its own thread.
            /// </summary>
            public bool Accept() => NamedPipeInterop.ConnectNamedPipe(_hPipe, IntPtr.Zero);

            /// <summary>
            /// Reads one whole message and parses it, so its parameters can then be queried by
            /// name.
            /// </summary>
            public ParamPipeMessage Read()
            {
                var message = new ParamPipeMessage();
                ReadMessage(message);
                message.Parse();
                return message;
            }

            /// <summary>
            /// Encodes the XML as UTF-16, which is what Encoding.Unicode gives, and writes it as a
            /// single message.
            /// </summary>
            public void Send(string xml)
            {
                var message = new PipeBuffer();
                byte[] bytes = Encoding.Unicode.GetBytes(xml);
                message.Write(bytes, 0, bytes.Length);
                WriteMessage(message);
            }
        }

        [Fact]
        public void TheAgentClientTalksToTheProcessAgentOverItsPipe()
        {
            // The namespace prefix set here, NwbcDA, is the prefix the command XML sent below
            // uses.
            Config.SetGlobalXML_NS("NwbcDA");
            int pid = Process.GetCurrentProcess().Id;
            // The pipe name is built from the shared pattern, the agent's name and this process
            // id. OpenChannel gets the same id, so the client finds this pipe.
            using (var agent = new Agent(string.Format(PipeBase.PipeNamePattern, "nwbc-process-agent", pid)))
            {
                var listener = new Listener();
                var client = new AgentClient(listener);
                bool accepted = false;
                // Accept blocks, so it runs on its own thread and stores its result for the
                // assertion after Join.
                var accept = new Thread(() => accepted = agent.Accept());
                accept.Start();
                // The short pause gives the accept thread time to start waiting before the client
                // opens the channel.
                Thread.Sleep(100);

                Assert.True(client.OpenChannel(pid));
                // The timeout keeps the test from hanging if no connection comes.
                accept.Join(5000);
                Assert.True(accepted);

                // A connection update makes the client send a message; the agent reads the name
                // back and sees the connection reported as connected.
                client.UpdateConnection(new ConnectionData { ConnectionName = "DEV", Client = "100" });
                ParamPipeMessage update = agent.Read();
                update.GetParameterValue("connectionName", out string name);
                update.GetParameterValue("isConnected", out bool connected);
                Assert.Equal(("DEV", true), (name, connected));

                // The agent sends an ExecStartupCmd command. The client passes it to the
                // listener's TryExecStartupCmd and answers with the result as the accepted
                // parameter.
                agent.Send("<NwbcDA:Command name=\"ExecStartupCmd\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\"><NwbcDA:params>" +
                           "<NwbcDA:param name=\"startupCmd\">sap-nwbc://x</NwbcDA:param><NwbcDA:param name=\"type\">ExternalURL</NwbcDA:param></NwbcDA:params></NwbcDA:Command>");
                ParamPipeMessage answer = agent.Read();
                answer.GetParameterValue("accepted", out bool wasAccepted);
                Assert.True(wasAccepted);
                // The listener saw the command text and the type parsed from the string
                // ExternalURL.
                Assert.Equal("sap-nwbc://x ExternalURL", listener.StartupCmd);
                client.CloseChannel();
            }
        }
    }
}
