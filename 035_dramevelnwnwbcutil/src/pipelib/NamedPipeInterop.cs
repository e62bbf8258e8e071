using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Pipes;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;

using Microsoft.Win32.SafeHandles;

namespace dramevel.nw.nwbc.pipelib.NamedPipes
{
    /// <summary>
    /// The named pipe calls of the Win32 API (CreateFile, ReadFile, WriteFile, ConnectNamedPipe, ...), built on
    /// System.IO.Pipes so they work where only byte-mode pipes exist (Mono). Each write is framed as one message
    /// (a 4-byte length, then the bytes); a reader in message mode gets one message per read, and a message
    /// longer than the read buffer yields ERROR_MORE_DATA until its last part. A closed peer gives
    /// ERROR_BROKEN_PIPE. Failures are reported like the API does: a false/invalid result and the error code in
    /// Marshal.GetLastWin32Error(). Handles are SafeFileHandles that stand for the pipe streams kept here.
    /// </summary>
    public static class NamedPipeInterop
    {
        public const int PIPE_UNLIMITED_INSTANCES = 255;
        public const int PIPE_READMODE_MESSAGE = 2;

        public const int ERROR_FILE_NOT_FOUND = 2;
        public const int ERROR_INVALID_HANDLE = 6;
        public const int ERROR_BROKEN_PIPE = 109;
        public const int ERROR_MORE_DATA = 234;

        private const string PipePrefix = @"\\.\pipe\";

        private class Pipe
        {
            public PipeStream Stream;
            public bool MessageMode;
            public int Remaining;
            public readonly object WriteLock = new object();
        }

        private static readonly Dictionary<IntPtr, Pipe> _pipes = new Dictionary<IntPtr, Pipe>();
        private static long _lastHandle = 0x10000;

        private static readonly Action<int> _setLastError = (Action<int>)Delegate.CreateDelegate(typeof(Action<int>),
            typeof(Marshal).GetMethod("SetLastWin32Error", BindingFlags.NonPublic | BindingFlags.Static));

        private static string ShortName(string pipeName)
        {
            return pipeName.StartsWith(PipePrefix, StringComparison.OrdinalIgnoreCase) ? pipeName.Substring(PipePrefix.Length) : pipeName;
        }

        /// <summary>The handles own no OS handle: closing one only marks it closed, the stream is closed here.</summary>
        private static SafeFileHandle Register(PipeStream stream, bool messageMode)
        {
            var handle = new SafeFileHandle(new IntPtr(Interlocked.Increment(ref _lastHandle)), false);
            lock (_pipes)
            {
                _pipes[handle.DangerousGetHandle()] = new Pipe { Stream = stream, MessageMode = messageMode };
            }
            return handle;
        }

        private static Pipe Lookup(SafeFileHandle handle)
        {
            Pipe pipe = null;
            lock (_pipes)
            {
                if (handle != null && !handle.IsClosed)
                {
                    _pipes.TryGetValue(handle.DangerousGetHandle(), out pipe);
                }
            }
            if (pipe == null)
            {
                _setLastError(ERROR_INVALID_HANDLE);
            }
            return pipe;
        }

        private static bool Fail(int error)
        {
            _setLastError(error);
            return false;
        }

        /// <summary>
        /// Creates one server instance of the pipe in message mode (CreateNamedPipe with a restricted security
        /// descriptor). All instances of a name must be created with the same maxInstances.
        /// </summary>
        public static SafeFileHandle CreateNamedPipe(string pipeName, int maxInstances)
        {
            try
            {
                var server = new NamedPipeServerStream(ShortName(pipeName), PipeDirection.InOut,
                    maxInstances >= PIPE_UNLIMITED_INSTANCES ? NamedPipeServerStream.MaxAllowedServerInstances : maxInstances,
                    PipeTransmissionMode.Byte);
                return Register(server, true);
            }
            catch (Exception)
            {
                _setLastError(231); // ERROR_PIPE_BUSY: all instances of the name are taken
                return new SafeFileHandle(new IntPtr(-1), false);
            }
        }

        /// <summary>Waits until a client opens the pipe.</summary>
        public static bool ConnectNamedPipe(SafeFileHandle hNamedPipe, IntPtr lpOverlapped)
        {
            var pipe = Lookup(hNamedPipe);
            var server = pipe == null ? null : pipe.Stream as NamedPipeServerStream;
            if (server == null)
            {
                return false;
            }
            try
            {
                server.WaitForConnection();
                return true;
            }
            catch (Exception)
            {
                return Fail(ERROR_BROKEN_PIPE);
            }
        }

