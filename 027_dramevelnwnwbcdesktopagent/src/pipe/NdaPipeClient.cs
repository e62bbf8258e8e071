using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Text;

using Microsoft.Win32.SafeHandles;

using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.desktopagent.pipe
{
    public class NdaPipeClient : PipeBase
    {
        public delegate void TraceTextHandler(string traceText);
        public event TraceTextHandler TraceChanged;

        void FireTraceChanged(string traceText)
        {
            TraceTextHandler handler = TraceChanged;
            if (handler != null)
            {
                handler(traceText);
            }
        }

        public void OpenPipe(string strPipeName)
        {
            using (new Footprint ())
            {
                // Reopening closes any previous connection first so the old handle is not left
                // behind.
                if (IsPipeOpen())
                {
                    ClosePipe();
                }

                _PipeName = strPipeName;

                // connect to the named pipe
                while (true)
                {
                    // Each pass tries to connect; only a busy pipe leads to waiting and another
                    // try, and any other error throws.
                    _hPipe = NamedPipeInterop.CreateFile(
                                _PipeName,
                                0xC0000000u,    // GENERIC_READ | GENERIC_WRITE
                                0,
                                IntPtr.Zero,
                                3,              // OPEN_EXISTING
                                0,
                                0);

                    if (!_hPipe.IsInvalid)
                    {
                        break;
                    }

                    int errNo = Marshal.GetLastWin32Error();
                    if (errNo != 231) // ERROR_PIPE_BUSY
                    {
                        string errMsg = string.Format("Could not open pipe {0} with error {1}", _PipeName, errNo);
                        throw new Win32Exception(errNo, errMsg);
                    }

                    // Waits up to 20 seconds for a free server instance; the loop retries because
                    // another client may take the instance first.
                    if (!NamedPipeInterop.WaitNamedPipe(_PipeName, 20000))
                    {
                        errNo = Marshal.GetLastWin32Error();
                        string errMsg = string.Format("Wait for pipe {0} timed out after {1} milliseconds with error code {2}.", _PipeName, 20000, errNo);
                        Log.Error(errMsg);
                        throw new Win32Exception(errNo, errMsg);
                    }
                }

                Log.Debug ("Connected to pipe");

                // new mode is message-read mode 
                Int32 dwMode = 2; // PIPE_READMODE_MESSAGE
                bool fSuccess = NamedPipeInterop.SetNamedPipeHandleState(
                    _hPipe,                // pipe handle 
                    ref dwMode,      // message-read mode 
                    IntPtr.Zero,    // don't set maximum bytes 
                    IntPtr.Zero);    // don't set maximum time 
                if (!fSuccess)
                {
                    int errorNo = Marshal.GetLastWin32Error();
                    string errMsg = string.Format("Could not change pipe mode to message with error code {0}", errorNo);
                    Log.Error(errMsg);
                    Dispose();
                    throw new Win32Exception(errorNo, errMsg);
                }
            }
        }

        public void TraceMsgParams(PipeMessage msgParam, string prefix)
        {
            // as we are in C#, we can convert back to a string easily
            byte[] rawBytes = msgParam.ToArray();
            // Messages are decoded as UTF-16, matching the UTF-16 XML header used for the pipe
            // messages.
            string msgParams = Encoding.Unicode.GetString (rawBytes);

            string traceText = prefix + "[" + msgParam.Length + " bytes]:\n";
            traceText += "------\n";
            traceText += msgParams + "\n";
            traceText += "------";
            FireTraceChanged (traceText);
        }

        /// <summary>
        /// This overload of SendMsg keeps compatibility with NwbcDA (which doesn't use an answer in all calls)
        /// SendMsg is for commands that (for sure) don't have an answer.
        /// </summary>
        /// <param name="msg">Message to be written.</param>
        public void SendMsg(PipeMessage msg)
        {
            msg.TraceVerbose ("Going to send msg");
            // Tracing runs before the open check, so messages that are then dropped still show up
            // in the trace.
            TraceMsgParams(msg, "Going to send msg");
            if (!IsPipeOpen())
            {
                Log.Error("SendMsg: pipe already closed, cannot send message");
                return;
            }
            using (new Footprint())
            {
                // Writes are serialised on this instance so that messages from several threads are
                // not interleaved on the pipe.
                lock (this)
                {
                    WriteMessage(msg);
                }
            }
        }

        /// <summary>
        /// Send a message and wait for the corresponding answer over the pipe.
        /// </summary>
        /// <param name="msg">message to write; can't be null</param>
        /// <param name="answer">message to fill with answer; can't be null</param>
        public void SendMsg(PipeMessage msg, ref PipeAnswer answer)
        {
            if (!IsPipeOpen())
            {
                Log.Error("SendMsg: pipe already closed, cannot send message");
                return;
            }

            using (new Footprint("SendMsg with answer"))
            {
                // The lock is held across the send and the read, so the answer read belongs to
                // this request; the nested SendMsg takes the same lock again without blocking.
                lock (this)
                {
                    try
                    {
                        SendMsg(msg);

                        ReadMessage(answer);
                    }
                    catch (Exception win32Exception)
                    {
                        if (win32Exception is Win32Exception &&
                            ((Win32Exception)win32Exception).NativeErrorCode == 109) // ERROR_BROKEN_PIPE
                        {
                            // A closed handle means the local side closed the pipe during
                            // shutdown, not that the server went away.
                            if (_hPipe.IsClosed)
                                // seems to be caused by closing the pipe during shutdown.
                            {
                                Log.Debug ("Broken pipe was caused by closing of handle during shutdown");
                            }
                            else
                                // server seems to have disconnected
                            {
                                Log.Error ("Client pipe is broken, most likely server disconnected");
                            }
                        }
                        else
                        {
                            Log.LogException(win32Exception, "ending ServerPipeThreadProc due to this exception");
                        }
                    }

                    answer.TraceVerbose("Received answer");
                    TraceMsgParams (answer, "Received answer");
                }
            }
        }
    }
}
