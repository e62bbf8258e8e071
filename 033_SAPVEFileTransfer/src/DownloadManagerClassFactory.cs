/*
 * Acts as the COM class object for DownloadManager. CreateInstance builds a new manager and
 * returns the interface the caller asks for. LockServer passes lock and unlock requests to the
 * IComServer export of the composition container, which keeps the local server running.
 */
using System;
using System.Runtime.InteropServices;
using SAP.VE.FileTransfer.Interop;

namespace SAP.VE.FileTransfer
{
  [ComImport]
  [Guid("00000001-0000-0000-C000-000000000046")]
  [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
  internal interface IClassFactory
  {
    [PreserveSig]
    int CreateInstance(IntPtr pUnkOuter, ref Guid riid, out IntPtr ppvObject);

    [PreserveSig]
    int LockServer(bool fLock);
  }

  /// <summary>
  /// The class object COM asks for a new DownloadManager.
  /// </summary>
  internal sealed class DownloadManagerClassFactory : IClassFactory
  {
    private const int S_OK = 0;
    private const int CLASS_E_NOAGGREGATION = unchecked((int)0x80040110);

    public int CreateInstance(IntPtr pUnkOuter, ref Guid riid, out IntPtr ppvObject)
    {
      ppvObject = IntPtr.Zero;
      // Aggregation is refused: a non-null outer unknown returns CLASS_E_NOAGGREGATION, and
      // ppvObject stays zero.
      if (pUnkOuter != IntPtr.Zero)
        return CLASS_E_NOAGGREGATION;

      // The manager answers for any interface it implements (IUnknown, IDispatch, IDownloadManager, IDownloadManager2).
      IntPtr unknown = Marshal.GetIUnknownForObject(new DownloadManager());
      try
      {
        return Marshal.QueryInterface(unknown, ref riid, out ppvObject);
      }
      finally
      {
        // QueryInterface adds its own reference for the caller, so the temporary reference from
        // GetIUnknownForObject is released even when the query fails.
        Marshal.Release(unknown);
      }
    }

    public int LockServer(bool fLock)
    {
      var comServer = CompContainer.Current.GetExportedValue<IComServer>();
      if (fLock)
        comServer.Lock();
      else
        comServer.Unlock();
      return S_OK;
    }
  }
}
