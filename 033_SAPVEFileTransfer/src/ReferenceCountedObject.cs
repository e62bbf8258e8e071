using System.Runtime.InteropServices;
using SAP.VE.FileTransfer.Interop;

namespace SAP.VE.FileTransfer
{
  /// <summary>
  /// Keeps the local server running while the object lives: a lock is taken when it is created and
  /// released when the object is finalized (the server's GC timer lets that happen soon after COM
  /// clients release it). Created in process, with no server exported, it holds no lock.
  /// </summary>
  [ComVisible(false)]
  public class ReferenceCountedObject
  {
    private readonly IComServer _comServer = CompContainer.Current.GetExportedValueOrDefault<IComServer>();

    public ReferenceCountedObject()
    {
      if (_comServer != null)
        _comServer.Lock();
    }

    ~ReferenceCountedObject()
    {
      if (_comServer != null)
        _comServer.Unlock();
    }
  }
}
