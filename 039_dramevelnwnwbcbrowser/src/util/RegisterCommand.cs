namespace dramevel.nw.nwbc.browser.util
{
  using System.Runtime.CompilerServices;

  using dramevel.nw.nwbc.util;
  using dramevel.nw.nwbc.util.trace;

  /// <summary>
  /// Command for registering an Event Listener.
  /// </summary>
  /// <typeparam name="S"></typeparam>
  /// <typeparam name="T"></typeparam> 
  public abstract class RegisterCommand<S,T> : IdHolder, IUndoableCommand
  {
    private S _eventSource;
    private T _eventHandler;
    private string _taskname;
    private bool _undone;

    /// <summary>
    /// Register Event Listener
    /// </summary>
    /// <param name="eventSource"></param>
    /// <param name="eventHandler"></param>
    protected abstract void Register(S eventSource, T eventHandler);

    /// <summary>
    /// Unregister Event Listener
    /// </summary>
    /// <param name="eventSource"></param>
    /// <param name="eventHandler"></param>
    protected abstract void Unregister(S eventSource, T eventHandler);

    /// <summary>
    /// Construct Register Command
    /// </summary>
    /// <param name="eventSource"></param>
    /// <param name="eventHandler"></param>
    [MethodImpl(MethodImplOptions.NoInlining)]
    protected RegisterCommand(S eventSource, T eventHandler)
	{
      // Registration runs in this base constructor, before any derived constructor body, so
      // Register must not rely on fields set there.
      _eventSource = eventSource;
      _eventHandler = eventHandler;
      _taskname = Scope.Current(2);

      // register listener task
      Do();
    } // RegisterCommand

    #region Finalizer
    /// <summary>
    /// Runs for every instance, since Dispose does not suppress finalization. Reports a leak when
    /// Undo was never called.
    /// </summary>
    ~RegisterCommand()
    {
      // we need to finalize from a thread different 
      // to the Main WPF thread.
      SystemUtil.MarkThread("Finalizer");

      if (!_undone)
      {
        LeakRecorder.ReportLeak("RegisterCommand(", _id, "): event handler not unregistered: ", _eventHandler, " from ", _taskname);
      }
      else
      {
        Log.Verbose("OK. RegisterCommand(", _id, "): event handler has been unregistered: ", _eventHandler, " from ", _taskname);
      }
    }
    #endregion

    /// <summary>
    /// Registers Filter Event handler
    /// </summary>
    public void Do()
    {
      using (new Footprint(_taskname, " Registered(", _id, "): ", _eventHandler))
      {
        Register(this._eventSource, _eventHandler);
      }
    }

    /// <summary>
    /// Unregister Filter Event handler
    /// </summary>
    public void Undo()
    {
      if (!this._undone)
      {
        // Set before Unregister, so later calls only log, even if Unregister threw.
        this._undone = true;

        using (new Footprint(null, "Unregistered(", _id, "): ", _eventHandler))
        {
          Unregister(this._eventSource, _eventHandler);
        }
      }
      else
      {
        Log.Verbose("RegisterCommand: event handler already unregistered: ", _eventHandler, " from ", _taskname);
      }
    }

    /// <summary>
    /// Dispose
    /// </summary>
    public void Dispose()
    {
      Undo();
      // Drops the references after unregistering so this command no longer keeps source or handler
      // reachable.
      _eventSource = default(S);
      _eventHandler = default(T);
    }
  } // RegisterCommand
} // namespace dramevel.nw.nwbc.browser.util
