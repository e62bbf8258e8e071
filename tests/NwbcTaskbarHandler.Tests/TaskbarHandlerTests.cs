/*
 * Runs the jump-list handler executable as a child process under mono with the given command-line
 * arguments and checks the trace log that the run leaves behind. Run waits for a zero exit code,
 * then finds the log by the child's process id in its file name and returns its text. Each test
 * asserts which trace entries are present or absent.
 */
using System.Diagnostics;
using System.IO;
using System.Linq;
using dramevel.nw.nwbc.util.trace;
using Xunit;

namespace dramevel.nw.nwbc.taskbarhandler.implementation.Tests
{
    /// <summary>
    /// Runs NwbcTaskbarHandler.exe as the jump list does and reads its trace file.
    /// </summary>
    public class TaskbarHandlerTests
    {
        private static string Run(string arguments)
        {
            string exe = Path.Combine(Path.GetDirectoryName(typeof(TaskbarHandlerTests).Assembly.Location), "NwbcTaskbarHandler.exe");
            // The executable is passed to mono as its first argument. Quoting the path keeps a
            // build folder with spaces in it as one argument.
            var info = new ProcessStartInfo("mono", "\"" + exe + "\" " + arguments) { UseShellExecute = false, RedirectStandardOutput = true };
            using (var process = Process.Start(info))
            {
                // Standard output is drained before WaitForExit so the child cannot block on a
                // full output pipe.
                process.StandardOutput.ReadToEnd();
                process.WaitForExit();
                Assert.Equal(0, process.ExitCode);
                // Single fails the test if no log, or more than one log, carries this process id.
                string log = Directory.GetFiles(LogInfrastructure.GetLogFolder(), "NwbcTaskbarHandler_*_" + process.Id + ".log").Single();
                return File.ReadAllText(log);
            }
        }

        [Fact]
        public void SendsTheCommandGivenOnTheCommandLine()
        {
            string log = Run("50101 1234 newtab");

            Assert.Contains("msg = 50101", log);
            Assert.Contains("handle = 1234", log);
            Assert.Contains("cmdArg = newtab", log);
            Assert.Contains("-> Program.ExecuteJumpListLink", log);
        }

        [Fact]
        public void TooFewOrNonNumericArgumentsSendNothing()
        {
            // With only two arguments the handler returns before dispatching, so the log has no
            // ExecuteJumpListLink entry.
            string log = Run("50101 1234");
            Assert.DoesNotContain("ExecuteJumpListLink", log);

            // A non-numeric first argument makes number parsing throw a FormatException. The
            // handler logs it and still exits with code 0, which Run requires.
            log = Run("newtab 1234 x");
            Assert.Contains("Failed to handle given taskbar jumplist command", log);
            Assert.Contains("FormatException", log);
        }
    }
}
