using System;

namespace SAP.VE.FileTransfer
{
  internal static class Program
  {
    /// <summary>
    /// Started by COM as the local server of DownloadManager; runs until the last client lets go.
    /// </summary>
    [STAThread]
    private static void Main()
    {
      new ComServer().Run();
    }
  }
}
