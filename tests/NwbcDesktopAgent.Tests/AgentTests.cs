using System;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Threading;
using dramevel.nw.nwbc.desktopagent.commands;
using dramevel.nw.nwbc.desktopagent.controlcenter;
using dramevel.nw.nwbc.desktopagent.pipe;
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.httpruntime.login.data;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.remoting.implementation;
using Xunit;

namespace dramevel.nw.nwbc.desktopagent.Tests
{
    /// <summary>A shell process as the agent sees it: its command pipe and its pipe to the agent, joined as the shell joins them.</summary>
    internal sealed class Shell : IDisposable
    {
        private readonly NdaPipeClient _agent = new NdaPipeClient();
        private readonly ShellWndPipeServer _server = new ShellWndPipeServer();
        public readonly BlockingCollection<NdaCmd> Received = new BlockingCollection<NdaCmd>();

        public Shell(int agentPid)
        {
            _server.CreatePipe(NdaDefs.PIPE_NAME_SHELLWINDOWHANDLER);
            _server.WaitForClientMessages(true);
            _server.NdaCmdReceived += Received.Add;
            for (int i = 0; ; i++)
            {
                try
                {
                    _agent.OpenPipe(string.Format(PipeBase.PipeNamePattern, NdaDefs.PIPE_NAME_DESKTOP_AGENT, agentPid));
                    break;
                }
                catch (Win32Exception) when (i < 100)
                {
                    Thread.Sleep(200); // the agent is still starting
                }
            }
            _agent.SendMsg(new ShellWndInitializedCommand(_server.Name));
        }

        public PipeAnswer Send(PipeMessage msg)
        {
            var answer = new PipeAnswer();
            _agent.SendMsg(msg, ref answer);
            return answer;
        }

        public void Dispose()
        {
            _agent.ClosePipe();
            _server.ClosePipe();
        }
    }

    /// <summary>
    /// A running agent (started as the shell starts it) with one shell of two windows: 4711 connected to system QW1,
    /// client 100, user TESTER; 4712 connected to the server host.example:44300.
    /// </summary>
    public sealed class AgentFixture : IDisposable
    {
        public readonly int ProcessId;
        internal readonly Shell Shell;

        public AgentFixture()
        {
            ProcessId = ProcessTools.StartProcess();
            Shell = new Shell(ProcessId);
            int pid = Process.GetCurrentProcess().Id;
            Shell.Send(new NwbcProcCreatedCommand(pid));
            Shell.Send(new ShellWndCreatedCommand(new IntPtr(4711), pid));
            Shell.Send(new ShellWndSetConnectionNameCommand(new IntPtr(4711), "", "QW1", "QW1 Test", "100", "TESTER", "EN"));
            Shell.Send(new ShellWndCreatedCommand(new IntPtr(4712), pid));
            Shell.Send(new ShellWndSetConnectionNameCommand(new IntPtr(4712), "", "", "host.example:44300", "100", "TESTER", "EN"));
        }

        public void Dispose()
        {
            Shell.Dispose();
            Process.GetProcessById(ProcessId).Kill();
        }
    }

    public class AgentTests : IClassFixture<AgentFixture>
    {
        private readonly AgentFixture _agent;

        public AgentTests(AgentFixture agent)
        {
            _agent = agent;
        }

        [Fact]
        public void AgentGivesAShellTheLoginDataItKeeps()
        {
            var login = new LoginData { ConnectionName = "QW1 Test", Client = "100", LoginUser = "TESTER", LoginLanguage = "EN",
                                        ConnectionUrl = "https://qw1.example/sap?a=1&b=2", IsBasicAuthentification = true };
            _agent.Shell.Send(new ShellWndSetLoginDataCommand(login));

            LoginData kept = NdaObjectConverter.PipeMessageToLoginData(_agent.Shell.Send(new ShellWndGetLoginData("QW1 Test")));

            Assert.Equal("https://qw1.example/sap?a=1&b=2", kept.ConnectionUrl);
            Assert.Equal("TESTER", kept.LoginUser);
            Assert.True(kept.IsBasicAuthentification);
            Assert.False(kept.IsAccessibilityMode);
            Assert.Null(NdaObjectConverter.PipeMessageToLoginData(_agent.Shell.Send(new ShellWndGetLoginData("other"))));
        }

