using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Linq;
using System.Runtime.InteropServices;

using SAP.VE.FileTransfer.Interop;

namespace SAP.VE.FileTransfer
{
  /// <summary>
  /// Represents a manager for download task and download task group objects 
  /// associated with downloading files as well as queries on protocol support.
  /// </summary>
  [ComVisible(true)]
  [Guid("92C51A7D-0BF8-4F75-A0F8-B52DE79F28F0")]
  [ClassInterface(ClassInterfaceType.None)]
  [ComSourceInterfaces(typeof(IDownloadManagerSink))]
  public class DownloadManager : ReferenceCountedObject, IDownloadManager2
  {
      /// <summary>
      /// The handlers are resolved lazily; a handler is instantiated only when its Value is read.
      /// </summary>
      private readonly IEnumerable<Lazy<IProtocolHandler, IProtocolHandlerMetadata>> _protocolHandlers
      = CompContainer.Current.GetExports<IProtocolHandler, IProtocolHandlerMetadata>();

      public DownloadManager()
    {
        // Settings are loaded again on each manager creation, so every new client sees the current
        // settings.
        ISettings settings = CompContainer.Current.GetExportedValue<ISettings>();
        settings.Load();
    }

    #region Public Methods

    /// <summary>
    /// Determines whether the specified URI is supported.
    /// </summary>
    /// <param name="uri">The URI to check.</param>
    /// <returns>
    /// True if the specified URI is supported; otherwise, false.
    /// </returns>
    /// <exception cref="ArgumentException">
    /// Thrown if <paramref name="uri"/> is null or an empty string.
    /// </exception>
    public bool IsProtocolSupported(string uri)
    {
      if (string.IsNullOrEmpty(uri))
        throw new ArgumentException("The uri parameter cannot be null or an empty string.", "uri");

      // The Uri constructor throws UriFormatException for relative or malformed input rather than
      // returning false.
      var u = new Uri(uri);
      var protocolName = u.Scheme;
      // Scheme comparison is ordinal; Uri.Scheme is already lower case, so handler metadata must
      // use lower-case names.
      return _protocolHandlers.Any(h => h.Metadata.ProtocolName == protocolName);
    }

    /// <summary>
    /// Creates a new download task group.
    /// </summary>
    /// <param name="name">The name of the download task group.</param>
    /// <returns>The download task group.</returns>
    /// <remarks>This method returns immediately.</remarks>
    public IDownloadTaskGroup CreateDownloadTaskGroup(string name)
    {
      // Group creation needs no protocol handler, and the name is passed through unchecked.
      var taskGroup = new DownloadTaskGroup(name);
      FireDownloadTaskGroupCreated(taskGroup);
      return taskGroup;
    }

    /// <summary>
    /// Creates a new download task for a file.
    /// </summary>
    /// <param name="uri">The URI referencing the file to download.</param>
    /// <param name="localFolder">The local folder to store the downloaded file.</param>
    /// <returns>The download task.</returns>
    /// <remarks>This method returns immediately.</remarks>
    /// <exception cref="ArgumentException">
    /// Thrown if URI or local folder are null or an empty string.
    /// </exception>
    public IDownloadTask CreateDownloadTask(string uri, string localFolder)
    {
      if (string.IsNullOrEmpty(uri))
        throw new ArgumentException("The uri parameter cannot be null or an empty string.", "uri");

      if (string.IsNullOrEmpty(localFolder))
        throw new ArgumentException("The localFolder parameter cannot be null or an empty string.", "localFolder");

      var u = new Uri(uri);
      var protocolName = u.Scheme;
      // SingleOrDefault throws InvalidOperationException if two handlers export the same protocol
      // name.
      var protocolHandler = (from h in _protocolHandlers
                             where h.Metadata.ProtocolName == protocolName
                             select h.Value).SingleOrDefault();
      if (protocolHandler == null)
        throw new ArgumentException(string.Format("Unsupported protocol '{0}'.", protocolName), "uri");

      // Listeners are notified only after the handler has created the task, so they never see a
      // failed creation.
      var task = protocolHandler.CreateDownloadTask(uri, localFolder);
      FireDownloadTaskCreated(task);
      return task;
    }

    /// <summary>
    /// Creates a new download task for a file.
    /// </summary>
    /// <param name="uri">The URI referencing the file to download.</param>
    /// <param name="localFolder">The local folder to store the downloaded file.</param>
    /// <returns>The download task.</returns>
    /// <remarks>This method returns immediately.</remarks>
    /// <exception cref="ArgumentException">
    /// Thrown if URI or local folder are null or an empty string.
    /// </exception>
    public IDownloadTask2 CreateDownloadTask2(string uri, string localFolder)
    {
      if (string.IsNullOrEmpty(uri))
        throw new ArgumentException("The uri parameter cannot be null or an empty string.", "uri");

      if (string.IsNullOrEmpty(localFolder))
        throw new ArgumentException("The localFolder parameter cannot be null or an empty string.", "localFolder");

      var u = new Uri(uri);
      var protocolName = u.Scheme;
      var protocolHandler = (from h in _protocolHandlers
                             where h.Metadata.ProtocolName == protocolName
                             select h.Value).SingleOrDefault();
      if (protocolHandler == null)
        throw new ArgumentException(string.Format("Unsupported protocol '{0}'.", protocolName), "uri");

      // Same lookup as CreateDownloadTask, but it goes through the handler's IDownloadTask2
      // factory and raises the matching event.
      var task = protocolHandler.CreateDownloadTask2(uri, localFolder);
      FireDownloadTask2Created(task);
      return task;
    }

    #endregion

    #region Events

    public event DownloadTaskGroupCreatedEventHandler DownloadTaskGroupCreated;
    public event DownloadTaskCreatedEventHandler DownloadTaskCreated;
    public event DownloadTask2CreatedEventHandler DownloadTask2Created;

    private void FireDownloadTaskGroupCreated(IDownloadTaskGroup taskGroup)
    {
      // Events are raised synchronously on the calling thread through the shared helper.
      DelegateHelper.Invoke(ref DownloadTaskGroupCreated, d => d(this, taskGroup));
    }

    private void FireDownloadTaskCreated(IDownloadTask task)
    {
      DelegateHelper.Invoke(ref DownloadTaskCreated, d => d(this, task));
    }

    private void FireDownloadTask2Created(IDownloadTask2 task)
    {
      DelegateHelper.Invoke(ref DownloadTask2Created, d => d(this, task));
    }

    #endregion

    #region Com Registration

    /// <summary>
    /// Registers the specified type.
    /// </summary>
    /// <param name="type">The type.</param>
    [ComRegisterFunction()]
    public static void Register(Type type)
    {
        try
        {
            // Runs during assembly registration; the CLSID key is printed along with the error so
            // that registration failures are visible in console output.
            ComHelper.RegisterLocalServer(type);
        }
        catch (Exception ex)
        {
            Console.WriteLine(@"CLSID\" + type.GUID.ToString("B"));
            Console.WriteLine(ex.Message);
            throw ex;
        }
    }

    /// <summary>
    /// Unregisters the specified type.
    /// </summary>
    /// <param name="type">The type.</param>
    [ComUnregisterFunction()]
    public static void Unregister(Type type)
    {
        try
        {
            ComHelper.UnregisterLocalServer(type);
        }
        catch ( Exception ex)
        {
            Console.WriteLine(@"CLSID\" + type.GUID.ToString("B"));
            Console.WriteLine(ex.Message);
            throw ex;
        }
    }
    #endregion
  }
}
