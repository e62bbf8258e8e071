using System;
using System.ComponentModel.Composition.Hosting;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using SAP.VE.FileTransfer;
using SAP.VE.FileTransfer.Interop;

// Example: the file-transfer server's download manager used in process (there is no COM under Mono).
// It serves one file on 127.0.0.1 and downloads it through the manager into a local folder.
//   mono out/FileTransferExample.exe [localFolder]
internal static class Program
{
  private static int Main(string[] args)
  {
    // Compose the container as ComServer does, from the server's own assembly (which holds the
    // http/https handlers). ComServer also scans every *.dll beside the server; that scan is left out
    // here because the shared out/ folder holds WPF assemblies that Mono cannot load.
    var container = new CompositionContainer(new AssemblyCatalog(typeof(DownloadManager).Assembly));
    CompContainer.SetContainerProvider(new CompContainerProvider(() => container));

    var manager = new DownloadManager();

    // A local HTTP server on a free loopback port, serving /hello.txt.
    var probe = new TcpListener(IPAddress.Loopback, 0);
    probe.Start();
    var port = ((IPEndPoint)probe.LocalEndpoint).Port;
    probe.Stop();
    var listener = new HttpListener();
    listener.Prefixes.Add(string.Format("http://127.0.0.1:{0}/", port));
    listener.Start();
    new Thread(() =>
    {
      var context = listener.GetContext();
      var body = Encoding.UTF8.GetBytes("Hello from the loopback server.\n");
      context.Response.StatusCode = context.Request.Url.AbsolutePath == "/hello.txt" ? 200 : 404;
      context.Response.OutputStream.Write(body, 0, body.Length);
      context.Response.Close();
    }) { IsBackground = true }.Start();

    var uri = string.Format("http://127.0.0.1:{0}/hello.txt", port);
    var localFolder = args.Length > 0 ? args[0] : Path.Combine(Path.GetTempPath(), "FileTransferExample");
    Console.WriteLine("Protocol supported: {0}", manager.IsProtocolSupported(uri));
    var task = manager.CreateDownloadTask2(uri, localFolder);
    var completed = new ManualResetEvent(false);
    task.Completed += (sender, item) => completed.Set();
    task.Start();
    completed.WaitOne(TimeSpan.FromSeconds(30));
    listener.Stop();

    Console.WriteLine("Download of {0}: {1}", uri, task.State);
    if (task.State != DownloadTaskState.Completed)
    {
      Console.WriteLine(task.ErrorMessage);
      return 1;
    }
    Console.WriteLine("Saved to {0}: {1}", task.LocalFile, File.ReadAllText(task.LocalFile).Trim());
    return 0;
  }
}
