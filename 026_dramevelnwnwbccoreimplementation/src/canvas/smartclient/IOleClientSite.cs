/*
 * Hand-declared OLE IOleClientSite, the container side that an embedded object calls back into;
 * the method order follows the native vtable, and because no method uses PreserveSig, failing
 * HRESULTs throw.
 */
using System;
using System.Runtime.InteropServices;

namespace dramevel.nw.nwbc.core.implementation.canvas.smartclient
{
    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("00000118-0000-0000-C000-000000000046")]
    public interface IOleClientSite
    {
        void SaveObject();

        void GetMoniker(uint dwAssign, uint dwWhichMoniker, [MarshalAs(UnmanagedType.Interface)] ref object ppmk);

        void GetContainer([MarshalAs(UnmanagedType.Interface)] ref object ppContainer);

        void ShowObject();

        void OnShowWindow(bool fShow);

        void RequestNewObjectLayout();
    }    
}
