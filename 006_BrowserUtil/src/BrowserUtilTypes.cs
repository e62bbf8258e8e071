using System;
using System.Runtime.InteropServices;

namespace BrowserUtil
{
    /// <summary>
    /// Service lookup the native browser makes on its host (the shell's browser canvas answers it).
    /// </summary>
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IServiceProvider
    {
        void RemoteQueryService(ref Guid guidService, ref Guid riid, [MarshalAs(UnmanagedType.IUnknown)] out object ppvObject);
    }

    /// <summary>
    /// Refresh levels for Refresh2.
    /// </summary>
    public enum REFRESHTYPE
    {
        REFRESH_NORMAL = 0,
        REFRESH_COMPLETELY = 3
    }

    /// <summary>
    /// Commands for ExecWB.
    /// </summary>
    public enum OLECMDID
    {
        OLECMDID_ZOOM = 19
    }

    /// <summary>
    /// Prompt options for ExecWB.
    /// </summary>
    public enum OLECMDEXECOPT
    {
        OLECMDEXECOPT_DONTPROMPTUSER = 2
    }
}
