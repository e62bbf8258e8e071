using System.Runtime.InteropServices;

// The COM contracts of the file-transfer server (written from their callers in this part).
namespace SAP.VE.FileTransfer.Interop
{
  /// <summary>
  /// Lock count of the local server: it ends when the last lock is released.
  /// </summary>
  public interface IComServer
  {
    int Lock();
    int Unlock();
  }

  public interface IDownloadManager
  {
    bool IsProtocolSupported(string uri);
    IDownloadTaskGroup CreateDownloadTaskGroup(string name);
    IDownloadTask CreateDownloadTask(string uri, string localFolder);
  }

  public interface IDownloadManager2 : IDownloadManager
  {
    IDownloadTask2 CreateDownloadTask2(string uri, string localFolder);
  }

  /// <summary>
  /// Source interface of DownloadManager: one method per event, named as the event.
  /// </summary>
  [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
  public interface IDownloadManagerSink
  {
    void DownloadTaskGroupCreated(object sender, IDownloadTaskGroup item);
    void DownloadTaskCreated(object sender, IDownloadTask item);
    void DownloadTask2Created(object sender, IDownloadTask2 item);
  }

  public interface IDownloadTaskGroup
  {
    string Name { get; }
  }

  public enum DownloadTaskState
  {
    Created,
    Running,
    Completed,
    Failed
  }

  /// <summary>
  /// A download of one URI into a local folder. Start returns at once; Completed is raised when
  /// the task has ended, with State Completed or Failed.
  /// </summary>
  public interface IDownloadTask
  {
    DownloadTaskState State { get; }
    string ErrorMessage { get; }
    void Start();
    event DownloadTaskCompletedEventHandler Completed;
  }

  /// <summary>
  /// Also tells which file the download was written to.
  /// </summary>
  public interface IDownloadTask2 : IDownloadTask
  {
    string LocalFile { get; }
  }

  public delegate void DownloadTaskGroupCreatedEventHandler(object sender, IDownloadTaskGroup item);
  public delegate void DownloadTaskCreatedEventHandler(object sender, IDownloadTask item);
  public delegate void DownloadTask2CreatedEventHandler(object sender, IDownloadTask2 item);
  public delegate void DownloadTaskCompletedEventHandler(object sender, IDownloadTask item);
}
