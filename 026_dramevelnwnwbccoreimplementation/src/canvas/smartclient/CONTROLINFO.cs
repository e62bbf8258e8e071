/*
 * Managed forms of a Win32 accelerator entry and of the OLE CONTROLINFO struct filled in by
 * IOleControl.GetControlInfo.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Interop;

namespace dramevel.nw.nwbc.core.implementation.canvas.smartclient
{
    public struct ACCEL
    {
        public byte fVirt;
        public Int16 key;
        public Int16 cmd;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct CONTROLINFO
    {
        /// <summary>
        /// cb must hold the struct's byte size before the call, as OLE requires.
        /// </summary>
        public uint cb;
        public IntPtr haccel;
        public UInt16 cAccel;
        public uint dwFlags;
    }
}
