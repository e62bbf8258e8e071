using System;
using System.Collections.Concurrent;
using System.ComponentModel.Composition;
using System.Configuration;
using System.Threading;
using SAP.VE.FileTransfer.Interop;

namespace SAP.VE.FileTransfer
{
  /// <summary>
  /// Runs work items (downloads and their completion events) one after another on a background
  /// thread.
  /// </summary>
  public interface IWorkItemDispatcher
  {
    void Dispatch(Action workItem);

    /// <summary>
    /// Takes no more work items and waits until the queued ones have run.
    /// </summary>
    void Stop();
  }

  public interface ISettings
  {
    void Load();
  }

  /// <summary>
  /// A protocol handler plug-in, exported with the metadata ProtocolName (lower case URI scheme).
  /// </summary>
  public interface IProtocolHandler
  {
    IDownloadTask CreateDownloadTask(string uri, string localFolder);
    IDownloadTask2 CreateDownloadTask2(string uri, string localFolder);
  }

  public interface IProtocolHandlerMetadata
  {
    string ProtocolName { get; }
  }

  /// <summary>
  /// The URL redirection policy a protocol handler asks before it follows a redirect.
  /// </summary>
  public interface IDownloadContext
  {
    bool AllowAnyUrlRedirection { get; }
    bool IsAllowedUrlRedirection(string sourceUri, string targetUri);
  }

  [PartCreationPolicy(CreationPolicy.Shared)]
  [Export(typeof(IWorkItemDispatcher))]
  internal sealed class WorkItemDispatcher : IWorkItemDispatcher
  {
    private readonly BlockingCollection<Action> _workItems = new BlockingCollection<Action>();
    private readonly Thread _thread;

    public WorkItemDispatcher()
    {
      _thread = new Thread(Run) { IsBackground = true, Name = "WorkItemDispatcher" };
      _thread.Start();
    }

    public void Dispatch(Action workItem)
    {
      _workItems.Add(workItem);
    }

    public void Stop()
    {
      _workItems.CompleteAdding();
      _thread.Join();
    }

    private void Run()
    {
      foreach (var workItem in _workItems.GetConsumingEnumerable())
      {
        try
        {
          workItem();
        }
        catch (Exception ex)
        {
          Logger.Write(LogSeverity.Error, typeof(WorkItemDispatcher).Name, ex.ToString());
        }
      }
    }
  }

  /// <summary>
  /// The application settings of the server's configuration file.
  /// </summary>
  [PartCreationPolicy(CreationPolicy.Shared)]
  [Export(typeof(ISettings))]
  internal sealed class Settings : ISettings
  {
    public void Load()
    {
      // Re-read from the file on next access, so changes made while the server runs apply.
      ConfigurationManager.RefreshSection("appSettings");
    }
  }

  public class DownloadTaskGroup : IDownloadTaskGroup
  {
    public DownloadTaskGroup(string name)
    {
      Name = name;
    }

    public string Name { get; private set; }
  }

  internal static class DelegateHelper
  {
    /// <summary>
    /// Calls the handler if there is one, reading the event field once.
    /// </summary>
    public static void Invoke<T>(ref T handler, Action<T> invoke) where T : class
    {
      var current = Volatile.Read(ref handler);
      if (current != null)
        invoke(current);
    }
  }

  public enum LogSeverity
  {
    Info,
    Error
  }

  public static class Logger
  {
    public static void Write(LogSeverity severity, string source, string message)
    {
      System.Diagnostics.Trace.WriteLine(string.Format("{0}: {1}", severity, message), source);
    }
  }
}
