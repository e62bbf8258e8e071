/*
 * Sequential layout of the OLE FORMATETC struct, giving the clipboard format, target device,
 * aspect, item index and medium type.
 */
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace dramevel.nw.nwbc.core.implementation.canvas.smartclient
{
    [StructLayout(LayoutKind.Sequential)]
    public struct FORMATETC
    {
        public short cfFormat;
        public System.IntPtr pDVTARGETDEVICE;
        public DVASPECT dwAspect;
        public int lindex;
        public TYMED TYMED;
    }
}
