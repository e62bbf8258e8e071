/*
 * Shared helpers for named-pipe endpoints. Subclasses keep the pipe handle and pass it into each
 * call, so this class holds only the pipe name. ReadMessage appends every chunk of one incoming
 * message to a PipeBuffer, looping while the read reports more data. WriteMessage sends a
 * PipeBuffer in one write. Both log and throw Win32Exception on any other failure.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.InteropServices;

using Microsoft.Win32.SafeHandles;

using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.desktopagent.pipe
{
    abstract public class NdaPipeBase : IDisposable
    {
        /// <summary>
        /// size of buffer for read operations
        /// </summary>
        protected const int Bufsize = 4096;

        /// <summary>
        /// Name of the named pipe
        /// </summary>
        protected string _PipeName;
        /// <summary>
        /// A handle counts as open only when it is neither closed nor invalid; ClosePipe relies on
        /// this, so closing twice does nothing.
        /// </summary>
        public bool IsPipeOpen(SafeFileHandle hPipe)
        {
            return (!hPipe.IsClosed && !hPipe.IsInvalid);
        }

        public void ClosePipe(SafeFileHandle hPipe)
        {
            if (IsPipeOpen(hPipe))
            {
                hPipe.Close();
            }
        }

        public string Name
        {
            get
            {
                // Requires the name to be set and non-empty; a null name throws
                // NullReferenceException here.
                Trace.Assert(_PipeName.Length > 0);
                return _PipeName;
            }
        }

        /// <summary>
        /// Reads a PipeMessage or PipeAnswer from the pipe.
        /// </summary>
        /// <param name="hPipe">handle of the pipe to read from</param>
        /// <param name="newMsg">contains the message to be read</param>
        /// <exception cref="Win32Exception">if something goes definetly wrong, usually we have to try it until it succeeds.</exception>
        protected void ReadMessage(SafeFileHandle hPipe, PipeBuffer newMsg)
        {
            byte[] rcvBytes = new byte[Bufsize];
            Int32 dwErr;
            do
            {
                int bytesRead = 0;
                dwErr = 0;
                bool ok = NamedPipeInterop.ReadFile(hPipe,
                                    rcvBytes,
                                    Bufsize,
                                    ref bytesRead,
                                    0);
                if (!ok)
                {
                    dwErr = Marshal.GetLastWin32Error();
                    // ERROR_MORE_DATA is not a failure: the buffer filled and the rest of the same
                    // message is still waiting, so the chunk is kept and the loop reads again. A
                    // 10000-byte message gives reads of 4096, 4096 and 1808 bytes.
                    if (dwErr != 234) // ERROR_MORE_DATA
                    {
                        string errorMsg = string.Format("Could not read from pipe: errCode {0}", dwErr);
                        // A broken pipe is logged at debug level, so the other side disconnecting
                        // does not appear as an error in the log; it still throws.
                        if (dwErr == 109) // ERROR_BROKEN_PIPE
                        {
                            Log.Debug(errorMsg);
                        }
                        else
                        {
                            Log.Error(errorMsg);
                        }
                        throw new Win32Exception(dwErr, errorMsg);
                    }
                }

                // Runs for both a successful read and an ERROR_MORE_DATA read, since bytesRead
                // counts the valid bytes in both cases; a successful read leaves dwErr at 0 and
                // ends the loop.
                newMsg.Write(rcvBytes, 0, bytesRead);
            }
            while (dwErr == 234); // ERROR_MORE_DATA
        }

        protected void WriteMessage(SafeFileHandle hPipe, PipeBuffer msg)
        {
            int bytesWritten = 0;
            // Only the first Length bytes of the buffer are sent, so spare capacity beyond the
            // message is not written.
            bool ok = NamedPipeInterop.WriteFile(hPipe,
                                   msg.GetBuffer(),
                                   (uint)msg.Length,
                                   ref bytesWritten,
                                   0);
            if (!ok)
            {
                int errorNo = Marshal.GetLastWin32Error();
                string errMsg = string.Format("Could not write response with error {0}", errorNo);
                Log.Error(errMsg);
                throw new Win32Exception(errorNo, errMsg);
            }
        }

        public void Dispose()
        {
        }
    }
}