        [Fact]
        public void AgentKeepsServingAShellAfterACloseForAnUnknownWindow()
        {
            using (var shell = new Shell(_agent.ProcessId))
            {
                shell.Send(new ShellWndClosedCommand(new IntPtr(4799)));
                shell.Send(new ShellWndSetLoginDataCommand(new LoginData { ConnectionName = "Closed Test", ConnectionUrl = "https://closed.example/" }));

                LoginData kept = NdaObjectConverter.PipeMessageToLoginData(shell.Send(new ShellWndGetLoginData("Closed Test")));

                Assert.Equal("https://closed.example/", kept.ConnectionUrl);
            }
        }

        [Fact]
        public void AgentEndsWhenTheLastNwbcProcessIsGone()
        {
            int pid = ProcessTools.StartProcess();
            using (var agent = Process.GetProcessById(pid))
            using (var shell = new Shell(pid))
            {
                try
                {
                    shell.Send(new NwbcProcCreatedCommand(1));
                    shell.Send(new NwbcProcDestroyedCommand(1));

                    Assert.True(agent.WaitForExit(20000));
                }
                finally
                {
                    if (!agent.HasExited)
                    {
                        agent.Kill();
                    }
                }
            }
        }

        [Fact]
        public void ConnectionFoundByUrlCarriesTheSystemOfTheWindow()
        {
            var windows = new ShellWndHandler();
            windows.AddShellWindow(new IntPtr(4713), 1);
            WndData wnd = windows.GetWndData(new IntPtr(4713));
            wnd.SystemId = "host2.example:44300";
            wnd.ConnectionName = "Host 2";
            wnd.Client = "100";
            wnd.User = "TESTER";

            var conn = windows.FindConnectionByUrl("https://host2.example:44300/sap/bc/ui2/flp", "100", "TESTER", "EN");

            Assert.Equal("host2.example:44300", conn.SystemId);
            Assert.Equal("Host 2", conn.Name);
        }

        private NdaCmd RunUrlHandler(string argument)
        {
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NwbcUrlHandler.exe");
            using (var handler = Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\" " + argument) { UseShellExecute = false }))
            {
                Assert.True(handler.WaitForExit(60000));
            }
            NdaCmd cmd;
            Assert.True(_agent.Shell.Received.TryTake(out cmd, 10000));
            return cmd;
        }

        [Fact]
        public void UrlHandlerHandsAShortcutToTheWindowOfItsSystem()
        {
            string file = Path.Combine(Path.GetTempPath(), "agent-test-" + Guid.NewGuid() + ".sap");
            File.WriteAllText(file, "[System]\r\nName=QW1\r\nDescription=QW1 Test\r\nClient=100\r\n[User]\r\nName=TESTER\r\nLanguage=EN\r\n");
            try
            {
                NdaCmd cmd = RunUrlHandler("/shortcut=" + file);

                cmd.Parse();
                string argument;
                IntPtr wnd;
                int type;
                Assert.Equal(NdaCmd.NdaCmdHandleShortcut, cmd.GetCmdName());
                Assert.True(cmd.GetValue("wndHandle", out wnd) && wnd == new IntPtr(4711));
                Assert.True(cmd.GetValue("argument", out argument) && argument == file);
                Assert.True(cmd.GetValue("type", out type) && type == (int)ArgumentType.SapShortcutFile);
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void UrlHandlerHandsALinkToTheWindowOfItsServer()
        {
            const string link = "sap-nwbc://https://host.example:44300/sap/bc/ui2/flp?sap-client=100";

            NdaCmd cmd = RunUrlHandler(link);

            cmd.Parse();
            string argument;
            IntPtr wnd;
            int type;
            Assert.True(cmd.GetValue("wndHandle", out wnd) && wnd == new IntPtr(4712));
            Assert.True(cmd.GetValue("argument", out argument) && argument == new SapNwbcUrl(link).CompleteUrl);
            Assert.True(cmd.GetValue("type", out type) && type == (int)ArgumentType.ExternalUrl);
        }
    }
}
