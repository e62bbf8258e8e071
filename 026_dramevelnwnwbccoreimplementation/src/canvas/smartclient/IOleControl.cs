/*
 * OLE IOleControl as called on an embedded control. Every method returns its raw HRESULT for the
 * caller to check, and SuppressUnmanagedCodeSecurity skips the security stack walk on each call.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Security;
using System.Windows.Interop;

namespace dramevel.nw.nwbc.core.implementation.canvas.smartclient
{
    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("B196B288-BAB4-101A-B69C-00AA00341D07"), SuppressUnmanagedCodeSecurity]
    public interface IOleControl
    {
        /// <summary>
        /// CONTROLINFO goes in by reference so the control can write its accelerator table handle
        /// and count into it.
        /// </summary>
        [PreserveSig]
        int GetControlInfo([In, Out] ref CONTROLINFO pCI);

        [PreserveSig]
        int OnMnemonic([In] ref MSG pMsg);

        [PreserveSig]
        int OnAmbientPropertyChange(int dispID);

        [PreserveSig]
        int FreezeEvents(int bFreeze);
    }
}
