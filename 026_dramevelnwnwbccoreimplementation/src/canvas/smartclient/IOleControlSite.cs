/*
 * OLE IOleControlSite, the container side that a control calls into about focus, accelerators,
 * coordinates and in-place activation. Every method returns its raw HRESULT without throwing, and
 * the order of the declarations must stay the same as the native vtable.
 */
using System;
using System.Runtime.InteropServices;
using static dramevel.nw.nwbc.util.win32.Native;
using System.Windows.Interop;

namespace dramevel.nw.nwbc.core.implementation.canvas.smartclient
{
    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("B196B289-BAB4-101A-B69C-00AA00341D07")]
    public interface IOleControlSite
    {
        [PreserveSig]
        int OnControlInfoChanged();

        [PreserveSig]
        int LockInPlaceActive(int fLock);

        [PreserveSig]
        int GetExtendedControl([Out, MarshalAs(UnmanagedType.IDispatch)] out object ppDisp);

        /// <summary>
        /// dwFlags chooses the direction of the conversion between HIMETRIC and container units,
        /// and both points may be written back.
        /// </summary>
        [PreserveSig]
        int TransformCoords([In, Out] POINT pPtlHimetric, [In, Out] POINT pPtfContainer, [In, Out, MarshalAs(UnmanagedType.U4)] int dwFlags);

        /// <summary>
        /// Lets the control pass a keystroke to the container first; grfModifiers carries the state
        /// of the modifier keys.
        /// </summary>
        [PreserveSig]
        int TranslateAccelerator([In] ref MSG pMsg, [In, MarshalAs(UnmanagedType.U4)] int grfModifiers);

        [PreserveSig]
        int OnFocus(int fGotFocus);

        [PreserveSig]
        int ShowPropertyFrame();
    }
}
