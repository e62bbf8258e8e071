using System.Runtime.InteropServices;

namespace dramevel.nw.nwbc.core.implementation.canvas.smartclient
{
    /// <summary>
    /// The OLE object an ActiveX control is: its client site. Member order follows the native vtable (the first two
    /// members, the only ones the shell calls).
    /// </summary>
    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("00000112-0000-0000-C000-000000000046")]
    public interface IOleObject
    {
        void SetClientSite(IOleClientSite pClientSite);

        void GetClientSite(ref IOleClientSite ppClientSite);
    }
}
