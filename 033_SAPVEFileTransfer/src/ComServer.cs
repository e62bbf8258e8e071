/*
 * Hosts an out-of-process COM server on the calling thread. Run builds a composition container,
 * registers a class factory for DownloadManager, and pumps Win32 messages until WM_QUIT arrives,
 * then tears everything down. Lock and Unlock share one reference count, and the Unlock that drops
 * it to zero posts WM_QUIT to the thread recorded at startup, which ends the loop.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;
using SAP.VE.FileTransfer.Interop;
using System.ComponentModel.Composition;
using System.ComponentModel.Composition.Hosting;

namespace SAP.VE.FileTransfer
{
  [PartCreationPolicy(CreationPolicy.Shared)]
  internal sealed class ComServer : IComServer
  {
    #region Public Methods

    public void Run()
    {
      Begin();
      RunMessageLoop();
      End();
    }

    #endregion

    #region IComServer Members

    /// <summary>
    /// COM clients may call this from other threads, so the count is changed atomically and the new
    /// value is returned.
    /// </summary>
    public int Lock()
    {
      return Interlocked.Increment(ref _lockCount);
    }

    public int Unlock()
    {
      int lockCount = Interlocked.Decrement(ref _lockCount);

      // Only the step to exactly zero stops the server. For example, going from 2 to 1 keeps it
      // running, while going from 1 to 0 ends the message loop in Run, which then calls End.
      if (lockCount == 0)
      {
        Win32.PostThreadMessage(_mainThreadId, Win32.WM_QUIT, UIntPtr.Zero, IntPtr.Zero);
      }

      return lockCount;
    }

    #endregion

    #region Private Members

    private uint _mainThreadId;
    private uint _classFactoryCookie;
    private int _lockCount;
    private Timer _gcTimer;

    /// <summary>
    /// The container must exist before the factory is registered, because DownloadManager instances
    /// read CompContainer.Current. The thread id must also be known before any Unlock can post to
    /// it.
    /// </summary>
    private void Begin()
    {
      InitializeCompositionContainer();
      InitializeThreadId();
      RegisterClassFactory();
      CreateGCTimer();
    }

    private void End()
    {
      UnregisterClassFactory();
      DestroyGCTimer();
      CompContainer.Current.GetExportedValue<IWorkItemDispatcher>().Stop();
      // This Sleep closes a potential time window between the stop of the dispatcher (which may then have pending task complete events waiting to be sent) -
      // and the shutdown of this EXE, which would destroy the underlying message loop, terminating the EXE without letting mpo queue those task complete events.
      // Side bar: The 1 second is just a wild guess, for a time span that we can be certain to be sufficient.
      Thread.Sleep(1000);
    }

    private void RunMessageLoop()
    {
      MSG msg;
      // GetMessage returns false once WM_QUIT is retrieved, so the loop ends after the final
      // Unlock.
      while (Win32.GetMessage(out msg, IntPtr.Zero, 0, 0))
      {
        Win32.TranslateMessage(ref msg);
        Win32.DispatchMessage(ref msg);
      }
    }

    private void CreateGCTimer()
    {
      // The first collection runs after 5000 ms, then every 5000 ms, on a thread-pool thread.
      _gcTimer = new System.Threading.Timer(CollectGarbage, null, 5000, 5000);
    }

    private void DestroyGCTimer()
    {
      if (_gcTimer != null)
      {
        _gcTimer.Dispose();
        _gcTimer = null;
      }
    }

    private void RegisterClassFactory()
    {
      Guid iid = typeof(IDownloadManager).GUID;
      Guid clsid = typeof(DownloadManager).GUID;
      // SUSPENDED keeps COM from handing out the factory until CoResumeClassObjects is called.
      // MULTIPLEUSE lets this one registration serve every client.
      int result = Win32.CoRegisterClassObject(ref clsid, new DownloadManagerClassFactory(), CLSCTX.LOCAL_SERVER, REGCLS.MULTIPLEUSE | REGCLS.SUSPENDED, out _classFactoryCookie);
      if (result != 0)
        throw new ApplicationException(
            string.Format("CoRegisterClassObject failed with errorcode 0x{0}",
            result.ToString("X")));
      result = Win32.CoResumeClassObjects();
      if (result != 0)
      {
        // If resuming fails, the registration is revoked before throwing, so no cookie stays
        // registered.
        if (_classFactoryCookie != 0)
        {
          Win32.CoRevokeClassObject(_classFactoryCookie);
          _classFactoryCookie = 0;
        }
        throw new ApplicationException(
            string.Format("CoResumeClassObjects failed with error 0x{0}",
            result.ToString("X")));
      }
    }

    private void UnregisterClassFactory()
    {
      if (_classFactoryCookie != 0)
      {
        Win32.CoRevokeClassObject(_classFactoryCookie);
        _classFactoryCookie = 0;
      }
    }

    private void InitializeThreadId()
    {
      _mainThreadId = Win32.GetCurrentThreadId();
    }

    private void CollectGarbage(object state)
    {
      GC.Collect();
    }

    private void InitializeCompositionContainer()
    {
      var catalog = new AggregateCatalog();
      catalog.Catalogs.Add(new AssemblyCatalog(System.Reflection.Assembly.GetExecutingAssembly()));
      catalog.Catalogs.Add(new DirectoryCatalog(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)));
      var container = new CompositionContainer(catalog);
      CompContainer.SetContainerProvider(new CompContainerProvider(() => container));
      // Compose our components
      container.ComposeParts(this);
      // Exports this running instance as IComServer, so parts that import it can call Lock and
      // Unlock.
      container.ComposeExportedValue<IComServer>(this);
    }

    #endregion
  }
}
