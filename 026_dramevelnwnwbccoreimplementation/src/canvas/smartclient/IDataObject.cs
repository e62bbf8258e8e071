/*
 * Hand-declared import of the OLE IDataObject interface. Under COM interop, the declaration order
 * of the methods has to match the native vtable after IUnknown, so reordering or inserting methods
 * would call the wrong slots. GetData and GetDataHere return their raw HRESULT. Every other method
 * has a failing HRESULT converted into a thrown exception.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace dramevel.nw.nwbc.core.implementation.canvas.smartclient
{
    [ComImport, Guid("0000010E-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IDataObject
    {
        /// <summary>
        /// With PreserveSig the caller gets the HRESULT back and must check it; a failure code
        /// throws nothing, and pmedium is then not usable.
        /// </summary>
        [PreserveSig]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        int GetData([In] ref FORMATETC pformatetcIn, out STGMEDIUM pmedium);

        [PreserveSig]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        int GetDataHere([In] ref FORMATETC pformatetc, [In, Out] ref STGMEDIUM pmedium);
        
        /// <summary>
        /// No PreserveSig here, so a format that the object cannot supply shows up as a
        /// COMException instead of a return code.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void QueryGetData([In] ref FORMATETC pformatetc);
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void GetCanonicalFormatEtc([In] ref FORMATETC pformatectIn, [Out] out FORMATETC pformatetcOut);

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void SetData([In] ref FORMATETC pformatetc, [In] ref STGMEDIUM pmedium, [In] int fRelease);

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        IEnumFORMATETC EnumFormatEtc([In] DATADIR dwDirection);

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        int DAdvise([In] ref FORMATETC pformatetc, [In] int ADVF, [In] int pAdvSink);

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void DUnadvise([In] int dwConnection);

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        IEnumSTATDATA EnumDAdvise();
    }
}
