/*
 * Runs the subprocess entry point in-process with a host-style command line, then checks the exit
 * code and the startup lines it writes to SubProcess.Trace. It also checks that every type except
 * the crashpad handler needs a host process id.
 */
using System;
using System.Diagnostics;
using CefSharp.BrowserSubprocess;
using Xunit;

namespace BrowserSubprocess.Tests
{
    public class ProgramTests
    {
        [Fact]
        public void Main_LogsItsStartAndRunsTheSubprocessOfItsType()
        {
            // The current test process serves as the host, so the id points to a process that is
            // running.
            var hostId = "--host-process-id=" + Process.GetCurrentProcess().Id;

            var exitCode = Program.Main(new[] { "--type=gpu-process", hostId });

            Assert.Equal(0, exitCode);
            Assert.Contains("starting up with command line: --type=gpu-process\n" + hostId, SubProcess.Trace);
            Assert.Contains("PrivateMemorySize: ", SubProcess.Trace);
        }

        [Fact]
        public void Main_NeedsTheHostProcessIdExceptForTheCrashpadHandler()
        {
            Assert.Equal(0, Program.Main(new[] { "--type=crashpad-handler" }));
            Assert.Throws<ArgumentNullException>(() => Program.Main(new[] { "--type=utility" }));
        }
    }
}
