/*
 * Tracks, per pipe handle, the client connection and the window handles attached to it. Callers
 * can find the handler for a pipe handle or a window by a linear search that returns the first
 * match or null. Window handles are added and removed only when non-zero, and additions skip
 * duplicates.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Microsoft.Win32.SafeHandles;

namespace dramevel.nw.nwbc.desktopagent.pipe
{
    public class NdaPipeHandler
    {
        readonly SafeFileHandle _pipeHandle;
        readonly List<IntPtr> _associatedWndHandles; 
        public NdaPipeHandler(SafeFileHandle hPipe)
        {
            _pipeHandle = hPipe;
            _associatedWndHandles = new List<IntPtr>();
        }

        NdaPipeClient _pipeClient;
        public NdaPipeClient Client
        {
            get
            {
                return _pipeClient;
            }
            set
            {
                _pipeClient = value;
            }
        }

        public SafeFileHandle Handle
        {
            get
            {
                return _pipeHandle;
            }
        }

        /// <summary>
        /// Returns the live list, so changes made through it skip the zero and duplicate checks of
        /// AddWndHandle.
        /// </summary>
        public List<IntPtr> WndHandles
        {
            get
            {
                return _associatedWndHandles;
            }
        }

        public string ConnectionName
        {
            get;
            set;
        }

        public void AddWndHandle(IntPtr wndHandle)
        {
            if (wndHandle != IntPtr.Zero &&
                !_associatedWndHandles.Contains(wndHandle))
            {
                _associatedWndHandles.Add(wndHandle);
            }
        }

        public void RemoveWndHandle(IntPtr wndHandle)
        {
            if (wndHandle != IntPtr.Zero &&
                _associatedWndHandles.Contains(wndHandle))
            {
                _associatedWndHandles.Remove(wndHandle);
            }
        }

        public bool ConnectedTo(IntPtr wndHandle)
        {
            return _associatedWndHandles.Contains(wndHandle);
        }

        /// <summary>
        /// Requires a client to be set, otherwise it throws NullReferenceException. Afterwards
        /// Client is null and no window is attached, while Handle stays as it was.
        /// </summary>
        public void DisposeClientPipe()
        {
            _pipeClient.ClosePipe();
            _pipeClient.Dispose();
            _pipeClient = null;
            _associatedWndHandles.Clear();
        }
    }

    public class NdaPipeHandlerCollection : List<NdaPipeHandler>
    {
        public NdaPipeHandler this[SafeFileHandle handle]
        {
            get 
            {
                foreach (NdaPipeHandler handler in this)
                {
                    // SafeFileHandle has no equality operator, so this matches only the same
                    // handle object, not another wrapper for the same OS handle.
                    if (handler.Handle == handle)
                    {
                        return handler;
                    }
                }
                return null;
            }
        }

        public NdaPipeHandler GetHandlerForWndHandle(IntPtr wndHandle)
        {
            foreach(var handler in this)
            {
                if (handler.ConnectedTo(wndHandle))
                    return handler;
            }

            return null;
        }
    }
}
