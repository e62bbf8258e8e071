/*
 * Provides the http and https protocol handlers, which MEF exports with their scheme as metadata;
 * each task downloads one URI into a local folder. Start marks the task Running and queues
 * Download on the shared work item dispatcher. The transfer and the Completed event therefore run
 * on that background thread, one task after another. Download follows redirects in its own loop
 * and asks the imported download context about each one. It writes the response body to a file
 * named after the last segment of the path.
 */
using System;
using System.ComponentModel.Composition;
using System.IO;
using System.Net;
using SAP.VE.FileTransfer.Interop;

namespace SAP.VE.FileTransfer
{
  /// <summary>
  /// Downloads http URIs. Redirects are followed only where the download context allows them.
  /// </summary>
  [Export(typeof(IProtocolHandler))]
  [ExportMetadata("ProtocolName", "http")]
  public class HttpProtocolHandler : IProtocolHandler
  {
    [Import]
    private IDownloadContext _downloadContext = null;

    [Import]
    private IWorkItemDispatcher _workItemDispatcher = null;

    public IDownloadTask CreateDownloadTask(string uri, string localFolder)
    {
      return CreateDownloadTask2(uri, localFolder);
    }

    public IDownloadTask2 CreateDownloadTask2(string uri, string localFolder)
    {
      // new Uri throws for a relative or malformed string, so no task is created for such input.
      return new HttpDownloadTask(new Uri(uri), localFolder, _downloadContext, _workItemDispatcher);
    }
  }

  /// <summary>
  /// Inherits all of its behavior and differs only in the exported scheme, because HttpWebRequest
  /// handles both schemes.
  /// </summary>
  [Export(typeof(IProtocolHandler))]
  [ExportMetadata("ProtocolName", "https")]
  public class HttpsProtocolHandler : HttpProtocolHandler
  {
  }

  internal sealed class HttpDownloadTask : IDownloadTask2
  {
    private const int MaxRedirections = 50;

    private readonly Uri _uri;
    private readonly string _localFolder;
    private readonly IDownloadContext _downloadContext;
    private readonly IWorkItemDispatcher _workItemDispatcher;

    public HttpDownloadTask(Uri uri, string localFolder, IDownloadContext downloadContext, IWorkItemDispatcher workItemDispatcher)
    {
      _uri = uri;
      _localFolder = localFolder;
      _downloadContext = downloadContext;
      _workItemDispatcher = workItemDispatcher;
    }

    public DownloadTaskState State { get; private set; }
    public string ErrorMessage { get; private set; }
    public string LocalFile { get; private set; }

    public event DownloadTaskCompletedEventHandler Completed;

    public void Start()
    {
      State = DownloadTaskState.Running;
      _workItemDispatcher.Dispatch(Download);
    }

    private void Download()
    {
      try
      {
        var uri = _uri;
        for (var redirections = 0; ; redirections++)
        {
          var request = (HttpWebRequest)WebRequest.Create(uri);
          // Redirects are handled in the loop below so that each one can be checked against the
          // download context.
          request.AllowAutoRedirect = false;
          using (var response = (HttpWebResponse)request.GetResponse())
          {
            var location = response.Headers[HttpResponseHeader.Location];
            if ((int)response.StatusCode >= 300 && (int)response.StatusCode < 400 && location != null)
            {
              var target = new Uri(uri, location);
              // The check runs before a redirect is followed, with the count starting at 0, so 50
              // redirects are followed and the 51st one fails.
              if (redirections == MaxRedirections)
                throw new WebException(string.Format("Too many redirections from '{0}'.", _uri));
              if (!_downloadContext.IsAllowedUrlRedirection(uri.AbsoluteUri, target.AbsoluteUri))
                throw new WebException(string.Format("Redirection from '{0}' to '{1}' is not allowed.", uri, target));
              uri = target;
              continue;
            }

            // The unescaped last path segment becomes the file name, so /dl/my%20file.txt gives
            // "my file.txt". A path that ends in '/' gives an empty name, and the host name is
            // used instead.
            var fileName = Path.GetFileName(Uri.UnescapeDataString(uri.AbsolutePath));
            Directory.CreateDirectory(_localFolder);
            var localFile = Path.Combine(_localFolder, fileName.Length != 0 ? fileName : uri.Host);
            using (var source = response.GetResponseStream())
            using (var target = File.Create(localFile))
            {
              source.CopyTo(target);
            }
            LocalFile = localFile;
            State = DownloadTaskState.Completed;
          }
          break;
        }
      }
      catch (Exception ex)
      {
        // Every failure ends as Failed, with its message kept in ErrorMessage. This includes an
        // error status, which GetResponse throws as a WebException.
        ErrorMessage = ex.Message;
        State = DownloadTaskState.Failed;
        Logger.Write(LogSeverity.Error, typeof(HttpDownloadTask).Name, string.Format("Download of '{0}' failed: {1}", _uri, ex.Message));
      }
      // Completed is raised after both success and failure, on the dispatcher thread.
      DelegateHelper.Invoke(ref Completed, d => d(this, this));
    }
  }
}
