using System;
using System.ComponentModel.Composition.Hosting;

namespace SAP.VE.FileTransfer
{
  /// <summary>
  /// The process-wide composition container, reached by parts that are created outside MEF (such as
  /// DownloadManager, which COM creates).
  /// </summary>
  public static class CompContainer
  {
    private static CompContainerProvider _provider;

    public static CompositionContainer Current
    {
      get
      {
        if (_provider == null)
          throw new InvalidOperationException("No composition container provider is set.");
        return _provider.Container;
      }
    }

    public static void SetContainerProvider(CompContainerProvider provider)
    {
      _provider = provider;
    }
  }

  public class CompContainerProvider
  {
    private readonly Func<CompositionContainer> _getContainer;

    public CompContainerProvider(Func<CompositionContainer> getContainer)
    {
      _getContainer = getContainer;
    }

    public CompositionContainer Container
    {
      get { return _getContainer(); }
    }
  }
}
