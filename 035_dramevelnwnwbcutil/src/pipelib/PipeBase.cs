using System;
using System.ComponentModel;
using System.Runtime.InteropServices;

using Microsoft.Win32.SafeHandles;

using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.pipelib.NamedPipes
{
    /// <summary>
    /// One end of a named pipe (client or server instance), held in <see cref="_hPipe"/>, with message-wise
    /// reading and writing.
    /// </summary>
    public abstract class PipeBase : IDisposable
    {
        /// <summary>Pipe name from a prefix and a process id: \\.\pipe\&lt;prefix&gt;-&lt;pid&gt;.</summary>
        public const string PipeNamePattern = "\\\\.\\pipe\\{0}-{1}";

        private const int Bufsize = 4096;

        protected string _PipeName;

        protected SafeFileHandle _hPipe;

        public string Name
        {
            get { return _PipeName; }
        }

        public SafeFileHandle Handle
        {
            get { return _hPipe; }
        }

        public bool IsPipeOpen()
        {
            return _hPipe != null && !_hPipe.IsClosed && !_hPipe.IsInvalid;
        }

        /// <summary>Closes the pipe; the other end then reads a broken pipe.</summary>
        public void ClosePipe()
        {
            if (IsPipeOpen())
            {
                NamedPipeInterop.CloseHandle(_hPipe);
            }
        }

        /// <summary>Reads one whole message into <paramref name="msg"/>; throws Win32Exception (e.g. 109, broken pipe).</summary>
        protected void ReadMessage(PipeBuffer msg)
        {
            byte[] chunk = new byte[Bufsize];
            int error;
            do
            {
                int bytesRead = 0;
                error = 0;
                if (!NamedPipeInterop.ReadFile(_hPipe, chunk, Bufsize, ref bytesRead, 0))
                {
                    error = Marshal.GetLastWin32Error();
                    if (error != NamedPipeInterop.ERROR_MORE_DATA)
                    {
                        string errorMsg = string.Format("Could not read from pipe {0}: errCode {1}", _PipeName, error);
                        Log.Debug(errorMsg);
                        throw new Win32Exception(error, errorMsg);
                    }
                }
                msg.Write(chunk, 0, bytesRead);
            }
            while (error == NamedPipeInterop.ERROR_MORE_DATA);
        }

        /// <summary>Writes the message as one pipe message; throws Win32Exception on failure.</summary>
        protected void WriteMessage(PipeBuffer msg)
        {
            int bytesWritten = 0;
            if (!NamedPipeInterop.WriteFile(_hPipe, msg.GetBuffer(), (uint)msg.Length, ref bytesWritten, 0))
            {
                int error = Marshal.GetLastWin32Error();
                string errorMsg = string.Format("Could not write to pipe {0}: errCode {1}", _PipeName, error);
                Log.Error(errorMsg);
                throw new Win32Exception(error, errorMsg);
            }
        }

        public virtual void Dispose()
        {
            ClosePipe();
        }
    }
}
