/*
 * Checks that PipeAnswer parses an XML shell message from UTF-16 bytes into typed parameters. It
 * also drives the named pipe interop directly to show message-mode reads: oversized messages
 * arrive in pieces, separate writes stay separate, and a closed client breaks the pipe.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Text;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using Microsoft.Win32.SafeHandles;
using Xunit;

namespace dramevel.nw.nwbc.pipelib.NamedPipes.Tests
{
    public class PipeTests
    {
        private static PipeAnswer Message(string xml)
        {
            var msg = new PipeAnswer();
            // Encoding.Unicode is UTF-16, which matches the encoding declared in the message.
            byte[] bytes = Encoding.Unicode.GetBytes(xml);
            msg.Write(bytes, 0, bytes.Length);
            return msg;
        }

        [Fact]
        public void ParseReadsTheParametersOfAMessage()
        {
            // The namespace prefix is set globally before parsing so that the prefixed param
            // elements are recognised.
            Config.SetGlobalXML_NS("NwbcDA");
            var msg = Message("<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n <NwbcDA:ShellCmdResult name=\"X\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n"
                + "\t <NwbcDA:params>\n\t   <NwbcDA:param name=\"title\">a &lt;b&gt; &amp; c</NwbcDA:param>\n"
                + "\t   <NwbcDA:param name=\"reuse\">1</NwbcDA:param>\n\t   <NwbcDA:param name=\"wndHandle\">4711</NwbcDA:param>\n"
                + "\t   <NwbcDA:param name=\"empty\"></NwbcDA:param>\n\t </NwbcDA:params>\n </NwbcDA:ShellCmdResult>\n");

            // Parse must run before any parameter lookup.
            msg.Parse();

            string title, empty;
            bool reuse;
            IntPtr wnd;
            int number;
            // Entities are decoded. The text "1" reads as true for the bool overload, and 4711
            // reads as an IntPtr.
            Assert.True(msg.GetParameterValue("title", out title));
            Assert.Equal("a <b> & c", title);
            Assert.True(msg.GetParameterValue("reuse", out reuse) && reuse);
            Assert.True(msg.GetParameterValue("wndHandle", out wnd));
            Assert.Equal(new IntPtr(4711), wnd);
            Assert.True(msg.GetParameterValue("empty", out empty));
            Assert.Equal("", empty);
            // A typed lookup fails when the text does not convert, even though the parameter
            // exists.
            Assert.False(msg.GetParameterValue("title", out number));
            // The params container element itself is not listed as a parameter.
            Assert.False(msg.ContainsParameter("params"));
            Assert.False(msg.GetParameterValue("missing", out title));
        }

        [Fact]
        public void MessagesArriveWholeAndApartInMessageMode()
        {
            // The process id in the pipe name keeps it specific to this test process.
            string name = string.Format(PipeBase.PipeNamePattern, "pipetest", Process.GetCurrentProcess().Id);
            SafeFileHandle server = NamedPipeInterop.CreateNamedPipe(name, NamedPipeInterop.PIPE_UNLIMITED_INSTANCES);
            // Opens the client end for read and write with OPEN_EXISTING, as in the Win32
            // CreateFile call.
            SafeFileHandle client = NamedPipeInterop.CreateFile(name, 0xC0000000u, 0, IntPtr.Zero, 3, 0, 0);
            Assert.True(NamedPipeInterop.ConnectNamedPipe(server, IntPtr.Zero));
            try
            {
                var big = new byte[10000];
                int written = 0;
                Assert.True(NamedPipeInterop.WriteFile(client, big, (uint)big.Length, ref written, 0));
                Assert.True(NamedPipeInterop.WriteFile(client, new byte[3], 3, ref written, 0));

                var buffer = new byte[4096];
                int read = 0, total = 0;
                // The 10000-byte message is read in 4096-byte pieces. The first two reads fail
                // with ERROR_MORE_DATA after 4096 bytes each, and the third succeeds with 1808, so
                // 8192 plus 1808 gives 10000.
                while (!NamedPipeInterop.ReadFile(server, buffer, 4096, ref read, 0))
                {
                    Assert.Equal(NamedPipeInterop.ERROR_MORE_DATA, Marshal.GetLastWin32Error());
                    total += read;
                }
                Assert.Equal(big.Length, total + read);
                // The 3-byte write arrives as its own message rather than merged with the first.
                Assert.True(NamedPipeInterop.ReadFile(server, buffer, 4096, ref read, 0));
                Assert.Equal(3, read);

                NamedPipeInterop.CloseHandle(client);
                // Once the client handle is closed, the next read fails with ERROR_BROKEN_PIPE.
                Assert.False(NamedPipeInterop.ReadFile(server, buffer, 4096, ref read, 0));
                Assert.Equal(NamedPipeInterop.ERROR_BROKEN_PIPE, Marshal.GetLastWin32Error());
            }
            finally
            {
                NamedPipeInterop.CloseHandle(server);
            }
        }

        [Fact]
        public void OpeningAMissingPipeFails()
        {
            // No server created this name, so the open fails with an invalid handle and
            // file-not-found.
            SafeFileHandle client = NamedPipeInterop.CreateFile(@"\\.\pipe\pipetest-none", 0xC0000000u, 0, IntPtr.Zero, 3, 0, 0);

            Assert.True(client.IsInvalid);
            Assert.Equal(NamedPipeInterop.ERROR_FILE_NOT_FOUND, Marshal.GetLastWin32Error());
        }
    }
}
