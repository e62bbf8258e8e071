// Stand-in for CefSharp.BrowserSubprocess.Core (SubProcess, WcfEnabledSubProcess): the process CEF starts for its
// renderer, GPU and utility work. The stand-in browser renders in its own control and starts no such processes, so a
// subprocess has no work of its own: a renderer stays until its host process ends, every other kind ends at once.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using CefSharp.Internals;

namespace CefSharp.BrowserSubprocess
{
    public class SubProcess : IDisposable
    {
        private readonly string[] _args;

        /// <summary>Start-up text of the subprocess, set by its Main.</summary>
        public static string Trace = null;

        public SubProcess(IEnumerable<string> args)
        {
            _args = args.ToArray();
        }

        /// <summary>Nothing to switch: the stand-in draws through WinForms, which scales by itself.</summary>
        public static void EnableHighDPISupport()
        {
        }

        /// <summary>Runs a non-renderer subprocess; the stand-in has none to run, so it ends with exit code 0.</summary>
        public static int ExecuteProcess(IEnumerable<string> args)
        {
            return 0;
        }

        /// <summary>The renderer lives as long as its host process (--host-process-id); exit code 0.</summary>
        public int Run()
        {
            int hostProcessId;
            if (int.TryParse(CommandLineArgsParser.GetArgumentValue(_args, "--host-process-id"), out hostProcessId))
            {
                try
                {
                    Process.GetProcessById(hostProcessId).WaitForExit();
                }
                catch (ArgumentException)
                {
                    // the host has already ended
                }
            }
            return 0;
        }

        public void Dispose()
        {
        }
    }

    /// <summary>A renderer that talks back to its host process; the stand-in's host needs no channel.</summary>
    public class WcfEnabledSubProcess : SubProcess
    {
        public WcfEnabledSubProcess(int parentProcessId, IEnumerable<string> args) : base(args)
        {
        }
    }
}