        /// <summary>Opens the client end of an existing pipe, in byte read mode; ERROR_FILE_NOT_FOUND if no server has it.</summary>
        public static SafeFileHandle CreateFile(string lpFileName, uint dwDesiredAccess, uint dwShareMode, IntPtr lpSecurityAttributes,
                                                uint dwCreationDisposition, uint dwFlagsAndAttributes, uint hTemplateFile)
        {
            NamedPipeClientStream client = null;
            try
            {
                client = new NamedPipeClientStream(".", ShortName(lpFileName), PipeDirection.InOut);
                client.Connect(0);
                return Register(client, false);
            }
            catch (Exception)
            {
                if (client != null)
                {
                    client.Dispose();
                }
                _setLastError(ERROR_FILE_NOT_FOUND);
                return new SafeFileHandle(new IntPtr(-1), false);
            }
        }

        /// <summary>
        /// Every server instance takes queued clients, so an existing pipe is never busy and there is nothing to
        /// wait for.
        /// </summary>
        public static bool WaitNamedPipe(string name, int timeout)
        {
            return true;
        }

        public static bool SetNamedPipeHandleState(SafeFileHandle hNamedPipe, ref int lpMode, IntPtr lpMaxCollectionCount, IntPtr lpCollectDataTimeout)
        {
            var pipe = Lookup(hNamedPipe);
            if (pipe == null)
            {
                return false;
            }
            pipe.MessageMode = (lpMode & PIPE_READMODE_MESSAGE) != 0;
            return true;
        }

        public static bool WriteFile(SafeFileHandle hFile, byte[] lpBuffer, uint nNumberOfBytesToWrite, ref int lpNumberOfBytesWritten, uint lpOverlapped)
        {
            var pipe = Lookup(hFile);
            if (pipe == null)
            {
                return false;
            }
            var frame = new byte[4 + nNumberOfBytesToWrite];
            BitConverter.GetBytes((int)nNumberOfBytesToWrite).CopyTo(frame, 0);
            Array.Copy(lpBuffer, 0, frame, 4, nNumberOfBytesToWrite);
            try
            {
                lock (pipe.WriteLock)
                {
                    pipe.Stream.Write(frame, 0, frame.Length);
                    pipe.Stream.Flush();
                }
                lpNumberOfBytesWritten = (int)nNumberOfBytesToWrite;
                return true;
            }
            catch (Exception)
            {
                return Fail(ERROR_BROKEN_PIPE);
            }
        }

        /// <summary>
        /// Reads the next message, or the rest of it. In message mode a read never spans two messages; in byte
        /// mode it returns what is left of the current message without ERROR_MORE_DATA.
        /// </summary>
        public static bool ReadFile(SafeFileHandle hFile, byte[] lpBuffer, uint nNumberOfBytesToRead, ref int lpNumberOfBytesRead, uint lpOverlapped)
        {
            lpNumberOfBytesRead = 0;
            var pipe = Lookup(hFile);
            if (pipe == null)
            {
                return false;
            }
            try
            {
                if (pipe.Remaining == 0)
                {
                    var header = new byte[4];
                    if (!ReadFully(pipe.Stream, header, 4))
                    {
                        return Fail(ERROR_BROKEN_PIPE);
                    }
                    pipe.Remaining = BitConverter.ToInt32(header, 0);
                }
                int count = Math.Min((int)nNumberOfBytesToRead, pipe.Remaining);
                if (!ReadFully(pipe.Stream, lpBuffer, count))
                {
                    return Fail(ERROR_BROKEN_PIPE);
                }
                pipe.Remaining -= count;
                lpNumberOfBytesRead = count;
                if (pipe.Remaining > 0 && pipe.MessageMode)
                {
                    return Fail(ERROR_MORE_DATA);
                }
                return true;
            }
            catch (Exception)
            {
                return Fail(ERROR_BROKEN_PIPE);
            }
        }

        private static bool ReadFully(Stream stream, byte[] buffer, int count)
        {
            int done = 0;
            while (done < count)
            {
                int read = stream.Read(buffer, done, count - done);
                if (read <= 0)
                {
                    return false;
                }
                done += read;
            }
            return true;
        }

        public static bool FlushFileBuffers(SafeFileHandle hFile)
        {
            var pipe = Lookup(hFile);
            return pipe != null;
        }

        /// <summary>Ends the server side of a connection; the handle stays open but no longer reaches a pipe.</summary>
        public static bool DisconnectNamedPipe(SafeFileHandle hNamedPipe)
        {
            return Release(hNamedPipe);
        }

        /// <summary>Closes the pipe behind the handle, so the other side sees a broken pipe, and closes the handle.</summary>
        public static bool CloseHandle(SafeFileHandle hObject)
        {
            bool released = Release(hObject);
            hObject.Close();
            return released;
        }

        private static bool Release(SafeFileHandle handle)
        {
            var pipe = Lookup(handle);
            if (pipe == null)
            {
                return false;
            }
            lock (_pipes)
            {
                _pipes.Remove(handle.DangerousGetHandle());
            }
            pipe.Stream.Dispose();
            return true;
        }
    }
}
