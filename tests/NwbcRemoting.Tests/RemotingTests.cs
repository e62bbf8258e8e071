using System;
using System.IO;
using dramevel.nw.nwbc.util;
using Xunit;

namespace dramevel.nw.nwbc.remoting.implementation.Tests
{
    public class RemotingTests
    {
        [Fact]
        public void ParsesLinkWithOptionsCanvasAndQuery()
        {
            var url = new SapNwbcUrl("sap-nwbc://connection=portal;proxy=px:8080;alice:se:cret@https://host:44300/nwbc/~canvas;window=app/transaction/SU01?sap-client=100#Obj-show");

            Assert.Same(ConnectionType.Portal, url.ConnectionType);
            Assert.Equal("px", url.ProxyServer);
            Assert.Equal("8080", url.ProxyPort);
            Assert.Equal("alice", url.User);
            Assert.Equal("se:cret", url.Password.AsString());
            Assert.Equal("100", url.AbapClient);
            Assert.Equal("#Obj-show", url.Intent);
            Assert.StartsWith("https://host:44300/nwbc", url.LoginUrl);
        }

        [Fact]
        public void ToStringHidesThePasswordOfTheOptions()
        {
            var url = new SapNwbcUrl("sap-nwbc://alice:se:cret@https://host:44300/nwbc/~canvas;window=app/transaction/SU01?sap-client=100");

            Assert.DoesNotContain("se:cret", url.ToString());
            Assert.Contains("https://host:44300/nwbc", url.ToString());
        }

        [Fact]
        public void ProxyPasswordKeepsItsCase()
        {
            var url = new SapNwbcUrl("sap-nwbc://proxy-authentication=bob:PaSs@https://host:44300/nwbc/");

            Assert.Equal("PaSs", url.ProxyPassword.AsString());
        }

        [Fact]
        public void RejectsOtherProtocols()
        {
            Assert.Throws<ArgumentException>(() => new SapNwbcUrl("SAP-NWBC://https://host/"));
        }

        [Fact]
        public void ReadsShortcutFileAndGuiParmTokens()
        {
            string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".sap");
            File.WriteAllText(file, "[System]\r\nName=ABC\r\nClient=\"001\"\r\nGuiParm=/M/msg01/S/3600/G/PUBLIC\r\n; comment\r\n[User]\r\nName=bob\r\nPassword=pw\r\n");
            try
            {
                var shortcut = new SapShortcut(file);

                Assert.Equal("ABC", shortcut.SystemId);
                Assert.Equal("001", shortcut.Client);
                Assert.Equal("bob", shortcut.User);
                Assert.Equal("pw", shortcut.Password.AsString());
                Assert.Equal("msg01", shortcut.MessageServerM);
                Assert.Equal("3600", shortcut.ServiceS);
                Assert.Null(shortcut.Command);
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void CommandLineShortcutTakesRemainingArgumentsAndSsoSwitchIsRead()
        {
            CommandLineOptions.INSTANCE.Init(new[] { "nwbc.exe", "/sncssomode=sncnosso", "/connectionname=a%20b", "/shortcut=C:\\my", "file.sap", "/user=x" });

            Assert.True(CommandLineOptions.IgnoreSSO);
            Assert.Equal("a b", CommandLineOptions.ConnectionName);
            Assert.Equal("C:\\my file.sap /user=x", CommandLineOptions.SapShortcut);
        }
    }
}
