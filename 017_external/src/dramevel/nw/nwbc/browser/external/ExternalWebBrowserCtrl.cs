/*
 * Wraps a browser engine that runs in a separate host process behind the in-process web browser
 * control interfaces, and reaches it through a COM object bound by moniker. A static pool keeps
 * spare host processes. Construction takes a matching spare or starts a new process over an
 * anonymous pipe. Dispose resets the host and returns it to the pool while there is room;
 * otherwise it disposes the host and kills the process later. Outgoing calls go through the
 * RemoteBrowser property, which probes liveness and raises InstanceCrashed on failure. Callbacks
 * arrive through a COM connection point in the On... methods, and a script injected into every
 * document routes window.open, opener and postMessage traffic through window.external into the
 * proxy and receiver bookkeeping here.
 */
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.browser_com.implementation.cookies;
using dramevel.nw.nwbc.browser.search;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.framework;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util.cache;
using dramevel.nw.nwbc.util.cookiestore;
using dramevel.nw.nwbc.util.info;
using dramevel.nw.nwbc.util.trace;
using mshtml;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Pipes;
using System.Net;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using ambit = dramevel.nw.nwbc.util.trace.ambit;
using MethodInvoker = System.Windows.Forms.MethodInvoker;

namespace dramevel.nw.nwbc.browser.external
{
  /// <summary>
  /// Each instance owns one RemoteBrowserData, meaning one host process while coupled, plus one
  /// RemoteBrowserHost window that is exposed as Control. Static state (pool, named frames,
  /// observed instances, focus requester, frame counter) is shared across all instances in the
  /// process.
  /// </summary>
  public class ExternalWebBrowserCtrl : IWindowStub, IWebBrowserCtrl, IControlWrapper, System.ComponentModel.INotifyPropertyChanged, ISearchUiHandler, IRemoteBrowserEvents, IRemoteInputGestureTransmitter, IEmulationModeHandler, IPopupResizeHandler
  {
    RemoteBrowserData _remoteBrowserData;
    RemoteBrowserHost _remoteBrowserHost;
    Dispatcher _ui;

    /// <summary>
    /// Throws when no host process could be obtained. With a debugger attached, the timeout handed
    /// to the host is 3600 instead of uiTimeout. Validate compares that timeout, so pooled hosts
    /// started without a debugger are discarded rather than reused while one is attached.
    /// </summary>
    public ExternalWebBrowserCtrl(string hostedBrowserCtrlClassName, string userAgent, int uiTimeout = 10, bool useOriginalUserAgentForStandardmodes = false)
    {
      using (new Footprint<ambit.Ambits.Browser>())
      {
        _remoteBrowserData = GetExternalBrowser(hostedBrowserCtrlClassName, userAgent, Debugger.IsAttached ? 3600 : uiTimeout);
        if (_remoteBrowserData != null)
        {
          // Couplings is reset only by the RemoteBrowserData constructor. A host taken back out of
          // the pool therefore still carries its earlier count, so hasRemoteInstancesInUiThread is
          // true for a reused host and false for a freshly started one.
          var hasRemoteInstancesInUiThread = _remoteBrowserData.Couplings > 0;
          _remoteBrowserData.Couplings++;
          _remoteBrowserHost = new RemoteBrowserHost(RemoteBrowser.MainWindowHandle, hasRemoteInstancesInUiThread);
          _remoteBrowserHost.TabIn += _remoteBrowserHost_TabIn;
          _remoteBrowserHost.SetFocus += _remoteBrowserHost_SetFocus;
          // Every BeginInvoke/Invoke in this class and the shared pulse-check timer (when this is
          // the first instance) run on the host window's dispatcher, so this must be set before
          // StartPulseCheck.
          _ui = _remoteBrowserHost.Dispatcher;
          // Registers this object as the IRemoteBrowserEvents sink, so the remote side's callbacks
          // reach the On... methods; Dispose undoes it through StopEventSink.
          StartEventSink();
          StartPulseCheck();
          // Trace level and trusted-zone security flags are copied from global settings now and
          // pushed again later by the static Update...ForRunningInstances methods. Emulation mode
          // injection, cache location and the user-agent flag are set only here.
          RemoteBrowser.SetTraceLevel((int)LogInfrastructure.TraceLevel, HttpInterceptor.Instance.TraceMode);
          RemoteBrowser.EnableEmulationModeInjection = HttpInterceptor.Instance.EmulationModeInjectionEnabled;
          RemoteBrowser.SecurityFlagsForTrustedZone = HttpInterceptor.Instance.SecurityFlagsForTrustedZone;
          RemoteBrowser.SetCacheLocation(CacheManagerFactory.CacheLocation);
          RemoteBrowser.UseOriginalUserAgentForStandardmodes = useOriginalUserAgentForStandardmodes;
        }
        else
        {
          throw new Exception("Remote Browser could not be created.");
        }
        // Produces RootWindow1, RootWindow2, ... in creation order across the process.
        // OnNewWindowRequested may later overwrite it with a script-supplied id, and frames derive
        // their ids from it with a "_frame" suffix.
        WindowName = "RootWindow" + (++__rootWindowCount);
      }
    }

    /// <summary>
    /// Returns false when the remote object is unavailable, so focus traversal treats the tab-in as
    /// not handled.
    /// </summary>
    private bool _remoteBrowserHost_TabIn(TraversalRequest request) => RemoteBrowser?.TabInto() ?? false;

    /// <summary>
    /// Keeps FocusRequested set on at most one remote browser: under the static lock the previous
    /// requester is cleared first, then this one is marked. If this instance has no remote browser,
    /// no requester is recorded.
    /// </summary>
    private void _remoteBrowserHost_SetFocus()
    {
      lock (_lastFocusRequesterLock)
      {
        if (_lastFocusRequester?.RemoteBrowser != null)
          _lastFocusRequester.RemoteBrowser.FocusRequested = false;
        if (RemoteBrowser != null)
        {
          RemoteBrowser.FocusRequested = true;
          _lastFocusRequester = this;
        }
        else
          _lastFocusRequester = null;
      }
    }

    #region Browser Pool

    /// <summary>
    /// Describes one host process: the moniker its COM object is bound by, the settings it was
    /// started with (compared by Validate before reuse), its PID for forced termination, and the
    /// lazily bound proxy.
    /// </summary>
    internal class RemoteBrowserData
    {
      internal readonly string Moniker;
      internal readonly string HostedBrowserCtrlClassName;
      internal readonly string UserAgent;
      internal readonly int UiTimeout;
      internal readonly int PID;
      /// <summary>
      /// Null until Validate binds the moniker; the RemoteBrowser property sets it back to null
      /// once a call on it throws.
      /// </summary>
      internal IRemoteBrowser RemoteBrowser = null;
      /// <summary>
      /// Incremented by each controller that takes this host, and never decremented, so the count
      /// travels with the host through the pool.
      /// </summary>
      internal int Couplings = 0;

      internal RemoteBrowserData(string moniker, string hostedBrowserCtrlClassName, string userAgent, int uiTimeout, int pid)
      {
        Moniker = moniker;
        HostedBrowserCtrlClassName = hostedBrowserCtrlClassName;
        UserAgent = userAgent;
        UiTimeout = uiTimeout;
        PID = pid;
        Couplings = 0;
      }
    }

    /// <summary>
    /// Maps a target frame name to the first instance that navigated with it (see
    /// OnTryNavigateInExistingFrame); Dispose removes an entry only if it still points to the
    /// disposing instance.
    /// </summary>
    private static Dictionary<string, ExternalWebBrowserCtrl> _namedInstances = new Dictionary<string, ExternalWebBrowserCtrl>();
    private static int __rootWindowCount = 0;
    private static object _lastFocusRequesterLock = new object();
    /// <summary>
    /// The instance whose remote browser currently has FocusRequested set; guarded by
    /// _lastFocusRequesterLock in the SetFocus handler.
    /// </summary>
    private static ExternalWebBrowserCtrl _lastFocusRequester;
    /// <summary>
    /// Spare hosts, oldest first. GetExternalBrowser, the refill task and Dispose lock on the list
    /// itself.
    /// </summary>
    private static List<RemoteBrowserData> _pooledExternalBrowsers = new List<RemoteBrowserData>();
    /// <summary>
    /// Checked only by Dispose when deciding whether to return a host; the refill in
    /// GetExternalBrowser adds a spare only when the pool is empty.
    /// </summary>
    private static int _maxBrowserPoolSize = 5;
    /// <summary>
    /// Most recent background refill; GetExternalBrowser waits on it when the pool is empty so it
    /// can take that spare instead of starting a second process at once.
    /// </summary>
    private static Task _latestBrowserCreatorTask;

    /// <summary>
    /// Works in two passes: first each pooled host is asked to dispose (binding its moniker if the
    /// proxy was never bound), then, after a fixed two-second wait, any process still found by PID
    /// is killed. GetProcessById throws for a process that has already exited, and that goes to the
    /// verbose catch, so the forced-kill warning is logged only for processes still running after
    /// the wait.
    /// </summary>
    public static void ClearBrowserPool()
    {
      if (_pooledExternalBrowsers.Count > 0)
      {
        foreach (var data in _pooledExternalBrowsers)
          try
          {
            Log.Verbose("Disposing pooled NwbcBrowserHost.exe with PID " + data.PID + ".");
            if (data.RemoteBrowser != null)
              data.RemoteBrowser.Dispose();
            else
            {
              var browser = (IRemoteBrowser)Marshal.BindToMoniker(data.Moniker);
              if (browser == null)
                Log<ambit.Ambits.Browser>.Warn("Could not bind to outdated cached RemoteBrowser Moniker: " + data.Moniker);
              else
                browser.Dispose();
            }
          }
          catch (Exception ex)
          {
            Log.Warn("Attempting to dispose NwbcBrowserHost.exe with PID " + data.PID + " : " + ex.Message);
          }
        Thread.Sleep(2000);
        foreach (var data in _pooledExternalBrowsers)
          try
          {
            var process = Process.GetProcessById(data.PID);
            process?.Kill();
            Log.Warn("NwbcBrowserHost.exe with PID " + data.PID + " hang during exit and had to be killed forcefully!");
          }
          catch (Exception ex)
          {
            Log.Verbose("Attempting to kill NwbcBrowserHost.exe with PID " + data.PID + " : " + ex.Message);
          }
      }
    }

    /// <summary>
    /// Clamps to at least one: 0 or -3 become 1, and 4 stays 4.
    /// </summary>
    public static void SetMaxBrowserPoolSize(int maxBrowserPoolSize) => _maxBrowserPoolSize = maxBrowserPoolSize > 1 ? maxBrowserPoolSize : 1;

    /// <summary>
    /// Prefers a pooled host with identical settings, otherwise starts and validates a new one;
    /// either way it then schedules a background refill. Returns null only if the new process could
    /// not be started or validated, and the constructor turns that into an exception.
    /// </summary>
    private static RemoteBrowserData GetExternalBrowser(string hostedBrowserCtrlClassName, string userAgent, int uiTimeout)
    {
      using (new Footprint<ambit.Ambits.Browser>())
      {
        RemoteBrowserData remoteBrowser = null;
        if ((_pooledExternalBrowsers.Count == 0) && (_latestBrowserCreatorTask != null))
          _latestBrowserCreatorTask.Wait();
        lock (_pooledExternalBrowsers)
        {
          // Entries are taken from the front and removed whether Validate accepts them or not;
          // rejected ones have already been disposed or killed by Validate. Example: pool [A with
          // another user agent, B matching and alive] gives A disposed and dropped, B returned,
          // pool empty.
          while ((remoteBrowser == null) && (_pooledExternalBrowsers.Count > 0))
          {
            remoteBrowser = Validate(_pooledExternalBrowsers[0], hostedBrowserCtrlClassName, userAgent, uiTimeout);
            _pooledExternalBrowsers.RemoveAt(0);
          }
        }
        if (remoteBrowser == null)
          remoteBrowser = Validate(StartExternalBrowser(hostedBrowserCtrlClassName, userAgent, uiTimeout), hostedBrowserCtrlClassName, userAgent, uiTimeout);
        // Runs after every call, including one that consumed the last spare. It starts one spare
        // host with the same settings only if the pool is still empty once it holds the lock. The
        // process start and pipe read happen inside the lock, so Dispose and other pool users wait
        // until the new host reports its moniker.
        _latestBrowserCreatorTask = Task.Run(() =>
        {
          lock (_pooledExternalBrowsers)
            if (_pooledExternalBrowsers.Count == 0)
            {
              var data = StartExternalBrowser(hostedBrowserCtrlClassName, userAgent, uiTimeout);
              if (data != null)
                _pooledExternalBrowsers.Add(data);
            }
        });
        return remoteBrowser;
      }
    }

    /// <summary>
    /// Accepts an entry only if class name, user agent and timeout all match, its proxy can be
    /// bound, and IsAlive is true. A matching host that fails any later check has its process
    /// killed by PID. A non-matching host is asked to dispose through a fresh moniker binding. Null
    /// input yields null.
    /// </summary>
    private static RemoteBrowserData Validate(RemoteBrowserData remoteBrowser, string hostedBrowserCtrlClassName, string userAgent, int uiTimeout)
    {
      if (remoteBrowser == null)
        return null;
      if ((remoteBrowser.HostedBrowserCtrlClassName == hostedBrowserCtrlClassName)
        && (remoteBrowser.UserAgent == userAgent)
        && (remoteBrowser.UiTimeout == uiTimeout))
      {
        try
        {
          if (remoteBrowser.RemoteBrowser == null)
            remoteBrowser.RemoteBrowser = (IRemoteBrowser)Marshal.BindToMoniker(remoteBrowser.Moniker);
          if (remoteBrowser.RemoteBrowser == null)
            Log<ambit.Ambits.Browser>.Error("Could not bind to RemoteBrowser Moniker: " + remoteBrowser.Moniker);
          else if (remoteBrowser.RemoteBrowser?.IsAlive == true)
            return remoteBrowser;
        }
        catch (Exception ex)
        {
          Log.Warn("Pooled NwbcBrowserHost.exe with PID " + remoteBrowser.PID + " is unavailable. Exception: " + ex.Message);
        }
        // Reached when binding threw, returned null, or IsAlive was not true; GetProcessById
        // throws for an exited process, which is only logged.
        try
        {
          var process = Process.GetProcessById(remoteBrowser.PID);
          process?.Kill();
        }
        catch (Exception ex)
        {
          Log.Verbose("Attempting to kill NwbcBrowserHost.exe with PID " + remoteBrowser.PID + " : " + ex.Message);
        }
      }
      else
      {
        try
        {
          var browser = (IRemoteBrowser)Marshal.BindToMoniker(remoteBrowser.Moniker);
          browser?.Dispose();
        }
        catch (Exception)
        {
          Log<ambit.Ambits.Browser>.Warn("Could not bind to outdated cached RemoteBrowser Moniker: " + remoteBrowser.Moniker);
        }
      }
      return null;
    }

    /// <summary>
    /// Starts the host executable with the client end of an inbound anonymous pipe and reads one
    /// line from it. That line is the moniker of the host's COM object on success, or text
    /// beginning "Exception:" on a startup failure. A failure line or a pipe read error yields
    /// null; the PID is recorded in the returned data for later kills.
    /// </summary>
    private static RemoteBrowserData StartExternalBrowser(string hostedBrowserCtrlClassName, string userAgent, int uiTimeout)
    {
      using (new Footprint<ambit.Ambits.Browser>())
      {
        string result = null;
        int pid = -1;
        using (var pipeServerStream = new AnonymousPipeServerStream(PipeDirection.In, HandleInheritability.Inheritable))
        {
          var process = new Process();
          process.StartInfo.FileName = "NwbcBrowserHost.exe";
          // The host expects this order: pipe client handle, this process's id, then class name,
          // user agent and timeout, each of the last three in double quotes.
          process.StartInfo.Arguments = pipeServerStream.GetClientHandleAsString() + " " +
                                        Process.GetCurrentProcess().Id + " \"" + hostedBrowserCtrlClassName + "\" \"" + userAgent + "\" \"" + uiTimeout + "\"";
          process.StartInfo.UseShellExecute = false;
          process.Start();
          pid = process.Id;
          // Releasing the parent's copy of the inherited client handle after the child has started
          // lets ReadLine see end-of-stream if the child exits without writing, instead of waiting
          // forever.
          pipeServerStream.DisposeLocalCopyOfClientHandle();
          try
          {
            using (var sr = new StreamReader(pipeServerStream))
              result = sr.ReadLine();
          }
          catch (IOException e)
          {
            Log.Error("Pipe read error: " + e.Message);
          }
        }
        if (result.IsSet())
        {
          // The "Exception:" prefix is stripped before logging; any other non-empty line is taken
          // as the moniker.
          if (result.StartsWith("Exception:"))
            Log<ambit.Ambits.Browser>.Error("Error in NwbcBrowserHost.exe at startup: " + result.Substring("Exception:".Length));
          else
            return new RemoteBrowserData(result, hostedBrowserCtrlClassName, userAgent, uiTimeout, pid);
        }
        return null;
      }
    }

    #endregion

    #region RemoteBrowserEvents

    IConnectionPoint connectionPoint;
    /// <summary>
    /// -1 means the sink was never advised; StopEventSink only calls Unadvise for a real cookie.
    /// </summary>
    int cookie = -1;

    /// <summary>
    /// Subscribes this object on the remote COM object's connection point for IRemoteBrowserEvents.
    /// The remote object is cast to IConnectionPointContainer without a type check.
    /// </summary>
    private void StartEventSink()
    {
      using (new Footprint<ambit.Ambits.Browser>())
        if (RemoteBrowser != null)
        {
          var cpc = RemoteBrowser as IConnectionPointContainer;
          var guid = typeof(IRemoteBrowserEvents).GUID;
          cpc.FindConnectionPoint(ref guid, out connectionPoint);
          connectionPoint.Advise(this, out cookie);
        }
    }

    /// <summary>
    /// Unadvise throws once the host object is disconnected; that exception is swallowed so Dispose
    /// can continue.
    /// </summary>
    private void StopEventSink()
    {
      using (new Footprint<ambit.Ambits.Browser>())
      {
        try
        {
          if (cookie != -1)
            connectionPoint.Unadvise(cookie);
        }
        catch
        {
          //Exception is supposed to be thrown if the object is disconnected!
        }
      }
    }

    #endregion

    #region Remote Browser Pulse Check

    /// <summary>
    /// One timer for the whole process, created by the first instance and bound to that instance's
    /// dispatcher.
    /// </summary>
    static DispatcherTimer _pulseCheck;
    /// <summary>
    /// Every live instance in the process. It is used by the pulse check, the settings updates, and
    /// External_MessagePosted to find a target window by WindowName. Dispose removes the instance.
    /// </summary>
    static List<ExternalWebBrowserCtrl> _observedInstances = new List<ExternalWebBrowserCtrl>();

    private void StartPulseCheck()
    {
      if (_pulseCheck == null)
      {
        // Every 500 ms at background priority it walks the list backwards, so RemoveAt does not
        // skip entries. Reading RemoteBrowser also runs that property's crash detection, so a host
        // that fails raises InstanceCrashed here. Entries that report IsAlive false or throw are
        // dropped from observation; disposed entries are skipped.
        _pulseCheck = new DispatcherTimer(TimeSpan.FromMilliseconds(500), DispatcherPriority.Background, (sender, evArgs) =>
        {
          lock (_observedInstances)
          {
            for (int i = _observedInstances.Count - 1; i >= 0; i--)
              if (!_observedInstances[i]._disposed)
                try
                {
                  if (_observedInstances[i].RemoteBrowser?.IsAlive == false)
                    _observedInstances.RemoveAt(i);
                }
                catch (Exception)
                {
                  _observedInstances.RemoveAt(i);
                }
          }
        }, _ui);
        _pulseCheck.Start();
      }
      _observedInstances.Add(this);
    }

    /// <summary>
    /// Pushes the current global trace level and trace mode to every non-disposed instance whose
    /// remote browser is reachable; call it after changing those settings.
    /// </summary>
    public static void UpdateTraceLevelForRunningInstances()
    {
      lock (_observedInstances)
        for (int i = _observedInstances.Count - 1; i >= 0; i--)
          if (!_observedInstances[i]._disposed)
            _observedInstances[i].RemoteBrowser?.SetTraceLevel((int)LogInfrastructure.TraceLevel, HttpInterceptor.Instance.TraceMode);
    }

    /// <summary>
    /// Same pattern for the trusted-zone security flags; instances without a reachable remote
    /// browser are left alone.
    /// </summary>
    public static void UpdateSecurityFlagsForRunningInstances()
    {
      lock (_observedInstances)
        for (int i = _observedInstances.Count - 1; i >= 0; i--)
          if (!_observedInstances[i]._disposed)
          {
            var remoteBrowser = _observedInstances[i].RemoteBrowser;
            if (remoteBrowser != null)
              remoteBrowser.SecurityFlagsForTrustedZone = HttpInterceptor.Instance.SecurityFlagsForTrustedZone;
          }
    }

    #endregion
    #region IWebBrowserCtrl

    /// <summary>
    /// HRESULT returned when an outgoing COM call is made while an input-synchronous call is being
    /// dispatched.
    /// </summary>
    const uint RPC_E_CANTCALLOUT_ININPUTSYNCCALL = 0x8001010D;

    /// <summary>
    /// Each read makes one IsAlive call to probe the COM connection. For the input-synchronous-call
    /// HRESULT, this read returns null but the proxy is kept. Any other exception clears the proxy
    /// for good, so later reads return null. If not yet disposed, InstanceCrashed is then posted to
    /// the UI dispatcher, and is logged unless DisposeRemoteInstance ran first. IsAlive returning
    /// false clears nothing.
    /// </summary>
    public IRemoteBrowser RemoteBrowser
    {
      get
      {
        try
        {
          if (_remoteBrowserData?.RemoteBrowser?.IsAlive == true)
          { }
        }
        catch (Exception e)
        {
          if (e is COMException && ((COMException)e).HResult == unchecked((int)RPC_E_CANTCALLOUT_ININPUTSYNCCALL))
          {
            Log<ambit.Ambits.Browser>.Verbose("Syncing input queue, RPC temporarily unavailable. Aborting COM call to remote browser instance.");
            return null;
          }
          _remoteBrowserData.RemoteBrowser = null;
          if (!_disposed)
          {
            if (!_disposedWhileblocked)
              Log<ambit.Ambits.Browser>.LogException(e, "Try to access remote browser instance which has probably crashed.");
            // Posted rather than invoked, so crash handlers run on the UI thread and not inside
            // this getter on whatever thread read it.
            _ui.BeginInvoke((MethodInvoker)(() => InstanceCrashed?.Invoke(this, new EventArgs())));
          }
          else
            Log<ambit.Ambits.Browser>.Verbose("Try to access remote browser instance which was already disposed. Stacktrace:\n" + e.StackTrace);
        }
        return _remoteBrowserData?.RemoteBrowser;
      }
    }

    /// <summary>
    /// Reads through _remoteBrowserData, which Dispose sets to null, so this is valid only before
    /// Dispose.
    /// </summary>
    internal string RemoteBrowserMonikerName
    {
      get
      {
        return _remoteBrowserData.Moniker;
      }
    }

    /// <summary>
    /// Each forwarding property below falls back to a fixed default when the remote browser is
    /// unavailable.
    /// </summary>
    public string BrowserEngine => RemoteBrowser?.BrowserEngine ?? "External (Disconnected)";
    public string BrowserVersion => RemoteBrowser?.BrowserVersion ?? BasicSystemInformation.InstalledInternetExplorer;
    public bool CanGoBack => RemoteBrowser?.CanGoBack ?? false;
    public bool Busy => RemoteBrowser?.Busy ?? false;
    public object Canvas { get; set; }
    public object Control => _remoteBrowserHost;

    IWebDebugTools _debugTools;
    /// <summary>
    /// DebugToolsType is expected as "AssemblyName|TypeName". Any other part count leaves the tools
    /// null, and the next read tries again. The type is created with this control as its
    /// constructor argument, then pointed at the current document. Once created, the instance is
    /// cached for the control's lifetime.
    /// </summary>
    public IWebDebugTools DebugTools
    {
      get
      {
        if (_debugTools == null)
          using (new Footprint<ambit.Ambits.Browser>("Create DebugTools."))
          {
            var debugToolsType = RemoteBrowser?.DebugToolsType?.Split('|');
            if (debugToolsType?.Length == 2)
            {
              var debugToolsAssemblyName = debugToolsType[0];
              var debugToolsClassName = debugToolsType[1];
              var type = Assembly.Load(debugToolsAssemblyName)?.GetType(debugToolsClassName);
              if (type != null)
                _debugTools = Activator.CreateInstance(type, this) as IWebDebugTools;
              if (_debugTools != null)
              {
                _debugTools.NativeDocument = Document;
                _debugTools.InvalidateDocument();
              }
            }
          }
        return _debugTools;
      }
    }

    public bool DisplayDeveloperTools { get; set; }
    public string DocumentTitle => RemoteBrowser?.DocumentTitle ?? "";

    public bool EnableElementEvents
    {
      get
      {
        return RemoteBrowser?.EnableElementEvents ?? false;
      }
      set
      {
        if (RemoteBrowser != null)
          RemoteBrowser.EnableElementEvents = value;
      }
    }

    public bool IgnoreScriptErrors
    {
      get
      {
        return RemoteBrowser?.IgnoreScriptErrors ?? false;
      }
      set
      {
        if (RemoteBrowser != null)
          RemoteBrowser.IgnoreScriptErrors = value;
      }
    }

    string _currentdocumentMonikerName = null;

    /// <summary>
    /// Rebinds the document by moniker only when the remote browser reports a different moniker
    /// name. Consecutive reads on the same page return the cached IHTMLDocument, and an empty or
    /// missing name clears it.
    /// </summary>
    internal IHTMLDocument Document
    {
      get
      {
        var nextDocumentMoniker = RemoteBrowser?.DocumentMonikerName;
        if (nextDocumentMoniker != _currentdocumentMonikerName)
        {
          _currentdocumentMonikerName = nextDocumentMoniker;
          if (nextDocumentMoniker.IsSet())
            _document = Marshal.BindToMoniker(nextDocumentMoniker) as IHTMLDocument;
          else
            _document = null;
        }
        return _document;
      }
    }

    IHTMLDocument _document = null;

    public object JavascriptObject => Document?.Script;

    public string LocationUrl => RemoteBrowser?.LocationUrl ?? "";

    IWebBrowserCtrl _opener = null;

    /// <summary>
    /// Only a change is forwarded: the remote side learns whether an opener exists, not which one.
    /// </summary>
    public IWebBrowserCtrl Opener
    {
      get
      {
        return _opener;
      }
      set
      {
        if (value != _opener)
        {
          _opener = value;
          if (RemoteBrowser != null)
            RemoteBrowser.HasOpener = _opener != null;
        }
      }
    }

    public int OpticalZoom
    {
      get
      {
        return RemoteBrowser?.OpticalZoom ?? 100;
      }
      set
      {
        Log<ambit.Ambits.Browser>.Verbose("ExternalWebBrowserCtrl: Set Optical Zoom to " + value);
        if (RemoteBrowser != null)
          RemoteBrowser.OpticalZoom = value;
      }
    }

    /// <summary>
    /// The remote side reports the state as text, for example "Complete", which Enum.Parse maps to
    /// the WinForms value. An empty or missing value maps to Uninitialized, and an unknown name
    /// makes Enum.Parse throw.
    /// </summary>
    public System.Windows.Forms.WebBrowserReadyState ReadyState
    {
      get
      {
        var readyState = RemoteBrowser?.ReadyState;
        if (!readyState.IsSet())
          return System.Windows.Forms.WebBrowserReadyState.Uninitialized;
        return (System.Windows.Forms.WebBrowserReadyState)Enum.Parse(typeof(System.Windows.Forms.WebBrowserReadyState), readyState);
      }
    }
    public SecurityEncryptionLevel SecurityLevel => RemoteBrowser?.SecurityLevel ?? SecurityEncryptionLevel.HTTP_OR_FTP;

    object _activeX;
    /// <summary>
    /// Bound once from the native browser moniker and cached; Dispose clears the cache.
    /// </summary>
    public object ActiveX
    {
      get
      {
        if (_activeX == null)
        {
          if (RemoteBrowser?.NativeBrowserMonikerName != null)
          {
            Log<ambit.Ambits.Browser>.Verbose("ExternalWebBrowserCtrl: Bind to ActiveX");
            _activeX = Marshal.BindToMoniker(RemoteBrowser.NativeBrowserMonikerName);
          }
        }
        return _activeX;
      }
    }

    public FontSize FontSize
    {
      set
      {
        if (RemoteBrowser != null)
          RemoteBrowser.FontSize = value;
      }
    }

    bool _disposed;
    /// <summary>
    /// Set by DisposeRemoteInstance so the expected failure of the next remote call is not logged
    /// as a crash.
    /// </summary>
    bool _disposedWhileblocked;

    /// <summary>
    /// Unregisters the instance from the named-frame and observed lists and tells referenced
    /// windows that this window closed. It then marks itself disposed before tearing down the event
    /// sink, host window and focus state. After that the host goes back to the pool (reset) if
    /// there is room, or is disposed, and its process is killed three seconds later if still
    /// present. References to the remote data, document and ActiveX are dropped.
    /// </summary>
    public void Dispose()
    {
      using (new Footprint<ambit.Ambits.Browser>())
      {
        lock (_namedInstances)
          if (_targetFrameName != null && _namedInstances.ContainsKey(_targetFrameName) && _namedInstances[_targetFrameName] == this)
            _namedInstances.Remove(_targetFrameName);
        lock (_observedInstances)
          _observedInstances.Remove(this);
        // Referenced windows mark their proxy for this window as closed; failures in one window do
        // not stop the others.
        foreach (var reference in ReferencedWindows.Values)
          try
          {
            reference.OnWindowClosed(WindowName);
          }
          catch (Exception) { }
        ReferencedWindows.Clear();
        // Set before the RemoteBrowser reads below, so a failing host is logged verbosely instead
        // of raising InstanceCrashed during disposal.
        _disposed = true;
        bool gotPooled = false;
        StopEventSink();
        var PID = _remoteBrowserData.PID;
        _remoteBrowserHost.TabIn -= _remoteBrowserHost_TabIn;
        _remoteBrowserHost.SetFocus -= _remoteBrowserHost_SetFocus;
        if (_lastFocusRequester == this)
          _lastFocusRequester = null;
        _tryLeavePagecompletedCallback = null;
        _remoteBrowserHost.Dispose();
        _remoteBrowserHost = null;
        // Skipped when the remote browser is already gone; such a host is neither pooled nor
        // explicitly disposed.
        if (RemoteBrowser != null)
        {
          lock (_pooledExternalBrowsers)
            if (_pooledExternalBrowsers.Count < _maxBrowserPoolSize)
            {
              _pooledExternalBrowsers.Add(_remoteBrowserData);
              gotPooled = true;
            }
          // A pooled host is only reset, so the next GetExternalBrowser can reuse the process and
          // its Couplings count.
          if (gotPooled)
            RemoteBrowser.Reset();
          else
            RemoteBrowser?.Dispose();
        }
        _remoteBrowserData = null;

        _document = null;
        _activeX = null;
        UnsubscribeEventhandlerFromWindowExternal();

        if (gotPooled)
          Log.Verbose("Put NwbcBrowserHost.exe with PID " + PID + " back into pool for later reuse.");
        else
        {
          Log.Verbose("Disposed NwbcBrowserHost.exe with PID " + PID + ".");
          // Runs on the thread pool; if the process still exists after three seconds it is killed
          // and a warning is logged. An already exited process makes GetProcessById throw, which
          // is only logged verbosely.
          Task.Delay(3000).ContinueWith((t) =>
          {
            var processKilled = false;
            try
            {
              var process = Process.GetProcessById(PID);
              process?.Kill();
              processKilled = true;
            }
            catch (Exception ex)
            {
              Log.Verbose("Attempting to kill NwbcBrowserHost.exe with PID " + PID + " : " + ex.Message);
            }
            if (processKilled)
              Log.Warn("NwbcBrowserHost.exe with PID " + PID + " hang during exit and had to be killed forcefully!");
          });
        }
      }
    }

    /// <summary>
    /// Disposes the remote object directly, bypassing the liveness probe, for a host that is
    /// blocking the UI. The flag set first silences the crash log when later reads fail, but
    /// InstanceCrashed is still raised.
    /// </summary>
    public void DisposeRemoteInstance()
    {
      Log<ambit.Ambits.Browser>.Verbose("Disposing UI-blocking instance of external browser.");
      try
      {
        _disposedWhileblocked = true;
        _remoteBrowserData?.RemoteBrowser?.Dispose();
      }
      catch
      {
        // might be an exception because the remote call will be terminated surely at this point
      }
    }

    /// <summary>
    /// Returns a failed JavascriptResponse instead of null when the remote browser is unavailable;
    /// exceptions from the remote call propagate to the caller.
    /// </summary>
    public IJavascriptResponse EvaluateScript(string name, object[] parameters)
    {
      Log<ambit.Ambits.Browser>.Verbose("ExternalWebBrowserCtrl: Call of EvaluateScript()");
      var response = RemoteBrowser?.EvaluateScript(name, parameters);
      if (response == null)
        response = new JavascriptResponse(false, "Remote browser instance destroyed.");
      return response;
    }

    /// <summary>
    /// Runs the synchronous remote call on the thread pool. Any exception becomes a failed
    /// response: the generic "destroyed" text after Dispose, otherwise the exception message and
    /// stack trace.
    /// </summary>
    public Task<IJavascriptResponse> EvaluateScriptAsync(string name, object[] parameters)
    {
      Log<ambit.Ambits.Browser>.Verbose("ExternalWebBrowserCtrl: Call of EvaluateScriptAsync()");
      return Task.Run<IJavascriptResponse>(() =>
      {
        try
        {
          var response = RemoteBrowser?.EvaluateScript(name, parameters);
          if (response == null)
            response = new JavascriptResponse(false, "Remote browser instance destroyed.");
          return response;
        }
        catch (Exception ex)
        {
          return new JavascriptResponse(false, _disposed ? "Remote browser instance destroyed." : ex.Message + "\n" + ex.StackTrace);
        }
      });
    }

    public void ExecuteScript(string script)
    {
      Log<ambit.Ambits.Browser>.Verbose("ExternalWebBrowserCtrl: Call of ExecuteScript()");
      RemoteBrowser?.ExecuteScript(script);
    }

    /// <summary>
    /// The text is fetched synchronously on the calling thread; the returned task only hands over
    /// the result. Failures give an empty string.
    /// </summary>
    public Task<string> GetDocumentTextAsync()
    {
      Log<ambit.Ambits.Browser>.Verbose("ExternalWebBrowserCtrl: Call of GetDocumentTextAsync()");
      var documentText = "";
      try { documentText = RemoteBrowser?.GetDocumentText() ?? ""; }
      catch (Exception) { }
      return Task.Run<string>(() => documentText);
    }

    public IJavascriptResponse InvokeJsObjectMethod(object jsObject, string methodName, object[] methodParams)
    {
      Log<ambit.Ambits.Browser>.Verbose("ExternalWebBrowserCtrl: Call of InvokeJsObjectMethod()");
      var response = RemoteBrowser?.InvokeJsObjectMethod(jsObject, methodName, methodParams);
      if (response == null)
        response = new JavascriptResponse(false, "Remote browser instance destroyed.");
      return response;
    }

    public void Navigate(INavigateData navData)
    {
      Log<ambit.Ambits.Browser>.Verbose("ExternalWebBrowserCtrl: Call of Navigate()");
      RemoteBrowser?.Navigate(navData);
    }

    public void Navigate(string urlString)
    {
      Log<ambit.Ambits.Browser>.Verbose("ExternalWebBrowserCtrl: Call of Navigate()");
      RemoteBrowser?.Navigate(urlString);
    }

    bool _refreshing = false;

    /// <summary>
    /// The flag makes the next ScriptObjectAvailable re-point the debug tools at the new document.
    /// </summary>
    public void Refresh(bool completely)
    {
      Log<ambit.Ambits.Browser>.Verbose("ExternalWebBrowserCtrl: Call of Refresh()");
      _refreshing = true;
      RemoteBrowser?.Refresh(completely);
    }

    public void Back()
    {
      Log<ambit.Ambits.Browser>.Verbose("ExternalWebBrowserCtrl: Call of Back()");
      RemoteBrowser?.Back();
    }

    /// <summary>
    /// Only read by SetExternal, so it has to be set before SetExternal to reach the
    /// window.external object.
    /// </summary>
    public object OpenerProxy { private get; set; }

    object _lastSetWindowExternal;

    /// <summary>
    /// Replaces the object the page sees as window.external. The previous object's handlers are
    /// removed first. Null is replaced by a new EmptyWindowExternal. Handlers are attached only
    /// when the object is an EmptyWindowExternal or an IWindowExternal, so other objects are passed
    /// through without any window-communication events reaching this control.
    /// </summary>
    public void SetExternal(object windowExternal)
    {
      Log<ambit.Ambits.Browser>.Verbose("ExternalWebBrowserCtrl: Call of SetExternal()");
      UnsubscribeEventhandlerFromWindowExternal();
      if (windowExternal == null)
      {
        var href = new EmptyWindowExternal();
        RemoteBrowser?.SetExternal(href);
        _lastSetWindowExternal = href;
        href.ScriptObjectAvailable += External_ScriptObjectAvailable;
        href.WindowOpening += External_WindowOpening;
        href.PopupResize += External_PopupResize;
        href.MessagePosted += External_MessagePosted;
        href.MessageReceiverRegistered += External_MessageReceiverRegistered;
        href.WindowProxyRequested += External_WindowProxyRequested;
        href.SetOpenerProxy(OpenerProxy);
      }
      else
      {
        RemoteBrowser?.SetExternal(windowExternal);
        _lastSetWindowExternal = windowExternal;
        if (windowExternal is IWindowExternal)
        {
          var iWindowExternal = (IWindowExternal)windowExternal;
          iWindowExternal.ScriptObjectAvailable += External_ScriptObjectAvailable;
          iWindowExternal.WindowOpening += External_WindowOpening;
          iWindowExternal.PopupResize += External_PopupResize;
          iWindowExternal.MessagePosted += External_MessagePosted;
          iWindowExternal.MessageReceiverRegistered += External_MessageReceiverRegistered;
          iWindowExternal.WindowProxyRequested += External_WindowProxyRequested;
          iWindowExternal.SetOpenerProxy(OpenerProxy);
        }
      }
    }

    /// <summary>
    /// Detaches the six handlers attached by SetExternal from whatever object was set last; also
    /// called from Dispose.
    /// </summary>
    private void UnsubscribeEventhandlerFromWindowExternal()
    {
      if (_lastSetWindowExternal != null)
      {
        if (_lastSetWindowExternal is IWindowExternal)
        {
          var iWindowExternal = (IWindowExternal)_lastSetWindowExternal;
          iWindowExternal.ScriptObjectAvailable -= External_ScriptObjectAvailable;
          iWindowExternal.WindowOpening -= External_WindowOpening;
          iWindowExternal.PopupResize -= External_PopupResize;
          iWindowExternal.MessagePosted -= External_MessagePosted;
          iWindowExternal.MessageReceiverRegistered -= External_MessageReceiverRegistered;
          iWindowExternal.WindowProxyRequested -= External_WindowProxyRequested;
        }
        else if (_lastSetWindowExternal is EmptyWindowExternal)
        {
          var emptyWindowExternal = (EmptyWindowExternal)_lastSetWindowExternal;
          emptyWindowExternal.ScriptObjectAvailable -= External_ScriptObjectAvailable;
          emptyWindowExternal.WindowOpening -= External_WindowOpening;
          emptyWindowExternal.PopupResize -= External_PopupResize;
          emptyWindowExternal.MessagePosted -= External_MessagePosted;
          emptyWindowExternal.MessageReceiverRegistered -= External_MessageReceiverRegistered;
          emptyWindowExternal.WindowProxyRequested -= External_WindowProxyRequested;
        }
        _lastSetWindowExternal = null;
      }
    }

    /// <summary>
    /// Script message receivers keyed by window id (the top window and its frames); cleared on each
    /// top-level page load.
    /// </summary>
    Dictionary<string, object> _messageReceivers = new Dictionary<string, object>();
    /// <summary>
    /// Proxies handed to scripts for windows in other controls, keyed by window name, so repeated
    /// requests return the same object.
    /// </summary>
    Dictionary<string, WindowProxy> _windowProxies = new Dictionary<string, WindowProxy>();
    /// <summary>
    /// COM-visible object given to scripts for a window hosted by another IWindowStub; its methods
    /// forward to that stub together with the window name.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class WindowProxy : IWindowProxy
    {
      IWindowStub _stub;
      string _name;
      bool _closed;
      Location _location;

      public string name { get { return _name; } }
      public bool closed { get { return _closed; } }
      public ILocation location { get { return _location; } }

      /// <summary>
      /// All window-hierarchy properties return the proxy itself, so scripts see it as a top-level
      /// window.
      /// </summary>
      public IWindowProxy parent { get { return this; } }
      public IWindowProxy self { get { return this; } }
      public IWindowProxy top { get { return this; } }
      public IWindowProxy window { get { return this; } }

      public void blur() { _stub.ExecuteWindowMethod("blur", name); }
      public void close() { _stub.ExecuteWindowMethod("close", name); }
      public void focus() { _stub.ExecuteWindowMethod("focus", name); }
      internal void reload() { _stub.ExecuteWindowMethod("reload", name); }
      internal void setLocationUrl(string url, bool noHistory) { _stub.SetLocationUrl(url, noHistory, name); }
      internal void setClosed() { _closed = true; }
      public void postMessageInternal(string messageAsJson, string targetOrigin, string origin, string sourceWindowName)
      {
        _stub.PostMessage(messageAsJson, targetOrigin, origin, sourceWindowName, name);
      }

      /// <summary>
      /// Reads the stub's current URL if the stub is an IWebBrowserCtrl; any failure, including the
      /// cast, leaves the location at about:blank.
      /// </summary>
      public WindowProxy(string windowName, IWindowStub stub, string openerLocation)
      {
        _name = windowName;
        _stub = stub;
        _location = new Location(this, openerLocation);
        if (_stub != null)
          try { _location.update(((IWebBrowserCtrl)_stub).LocationUrl); }
          catch (Exception) { }
      }
    }

    /// <summary>
    /// COM-visible location object for a WindowProxy. Setters rebuild the URL from the current one
    /// and navigate through apply, which sends it to the owner's stub; update only mirrors URLs
    /// reported from the other side.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class Location : ILocation
    {
      public string href
      {
        get
        {
          return _uri.AbsoluteUri;
        }
        set
        {
          apply(value, false);
        }
      }

      /// <summary>
      /// Always an empty array; assignments are ignored.
      /// </summary>
      public string[] ancestorOrigins
      {
        get
        {
          return new string[0];
        }
        set
        {
        }
      }

      /// <summary>
      /// The value is a scheme without colon. Example: current scheme "http", value "https": the
      /// current URL minus its first four characters, "://host/path", is appended to "https". Empty
      /// values and the same scheme do nothing.
      /// </summary>
      public string protocol
      {
        get
        {
          return _uri.Scheme;
        }
        set
        {
          if (value.IsSet())
          {
            var currentProtocol = _uri.Scheme;
            if (currentProtocol != value)
              assign(value + _uri.AbsoluteUri.Substring(currentProtocol.Length));
          }
        }
      }

      /// <summary>
      /// Replaces host and port together by cutting the URL after its authority part and inserting
      /// the new authority between the scheme and the rest.
      /// </summary>
      public string host
      {
        get
        {
          return _uri.Authority;
        }
        set
        {
          if (value.IsSet())
            if (_uri.Authority != value)
            {
              var url = _uri.Scheme + "://" + value + _uri.AbsoluteUri.Substring(_uri.GetLeftPart(UriPartial.Authority).Length);
              assign(url);
            }
        }
      }

      /// <summary>
      /// Compared as text against the numeric port, so the default port counts as set ("80" for
      /// http). The host is kept and the path, query and fragment are appended after the new port.
      /// </summary>
      public string port
      {
        get
        {
          return _uri.Port + "" ?? "";
        }
        set
        {
          if (value.IsSet())
            if ((_uri.Port + "" ?? "") != value)
            {
              var url = _uri.Scheme + "://" + _uri.Host + ":" + value + _uri.AbsoluteUri.Substring(_uri.GetLeftPart(UriPartial.Authority).Length);
              assign(url);
            }
        }
      }

      /// <summary>
      /// Unlike host, this keeps an explicit non-default port and changes only the host name.
      /// </summary>
      public string hostname
      {
        get
        {
          return _uri.Host;
        }
        set
        {
          if (value.IsSet())
            if (_uri.Host != value)
            {
              var url = _uri.Scheme + "://" + value + (_uri.IsDefaultPort ? "" : ":" + _uri.Port) + _uri.AbsoluteUri.Substring(_uri.GetLeftPart(UriPartial.Authority).Length);
              assign(url);
            }
        }
      }

      /// <summary>
      /// Normalises to a leading slash: "a/b" becomes "/a/b", and empty becomes "/". Query and
      /// fragment after the path are kept.
      /// </summary>
      public string pathname
      {
        get
        {
          return _uri.AbsolutePath;
        }
        set
        {
          var newPath = value.IsSet() ? (value.StartsWith("/") ? "" : "/") + value : "/";
          var currentPath = _uri.AbsolutePath;
          if (currentPath != newPath)
          {
            var url = _uri.GetLeftPart(UriPartial.Authority) + newPath + _uri.AbsoluteUri.Substring(_uri.GetLeftPart(UriPartial.Path).Length);
            assign(url);
          }
        }
      }

      /// <summary>
      /// Normalises to a leading "?": "x=1" becomes "?x=1"; empty removes the query. The fragment
      /// after the query is kept.
      /// </summary>
      public string search
      {
        get
        {
          return _uri.Query;
        }
        set
        {
          var currentQuery = _uri.Query;
          var newQuery = value.IsSet() ? (value.StartsWith("?") ? "" : "?") + value : "";
          if (currentQuery != newQuery)
          {
            var url = _uri.GetLeftPart(UriPartial.Path) + (newQuery.IsSet() ? newQuery : "") + _uri.AbsoluteUri.Substring(_uri.GetLeftPart(UriPartial.Query).Length);
            assign(url);
          }
        }
      }

      /// <summary>
      /// Uses the last '#' in the absolute URL; an index of 0 is treated as no fragment.
      /// </summary>
      public string hash
      {
        get
        {
          var hashIndex = _uri.AbsoluteUri.LastIndexOf('#');
          if (hashIndex > 0)
            return _uri.AbsoluteUri.Substring(hashIndex);
          return "";
        }
        // Normalises to a leading "#"; empty removes the fragment. Example: "p#a" set to "b"
        // becomes "p#b".
        set
        {
          var currentRef = "";
          var oldHasIndex = _uri.AbsoluteUri.LastIndexOf('#');
          if (oldHasIndex > 0)
            currentRef = _uri.AbsoluteUri.Substring(oldHasIndex);
          var newRef = value.IsSet() ? (value.StartsWith("#") ? "" : "#") + value : "";
          if (currentRef != newRef)
          {
            var url = (oldHasIndex > 0 ? _uri.AbsoluteUri.Substring(0, oldHasIndex) : _uri.AbsoluteUri) + newRef;
            assign(url);
          }
        }
      }

      public string origin
      {
        get
        {
          return _uri.GetLeftPart(UriPartial.Authority);
        }
      }



      public void assign(string url)
      {
        apply(url, false);
      }

      public void reload()
      {
        _owner.reload();
      }

      public void replace(string url)
      {
        apply(url, true);
      }

      /// <summary>
      /// Absolute URLs are taken as given; anything else is resolved against the opener's location.
      /// If both parses fail, nothing changes and no navigation is sent. On success the local URL
      /// is updated before the owner is told.
      /// </summary>
      private void apply(string url, bool noHistory)
      {
        Uri uri = null;
        if (!Uri.TryCreate(url, UriKind.Absolute, out uri))
          Uri.TryCreate(_openerLocation, url, out uri);
        if (uri != null)
        {
          _uri = uri;
          _owner.setLocationUrl(_uri.AbsoluteUri, noHistory);
        }
      }

      /// <summary>
      /// Mirrors a URL reported from the other window without navigating; non-absolute URLs are
      /// ignored.
      /// </summary>
      internal void update(string url)
      {
        Uri uri;
        if (Uri.TryCreate(url, UriKind.Absolute, out uri))
          _uri = uri;
      }

      public string toString()
      {
        return _uri.AbsoluteUri;
      }

      /// <summary>
      /// Stays about:blank until update or apply succeeds.
      /// </summary>
      Uri _uri = new Uri("about:blank");

      WindowProxy _owner;
      Uri _openerLocation;

      /// <summary>
      /// The opener location must be an absolute URI string, since new Uri throws otherwise.
      /// </summary>
      public Location(WindowProxy owner, string openerLocation)
      {
        _owner = owner;
        _openerLocation = new Uri(openerLocation);
      }
    }

    /// <summary>
    /// Static, so frame ids stay unique across all instances in the process.
    /// </summary>
    static int frameCounter = 0;

    /// <summary>
    /// Delivers a message to a window of this control by calling dispatchMessage on the registered
    /// script receiver. The argument order matches the injected
    /// MessageReceiver.dispatchMessage(message, targetOrigin, origin, sourceWindowId). Failures
    /// from script are logged, and an unknown target is only warned about.
    /// </summary>
    public void PostJsMessage(object message, string targetOrigin, string targetWindowId, string origin, string sourceWindowId)
    {
      using (new Footprint<ambit.Ambits.Browser>(null, ", message=", message, ", targetOrigin=", targetOrigin, ", targetWindowId=", targetWindowId, ", origin=", origin, ", sourceWindowId=", sourceWindowId, ", parentWindowId=" + WindowName))
      {
        // "opener" is resolved through the mapping recorded in OnNewWindowRequested from the
        // sender's window id to its opener's id.
        if (targetWindowId == "opener" && _openerIds.ContainsKey(sourceWindowId))
          targetWindowId = _openerIds[sourceWindowId];
        if (_messageReceivers.ContainsKey(targetWindowId))
        {
          try
          {
            var receiverObj = _messageReceivers[targetWindowId];
            var type = receiverObj.GetType();
            type.InvokeMember("dispatchMessage", BindingFlags.InvokeMethod, null, receiverObj, new object[] { message, targetOrigin, origin, sourceWindowId });
          }
          catch (Exception ex)
          {
            Log<ambit.Ambits.Browser>.LogException(ex, "Dispatch message to targetWindowId '" + targetWindowId + "'.");
          }
        }
        else
          Log<ambit.Ambits.Browser>.Warn("Window.postMessage: No MessageReceiver found for targetWindowId '" + targetWindowId + "'.");
      }
    }

    /// <summary>
    /// Returns a cached proxy or creates one only for windows in ReferencedWindows; otherwise the
    /// request is left unanswered and the script's nwbcCreateWindowProxy receives null.
    /// </summary>
    private void External_WindowProxyRequested(object sender, IWindowProxyRequestedEventArgs e)
    {
      if (e.WindowName.IsSet())
      {
        if (_windowProxies.ContainsKey(e.WindowName))
          e.WindowProxy = _windowProxies[e.WindowName];
        else if (ReferencedWindows.ContainsKey(e.WindowName))
        {
          var windowProxy = new WindowProxy(e.WindowName, ReferencedWindows[e.WindowName], e.OpenerLocation);
          _windowProxies.Add(e.WindowName, windowProxy);
          e.WindowProxy = windowProxy;
        }
      }
    }

    /// <summary>
    /// Dictionary.Add throws for a window id that is already registered. Top-level loads clear the
    /// receivers first and frame ids use a process-wide counter, which keeps ids distinct.
    /// Referenced windows are then told the window's new location.
    /// </summary>
    private void External_MessageReceiverRegistered(object sender, IMessageReceiverRegisteredEventArgs e)
    {
      using (new Footprint<ambit.Ambits.Browser>(null, ", WindowId=", e.WindowId, ", CurrentLocation=", e.CurrentLocation))
      {
        _messageReceivers.Add(e.WindowId, e.Receiver);
        foreach (var windowRef in ReferencedWindows.Values)
          windowRef.OnLocationChanged(e.CurrentLocation, e.WindowId);
      }
    }

    /// <summary>
    /// Normalises the sender's origin, then finds the target. For "opener" the target is the opener
    /// control. For other ids it is the observed instance whose WindowName matches the id without
    /// its frame suffix. If none is found, it falls back to referenced windows by id, and then to
    /// the referenced opener.
    /// </summary>
    private void External_MessagePosted(object sender, IMessagePostedEventArgs e)
    {
      using (new Footprint<ambit.Ambits.Browser>(null, ", targetWindowId=", e.TargetWindowId, ", message=", e.Message, ", targetOrigin=", e.TargetOrigin, ", sourceWindowId=" + e.SourceWindowId))
      {
        var origin = e.Origin;
        if (origin.IsSet() && Uri.TryCreate(origin, UriKind.Absolute, out Uri r))
        {
          var portlessOrigin = r.Scheme + "://" + r.Host;
          var originWithPort = portlessOrigin + ":" + r.Port;
          if (origin.StartsWith(originWithPort))
            origin = originWithPort;
          else if (origin.StartsWith(portlessOrigin))
            origin = portlessOrigin;
        }
        ExternalWebBrowserCtrl target = null;
        if (e.TargetWindowId == "opener")
        {
          if (_opener is ExternalWebBrowserCtrl)
            target = (ExternalWebBrowserCtrl)_opener;
        }
        else
        {
          // Frame ids look like "RootWindow3_frame7"; cutting at "_frame" gives the owning
          // control's WindowName. The full id is still passed on so the target finds the frame's
          // own receiver.
          var targetWindowId = e.TargetWindowId;
          var frameIndex = targetWindowId.IndexOf("_frame");
          if (frameIndex > 0)
            targetWindowId = targetWindowId.Substring(0, frameIndex);
          lock (_observedInstances)
          {
            foreach (var instance in _observedInstances)
              if (instance.WindowName == targetWindowId)
              {
                target = instance;
                break;
              }
          }
        }
        if (target != null)
          target.PostJsMessage(e.Message, e.TargetOrigin, e.TargetWindowId, origin, e.SourceWindowId);
        else if (ReferencedWindows.ContainsKey(e.TargetWindowId))
          ReferencedWindows[e.TargetWindowId].PostMessage((string)e.Message, e.TargetOrigin, origin, e.SourceWindowId, e.TargetWindowId);
        else if (e.TargetWindowId == "opener" && OpenerName.IsSet() && ReferencedWindows.ContainsKey(OpenerName))
          ReferencedWindows[OpenerName].PostMessage((string)e.Message, e.TargetOrigin, origin, e.SourceWindowId, OpenerName);
        else
          Log<ambit.Ambits.Browser>.Warn("Window.postMessage: No ExternalWebBrowserCtrl found for targetWindowId '" + e.TargetWindowId + "'.");
      }
    }

    /// <summary>
    /// Called from the injected window.open before it opens the window. The values wait here until
    /// the next OnNewWindowRequested consumes and clears them.
    /// </summary>
    private void External_WindowOpening(object sender, IWindowOpeningEventArgs e)
    {
      using (new Footprint<ambit.Ambits.Browser>(null, ", windowId=", e.WindowId, ", openerWindowId=", e.OpenerWindowId, ", features=", e.Features))
      {
        _newWindowFeatures = e.Features;
        _newWindowId = e.WindowId;
        _newWindowOpenerId = e.OpenerWindowId;
        _newWindowOpenerProxy = e.OpenerProxy;
      }
    }

    private void External_PopupResize(object sender, IPopupResizeEventArgs e)
    {
      using (new Footprint<ambit.Ambits.Browser>(null, ", Width=", e.Width, ", Height=", e.Height))
        PopupResize?.Invoke(this, e);
    }

    /// <summary>
    /// Backslashes are doubled first so that backslashes added by the later replacements are not
    /// doubled again. Example: a'b becomes a\'b. Null stays null.
    /// </summary>
    private static string EscapeJsString(string value)
    {
      return value?.Replace("\\", "\\\\").Replace("'", "\\'").Replace("\"", "\\\"").Replace("\r", "\\r").Replace("\n", "\\n");
    }

    /// <summary>
    /// Supplies the script to run in each new document. It assigns window.Id: the control's
    /// WindowName for the top level, or WindowName plus "_frame" and the next counter value for a
    /// frame. It then adds the wrapper script and, at top level, replaces window.opener with a
    /// proxy for OpenerName. A top-level load clears the message receivers and sets the emulation
    /// mode to "IE=" plus the document mode.
    /// </summary>
    private void External_ScriptObjectAvailable(object sender, IScriptObjectAvailableEventArgs args)
    {
      using (new Footprint<ambit.Ambits.Browser>(null, ", url=", args.Url, ", topLevel=", args.TopLevel, ", documentMode=", args.DocumentMode))
      {
        string windowid = WindowName;
        if (args.TopLevel)
        {
          _messageReceivers.Clear();
          if (RemoteBrowser != null)
            RemoteBrowser.EmulationMode = "IE=" + args.DocumentMode;
        }
        else
          windowid += "_frame" + (++frameCounter);
        ScriptObjectAvailable?.Invoke(this, args);
        var script = "window.Id = '" + EscapeJsString(windowid) + "';\n" + InjectWrappersScript;
        if (OpenerName.IsSet() && args.TopLevel)
          script += "window.opener = nwbcCreateWindowProxy(\"" + EscapeJsString(OpenerName) + "\");";

        args.ScriptToExecuteInScope = script;

        // Consumes the flag set by Refresh; the debug tools rebind on the UI thread because
        // Document performs COM binding.
        if (_refreshing)
        {
          if (_debugTools != null)
            _ui.BeginInvoke((MethodInvoker)(() =>
            {
              _debugTools.NativeDocument = Document;
              _debugTools.InvalidateDocument();
            }));
          _refreshing = false;
        }
      }
    }

    public void Stop()
    {
      Log<ambit.Ambits.Browser>.Verbose("ExternalWebBrowserCtrl: Call of Stop()");
      RemoteBrowser?.Stop();
    }

    Action<bool> _tryLeavePagecompletedCallback = null;

    /// <summary>
    /// The callback is called at once with true when no remote browser is available. Otherwise it
    /// is stored and called later on the UI thread by OnTryLeaveComplete. Dispose drops a pending
    /// callback.
    /// </summary>
    public void TryLeavePage(Action<bool> completedCallback)
    {
      Log<ambit.Ambits.Browser>.Verbose("ExternalWebBrowserCtrl: Call of TryLeavePage()");
      if (RemoteBrowser == null)
      {
        completedCallback(true);
        return;
      }
      _tryLeavePagecompletedCallback = completedCallback;
      RemoteBrowser?.TryLeavePage();
    }

    #endregion

    #region IWebBrowserCtrl Events

    /// <summary>
    /// These are raised by the On... callbacks below. Handlers run on different threads depending
    /// on the callback: some are invoked directly on the incoming COM call, some are posted to the
    /// UI dispatcher, and DomContentLoaded runs on the thread pool.
    /// </summary>
    public event EventHandler<IBasicAuthenticationRequestedEventArgs> BasicAuthenticationRequested;
    public event EventHandler<ICancellableEventArgs> Closing;
    public event EventHandler<IDomContentLoadedEventArgs> DomContentLoaded;
    public event EventHandler<IWebResourceEventArgs> FaviconUrlChanged;
    public event EventHandler<EventArgs> UserInteraction;
    public event EventHandler<IFileDownloadEventArgs> FileDownload;
    public event EventHandler<EventArgs> InstanceCrashed;
    public event EventHandler<IWebResourceEventArgs> NavigationCompleted;
    public event EventHandler<INavigationFailedEventArgs> NavigationFailed;
    public event EventHandler<INavigationStartingEventArgs> NavigationStarting;
    public event EventHandler<INewWindowRequestedEventArgs> NewWindowRequested;
    public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
    public event EventHandler<IWebResourceEventArgs> ScriptObjectAvailable;
    public event EventHandler<EventArgs> UserNewWindow;
    public event EventHandler<IRefreshEventArgs> UserRefresh;
    public event EventHandler<InputGestureEventArgs> RemoteInputGesture;

    /// <summary>
    /// Blocks on the UI dispatcher and returns whether WPF focus moved out of the host window in
    /// the given direction; false once the host is disposed.
    /// </summary>
    public bool OnTabOut(bool forward)
    {
      return _ui.Invoke(() => _remoteBrowserHost?.MoveFocus(new TraversalRequest(forward ? FocusNavigationDirection.Next : FocusNavigationDirection.Previous)) ?? false);
    }

    /// <summary>
    /// Translates WinForms modifier flags into WPF ModifierKeys and raises RemoteInputGesture.
    /// KeyGesture throws NotSupportedException for key and modifier combinations it does not
    /// accept, such as most plain keys without a modifier, and those gestures are dropped.
    /// </summary>
    public void OnKeyGesture(System.Windows.Forms.Keys key, System.Windows.Forms.Keys modifiers)
    {
      var wpfModifiers = ModifierKeys.None;
      if (modifiers.HasFlag(System.Windows.Forms.Keys.Alt)) wpfModifiers |= ModifierKeys.Alt;
      if (modifiers.HasFlag(System.Windows.Forms.Keys.Control)) wpfModifiers |= ModifierKeys.Control;
      if (modifiers.HasFlag(System.Windows.Forms.Keys.Shift)) wpfModifiers |= ModifierKeys.Shift;


      try
      {
        var keyGesture = new KeyGesture(KeyInterop.KeyFromVirtualKey((int)key), wpfModifiers);
        var args = new InputGestureEventArgs { InputGesture = keyGesture };
        RemoteInputGesture?.Invoke(this, args);
      }
      catch (NotSupportedException) { }
    }

    public event EventHandler<EventArgs> UiBlocked;
    public event EventHandler<EventArgs> UiUnblocked;
    public event EventHandler<EventArgs> MenuShortcut;

    public event EventHandler<IResourceDownloadEventArgs> ResourceDownloadStarting;
    public event EventHandler<IResourceDownloadEventArgs> ResourceDownloaded;

    public event EventHandler<ITabOutEventArgs> UserTabOut;
    public event EventHandler<IOpenUrlWithTargetDispositionEventArgs> OpenUrlWithTargetDisposition;
    public event EventHandler<ICertificateIssueEventArgs> CertificateIssue;
    public event EventHandler<EventArgs> JsBeforeUnload;

    public void OnUserInteraction()
    {
      UserInteraction?.Invoke(this, new EventArgs());
    }

    public void OnFaviconUrlChanged(IWebResourceEventArgs args)
    {
      FaviconUrlChanged?.Invoke(this, args);
    }

    public void OnNavigationStarting(INavigationStartingEventArgs args)
    {
      NavigationStarting?.Invoke(this, args);
    }

    public void OnNavigationCompleted(IWebResourceEventArgs args)
    {
      NavigationCompleted?.Invoke(this, args);
    }

    /// <summary>
    /// Handlers run on the thread pool. For a top-level document, existing debug tools are then
    /// re-pointed at it; nothing is scheduled when there are no subscribers.
    /// </summary>
    public void OnDomContentLoaded(IDomContentLoadedEventArgs args)
    {
      if (DomContentLoaded != null)
        Task.Run(() =>
        {
          DomContentLoaded?.Invoke(this, args);
          if (_debugTools != null && args.TopLevel)
          {
            _debugTools.NativeDocument = Document;
            _debugTools.InvalidateDocument();
          }
        });
    }

    public void OnClosing(ICancellableEventArgs args)
    {
      Closing?.Invoke(this, args);
    }

    /// <summary>
    /// Posted to the UI thread; skipped when nobody is subscribed at the time of the callback.
    /// </summary>
    public void OnNavigationFailed(INavigationFailedEventArgs args)
    {
      if (NavigationFailed != null)
        _ui.BeginInvoke((MethodInvoker)(() =>
        {
          NavigationFailed?.Invoke(this, args);
        }));
    }

    /// <summary>
    /// Consumes any pending data from External_WindowOpening (window id, opener id, and width and
    /// height from the features), asks subscribers synchronously on the UI thread, and writes their
    /// decision back. A new ExternalWebBrowserCtrl has its native browser moniker returned through
    /// the ref parameter. A cross-browser IWindowStub cancels the native window and is navigated
    /// directly.
    /// </summary>
    public void OnNewWindowRequested(INewWindowRequestedEventArgs args, ref string nativeBrowserMonikerName)
    {
      if (NewWindowRequested != null)
      {
        int width = 0;
        int height = 0;
        string windowName = null;
        string openerName = null;
        if (_newWindowId.IsSet())
        {
          windowName = _newWindowId;
          openerName = _newWindowOpenerId;
          // Features are comma-separated key=value pairs. Example: "width=400,
          // height=300,resizable" gives width 400 and height 300; "resizable" has no value and is
          // ignored, as is any value that does not parse.
          if (_newWindowFeatures.IsSet())
            foreach (var feature in _newWindowFeatures.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
              string[] keyValue = feature.Split(new[] { '=' }, StringSplitOptions.RemoveEmptyEntries);
              if (keyValue.Length == 2)
              {
                if (keyValue[0].Trim().Equals("width")) int.TryParse(keyValue[1].Trim(), out width);
                else if (keyValue[0].Trim().Equals("height")) int.TryParse(keyValue[1].Trim(), out height);
              }
            }
          _newWindowId = null;
          _newWindowOpenerId = null;
          _newWindowFeatures = null;
          _newWindowOpenerProxy = null;
        }
        var ev = new NewWindowRequestedEventArgs(args.Url, args.EnforceWindow, args.Referrer, args.SuggestWindow, height, width, false, false);
        // Invoke rather than BeginInvoke, because Cancel and the new control have to be known
        // before this callback returns to the host.
        _ui.Invoke(() => NewWindowRequested?.Invoke(this, ev));
        args.Cancel = ev.Cancel;
        if (ev.NewWebBrowserCtrl is ExternalWebBrowserCtrl)
        {
          // The host attaches the popup to the new control's native browser through this moniker,
          // so no control object is returned in args.
          nativeBrowserMonikerName = ((ExternalWebBrowserCtrl)ev.NewWebBrowserCtrl).RemoteBrowser.NativeBrowserMonikerName;
          args.NewWebBrowserCtrl = null;
          if (windowName.IsSet())
          {
            ((ExternalWebBrowserCtrl)ev.NewWebBrowserCtrl).WindowName = windowName;
            if (openerName.IsSet())
              _openerIds[windowName] = openerName;
          }
        }
        else if (ev.IsCrossBrowser && ev.NewWebBrowserCtrl is IWindowStub)
        {
          // The native popup is cancelled and both windows reference each other by name, so
          // postMessage and proxies can cross between the two controls.
          args.Cancel = true;
          var window = ev.NewWebBrowserCtrl as IWindowStub;
          window.WindowName = windowName;
          window.OpenerName = openerName;
          if (openerName.IsSet())
            window.ReferencedWindows[openerName] = this;
          if (windowName.IsSet())
            ReferencedWindows[windowName] = window;
          ((IWebBrowserCtrl)window).Navigate(args.Url);
        }
      }
    }

    public void OnScriptObjectAvailable(IWebResourceEventArgs args)
    {
      ScriptObjectAvailable?.Invoke(this, args);
    }

    public void OnUserRefresh(IRefreshEventArgs args)
    {
      if (UserRefresh != null)
        _ui.BeginInvoke((MethodInvoker)(() => UserRefresh?.Invoke(this, args)));
    }

    public void OnUserNewWindow()
    {
      if (UserNewWindow != null)
        _ui.BeginInvoke((MethodInvoker)(() => UserNewWindow?.Invoke(this, new EventArgs())));
    }

    public void OnFileDownload(IFileDownloadEventArgs args)
    {
      FileDownload?.Invoke(this, args);
    }

    public void OnBasicAuthenticationRequested(IBasicAuthenticationRequestedEventArgs args)
    {
      BasicAuthenticationRequested?.Invoke(this, args);
    }

    public void OnCertificateIssue(ICertificateIssueEventArgs args)
    {
      CertificateIssue?.Invoke(this, args);
    }

    public void OnPropertyChanged(string propertyName)
    {
      if (PropertyChanged != null)
        _ui.BeginInvoke((MethodInvoker)(() => PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName))));
    }

    public void OnTryLeaveComplete(bool succeeded)
    {
      if (_tryLeavePagecompletedCallback != null)
        _ui.BeginInvoke((MethodInvoker)(() =>
        {
          _tryLeavePagecompletedCallback?.Invoke(succeeded);
        }));
    }

    #region Cookies

    /// <summary>
    /// A task chain shared by all instances; each cookie update is appended so updates are applied
    /// in arrival order.
    /// </summary>
    static Task _latestCookieStoreUpdate = Task.Run(() => { });

    // ###############################################################
    // added, to run out of call stack when called from native script
    public void OnCookiesSet(string url, string cookieHeaders)
    {
      // The continuation runs after the previous update whether it succeeded or failed. The
      // callback returns at once, before the cookie store is updated.
      _latestCookieStoreUpdate = _latestCookieStoreUpdate.ContinueWith((previousTask) =>
      {
        using (new Footprint(null, ", CookieUrl=", url, ", CookieHeaders=", cookieHeaders))
          CookieHandler.Instance.OnExternalResponse(CookieHandler.Instance.GetInternalCookieStore().ID, url, cookieHeaders);
      });
    }

    public void OnResourceDownloaded(IResourceDownloadEventArgs args)
    {
      _ui.BeginInvoke((MethodInvoker)(() => ResourceDownloaded?.Invoke(this, args)));
    }

    public void OnResourceDownloadStarting(IResourceDownloadEventArgs args)
    {
      ResourceDownloadStarting?.Invoke(this, args);
    }

    public List<Cookie> OnMissingCookiesRequested(string url, List<Cookie> presentCookies)
    {
      using (new Footprint<ambit.Ambits.Browser>(null, ", Url=", url, " ,Present Cookies: " + (presentCookies?.Count ?? 0)))
      {
        // Waits for every cookie update queued so far, so the missing cookies are computed against
        // the latest store; the url must be absolute for new Uri.
        _latestCookieStoreUpdate.Wait();
        return CookieHandler.Instance.GetMissingOrChangedCookiesForUrl(new Uri(url), presentCookies);
      }
    }

    #endregion

    /// <summary>
    /// The target frame name this instance claimed in _namedInstances; Dispose uses it to release
    /// the claim.
    /// </summary>
    string _targetFrameName = null;

    /// <summary>
    /// The first instance to navigate with a given target frame name claims it and returns false,
    /// so it loads the page itself. Later requests for a claimed name stop and redirect the owning
    /// instance, post NavigationFailed naming that frame for this instance, and return true.
    /// Navigations without a target name return false at once.
    /// </summary>
    public bool OnTryNavigateInExistingFrame(INavigateData navData)
    {
      if (!navData.TargetFrameName.IsSet())
        return false;
      bool isTakingOverInstance = false;
      lock (_namedInstances)
      {
        if (!_namedInstances.ContainsKey(navData.TargetFrameName))
        {
          _targetFrameName = navData.TargetFrameName;
          _namedInstances.Add(_targetFrameName, this);
          isTakingOverInstance = true;
        }
      }
      if (isTakingOverInstance)
        return false;
      var existingFrame = _namedInstances[navData.TargetFrameName];
      existingFrame.Stop();
      existingFrame.Navigate(navData);
      if (NavigationFailed != null)
        _ui.BeginInvoke((MethodInvoker)(() =>
        {
          NavigationFailed?.Invoke(this, new NavigationFailedEventArgs(navData.Url, true, existingFrame));
        }));
      return true;
    }

    /// <summary>
    /// newOwner is a window handle from the remote side, passed on as an IntPtr on the UI thread.
    /// </summary>
    public void OnFocusLost(int newOwner)
    {
      _ui.BeginInvoke((MethodInvoker)(() =>
      {
        _remoteBrowserHost?.OnFocusLost(new IntPtr(newOwner));
      }));
    }

    public void OnFocusReceived()
    {
      _ui.BeginInvoke((MethodInvoker)(() =>
      {
        _remoteBrowserHost?.OnFocusReceived();
      }));
    }

    public void OnMenuShortcut()
    {
      _ui.BeginInvoke((MethodInvoker)(() =>
      {
        MenuShortcut?.Invoke(this, new EventArgs());
      }));
    }

    /// <summary>
    /// Errors go to the debug tools document when the tools exist; otherwise they are only logged.
    /// </summary>
    public void OnJavascriptError(string errorMessage)
    {
      if (_debugTools != null)
        _ui.BeginInvoke((MethodInvoker)(() =>
        {
          DebugTools?.Document?.OnScriptError(errorMessage);
        }));
      else
        Log<ambit.Ambits.Browser>.Warn("JavaScriptError: " + errorMessage);
    }

    /// <summary>
    /// Raised directly on the incoming callback thread, unlike most UI-related notifications here.
    /// </summary>
    public void OnUiBlocked()
    {
      UiBlocked?.Invoke(this, new EventArgs());
    }

    public void OnUiUnblocked()
    {
      UiUnblocked?.Invoke(this, new EventArgs());
    }

    #region Search API

    public double DpiScaleFactor
    {
      get
      {
        return RemoteBrowser?.DpiScaleFactor ?? 1.0;
      }
      set
      {
        Log<ambit.Ambits.Browser>.Verbose("ExternalWebBrowserCtrl: Set Dpi Scale Factor to " + value);
        if (RemoteBrowser != null)
          RemoteBrowser.DpiScaleFactor = value;
      }
    }

    /// <summary>
    /// Searching is not provided for this control: no search bar, no features, and Find and
    /// StopFinding do nothing.
    /// </summary>
    public bool DisplaySearchBar
    {
      get
      {
        return false;
      }
    }

    public List<SearchFeatures> SearchFeatures
    {
      get
      {
        return null;
      }
    }

    public void Find(string searchText, List<MatchOptions> matchOptions, bool forward, bool findNext)
    {
    }

    public void StopFinding()
    {
    }

    public event EventHandler<ISearchMatchCountEventArgs> MatchCountChanged;
    public event EventHandler<ISearchSelectionChangedEventArgs> SelectionChanged;
    public event EventHandler<IPopupResizeEventArgs> PopupResize;

    #endregion

    #region Emulation Mode

    public string EmulationMode
    {
      get
      {
        return RemoteBrowser?.EmulationMode;
      }
      set
      {
        if (RemoteBrowser != null)
          RemoteBrowser.EmulationMode = value;
      }
    }

    public void SetDefaultEmulationMode(string mode)
    {
      RemoteBrowser?.SetDefaultEmulationMode(mode);
    }

    #endregion

    #region Inter window communication

    /// <summary>
    /// Windows in other controls (another browser kind) known by name, filled in
    /// OnNewWindowRequested for cross-browser popups and their openers.
    /// </summary>
    public Dictionary<string, IWindowStub> ReferencedWindows => _referencedWindows;
    Dictionary<string, IWindowStub> _referencedWindows = new Dictionary<string, IWindowStub>();
    /// <summary>
    /// Child window id to opener window id, used to resolve "opener" targets in PostJsMessage.
    /// </summary>
    Dictionary<string, string> _openerIds = new Dictionary<string, string>();
    public string WindowName { get; set; }

    public string OpenerName { get; set; }

    /// <summary>
    /// Pending new-window data from External_WindowOpening; OnNewWindowRequested reads and clears
    /// it.
    /// </summary>
    string _newWindowFeatures;
    string _newWindowId;
    string _newWindowOpenerId;
    object _newWindowOpenerProxy;

    #region Remote interface

    /// <summary>
    /// Entry point for another IWindowStub; the argument order differs from PostJsMessage, which
    /// receives the target id third.
    /// </summary>
    public void PostMessage(string message, string targetOrigin, string origin, string sourceWindowId, string targetWindowId)
    {
      PostJsMessage(message, targetOrigin, targetWindowId, origin, sourceWindowId);
    }

    /// <summary>
    /// Calls the window's script receiver when one is registered for the name. For this control's
    /// own window without one, it runs the method as script: "blur" becomes window.blur(), and
    /// "reload" becomes window.location.reload(). Calls after Dispose are ignored.
    /// </summary>
    public void ExecuteWindowMethod(string method, string windowName)
    {
      if (_disposed) return;
      if (_messageReceivers.ContainsKey(windowName))
      {
        try
        {
          var receiverObj = _messageReceivers[windowName];
          var type = receiverObj.GetType();
          type.InvokeMember("executeWindowMethod", BindingFlags.InvokeMethod, null, receiverObj, new object[] { method });
        }
        catch (Exception ex)
        {
          Log<ambit.Ambits.Browser>.LogException(ex, "Execute method '" + method + "' of window '" + windowName + "'.");
        }
      }
      else if (this.WindowName == windowName)
      {
        if (method == "reload") method = "location." + method;
        RemoteBrowser?.ExecuteScript("window." + method + "()");
      }
      else
        Log<ambit.Ambits.Browser>.Warn("ExecuteWindowMethod: No MessageReceiver found for windowName '" + windowName + "'.");
    }

    /// <summary>
    /// Same routing as ExecuteWindowMethod. Without a receiver, the escaped URL is assigned by
    /// script, using location.replace when noHistory is set so no history entry is added.
    /// </summary>
    public void SetLocationUrl(string url, bool noHistory, string windowName)
    {
      if (_disposed) return;
      if (_messageReceivers.ContainsKey(windowName))
      {
        try
        {
          var receiverObj = _messageReceivers[windowName];
          var type = receiverObj.GetType();
          type.InvokeMember("setLocation", BindingFlags.InvokeMethod, null, receiverObj, new object[] { url, noHistory });
        }
        catch (Exception ex)
        {
          Log<ambit.Ambits.Browser>.LogException(ex, "Set location '" + url + "' of window '" + windowName + "'.");
        }
      }
      else if (this.WindowName == windowName)
      {
        var escapedUrl = EscapeJsString(url);
        RemoteBrowser?.ExecuteScript(noHistory ? @"location.replace(""" + escapedUrl + @""")" : @"location.href = """ + escapedUrl + @"""");
      }
      else
        Log<ambit.Ambits.Browser>.Warn("SetLocationUrl: No MessageReceiver found for windowName '" + windowName + "'.");
    }

    /// <summary>
    /// Keeps the local Location of a proxy in step with the other window without navigating;
    /// ignored after Dispose.
    /// </summary>
    public void OnLocationChanged(string newLocationUrl, string windowName)
    {
      if (_disposed) return;
      if (_windowProxies.ContainsKey(windowName))
        ((Location)_windowProxies[windowName].location).update(newLocationUrl);
    }

    public void OnWindowClosed(string windowName)
    {
      if (_disposed) return;
      if (_windowProxies.ContainsKey(windowName))
        _windowProxies[windowName].setClosed();
    }
    #endregion
    #endregion
    #endregion

    /// <summary>
    /// Injected into every document after window.Id is set; the openInternal guard keeps it from
    /// running twice in one page. It wraps window.open so that windowOpening is reported first, and
    /// falls back to a window.external proxy when no native window is returned. It replaces
    /// window.opener and child windows with wrappers whose postMessage goes through
    /// window.external, and records "message" listeners. It then registers a MessageReceiver whose
    /// dispatchMessage, executeWindowMethod and setLocation are called from this class. Messages
    /// reach listeners only for target origin "*" or a matching origin.
    /// </summary>
    private const string InjectWrappersScript = "" +
            "if(typeof window.openInternal == 'undefined'){\n" +
            "  wrapObject = function(baseObject) {\n" +
            "    var Child = function(base) { this.Base = base;};\n" +
            "    Child.prototype = baseObject;\n" +
            "    return new Child(baseObject);\n" +
            "  };\n" +
            "  \n" +
            "  if(typeof EPCM != 'undefined' && typeof window.external.epcm != 'undefined' && EPCM.ToString == window.external.epcm.ToString) {" +
            "    oEPCM_ExtProcessWrapper = wrapObject(EPCM);\n" +
            "    oEPCM_ExtProcessWrapper.subscribeEvent = function(nameSpace, name, parA, parB, parC) {\n" +
            "      if(parA == window) parA = undefined;\n" +
            "      if(parB == window) parB = undefined;\n" +
            "      if(parC == window) parC = undefined;\n" +
            "      return this.Base.subscribeEvent(nameSpace, name, parA, parB, parC);\n" +
            "    }\n" +
            "    oEPCM_ExtProcessWrapper.subscribeEventReliable = function(nameSpace, name, parA, parB, parC) {\n" +
            "      if(parA == window) parA = undefined;\n" +
            "      if(parB == window) parB = undefined;\n" +
            "      if(parC == window) parC = undefined;\n" +
            "      return this.Base.subscribeEventReliable(nameSpace, name, parA, parB, parC);\n" +
            "    }\n" +
            "    EPCM = oEPCM_ExtProcessWrapper;\n" +
            "    if(typeof EPCM.dsm != typeof EPCM.Base.dsm) {\n" +
            "      EPCM.dsm = EPCM.Base.dsm;\n" +
            "      EPCM.OTHER = EPCM.Base.OTHER;\n" +
            "      EPCM.MSIE = EPCM.Base.MSIE;\n" +
            "      EPCM.NETSCAPE = EPCM.Base.NETSCAPE;\n" +
            "      EPCM.MOZILLA = EPCM.Base.MOZILLA;\n" +
            "      EPCM.OPERA = EPCM.Base.OPERA\n" +
            "      EPCM.NOKIA = EPCM.Base.NOKIA;\n" +
            "      EPCM.UP = EPCM.Base.UP;\n" +
            "      EPCM.ERICSSON = EPCM.Base.ERICSSON;\n" +
            "      EPCM.MSPIE = EPCM.Base.MSPIE;\n" +
            "      EPCM.PALM = EPCM.Base.PALM;\n" +
            "      EPCM.getNwbcFeatureBits = function() { return this.Base.getNwbcFeatureBits();}\n" +
            "      EPCM.getVersion = function() { return this.Base.getVersion();}\n" +
            "      EPCM.getLevel = function() { return this.Base.getLevel();}\n" +
            "      EPCM.getUAType = function() { return this.Base.getUAType();}\n" +
            "      EPCM.getUAVersion = function() { return this.Base.getUAVersion();}\n" +
            "      EPCM.getUAPlatform = function() { return this.Base.getUAPlatform();}\n" +
            "      EPCM.getInstanceId = function() { return this.Base.getInstanceId();}\n" +
            "      EPCM.getUniqueWindowId = function() { return this.Base.getUniqueWindowId();}\n" +
            "      EPCM.relaxDocumentDomain = function() { this.Base.relaxDocumentDomain();}\n" +
            "      EPCM.getGlobalHistory = function() { return this.Base.getGlobalHistory();}\n" +
            "      EPCM.raiseEvent = function(nameSpace,  name,  parameters,  sourceId,  bReturnResult,  pReturnResult) { this.Base.raiseEvent(nameSpace,  name,  parameters,  sourceId,  bReturnResult,  pReturnResult);}\n" +
            "      EPCM.RaiseHistoricalEventRaiseHistoricalEvent = function(nameSpace,  name) { this.Base.RaiseHistoricalEvent(nameSpace,  name);}\n" +
            "      EPCM.raiseEventLocal = function(nameSpace, name, parameters, sourceId, pReturnResult) { this.Base.raiseEventLocal(nameSpace, name, parameters, sourceId, pReturnResult);}\n" +
            "      EPCM.unsubscribeEvent = function(nameSpace, name, eventListenerId) { this.Base.unsubscribeEvent(nameSpace, name, eventListenerId);}\n" +
            "      EPCM.raiseOpenerEvent = function(nameSpace, name, parameters, sourceId) { this.Base.raiseOpenerEvent(nameSpace, name, parameters, sourceId);}\n" +
            "      EPCM.receiveEvent = function(nameSpace,  name,  parameters) { this.Base.receiveEvent(nameSpace,  name,  parameters);}\n" +
            "      EPCM.receiveOpenerEvent = function(nameSpace,  name,  parameters, sourceId) { this.Base.receiveOpenerEvent(nameSpace,  name,  parameters, sourceId);}\n" +
            "      EPCM.receiveOriginalOpenerEvent = function(nameSpace,  name,  parameters, sourceId) { this.Base.receiveOriginalOpenerEvent(nameSpace,  name,  parameters, sourceId);}\n" +
            "      EPCM.storeClientData = function(nameSpace,  name,  value) { this.Base.storeClientData(nameSpace,  name,  value);}\n" +
            "      EPCM.loadClientData = function(nameSpace,  name) { return this.Base.loadClientData(nameSpace,  name);}\n" +
            "      EPCM.deleteClientData = function(nameSpace,  name) { this.Base.deleteClientData(nameSpace,  name);}\n" +
            "      EPCM.setDirty = function(dirty) { this.Base.setDirty(dirty);}\n" +
            "      EPCM.getDirty = function() { return this.Base.getDirty();}\n" +
            "      EPCM.getLocalDirty = function() { return this.Base.getLocalDirty();}\n" +
            "      EPCM.getGlobalDirty = function() { return this.Base.getGlobalDirty();}\n" +
            "      EPCM.isWorkProtectDirtyInquiry = function() { return this.Base.isWorkProtectDirtyInquiry();}\n" +
            "      EPCM.doNavigate = function(target, mode, winFeatures, winName, history, targetTitle, context, postBodyObj) { return this.Base.doNavigate(target, mode, winFeatures, winName, history, targetTitle, context, postBodyObj);}\n" +
            "      EPCM.doRelativeNavigate = function(basenodename, levelsUp, pnameslist, mode, winFeat, winName, history, addParams, targetTitle, context, postBodyObj) { return this.Base.doRelativeNavigate(basenodename, levelsUp, pnameslist, mode, winFeat, winName, history, addParams, targetTitle, context, postBodyObj);}\n" +
            "      EPCM.doObjBasedNavigate = function(systemAlias, Name, obnParms, methodName, postBodyObj, resolvingMode) { return this.Base.doObjBasedNavigate(systemAlias, Name, obnParms, methodName, postBodyObj, resolvingMode);}\n" +
            "      EPCM.init = function(url) { this.Base.init(url);}\n" +
            "      EPCM.processSession = function(sessInfo, frameRef) { this.Base.processSession(sessInfo, frameRef);}\n" +
            "      EPCM.notifyMonitor = function(sessInfo) { this.Base.notifyMonitor(sessInfo);}\n" +
            "      EPCM.registerSession = function(sessInfo) { this.Base.registerSession(sessInfo);}\n" +
            "      EPCM.removeSessionByGUSID = function(gusid) { this.Base.removeSessionByGUSID(gusid);}\n" +
            "      EPCM.terminateByGUSID = function(gusid) { this.Base.terminateByGUSID(gusid);}\n" +
            "      EPCM.terminateAll = function() { this.Base.terminateAll();}\n" +
            "      EPCM.getAllToArray = function() { return this.Base.getAllToArray();}\n" +
            "      EPCM.getSize = function() { return this.Base.getSize();}\n" +
            "      EPCM.getSAPTop = function() { return this.Base.getSAPTop();}\n" +
            "      EPCM.registerFullKey = function(key, tstamp) { this.Base.registerFullKey(key, tstamp);}\n" +
            "      EPCM.registerSessionKey = function(key) { this.Base.registerSessionKey(key);}\n" +
            "      EPCM.registerAttrKey = function(key) {  this.Base.registerAttrKey(key);}\n" +
            "      EPCM.nwbcSetPopupSize = function(width, height) { this.Base.nwbcSetPopupSize(width, height);}\n" +
            "      EPCM.toString = function() { return this.Base.toString();}\n" +
            "    }\n" +
            "  };\n" +
            "  \n" +
            "  window.openInternal = window.open;\n" +
            "  nwbcCreateWindowProxy = function(windowName) {\n" +
            "    var newWindow = window.external.getWindowProxy(windowName, window.location.href);\n" +
            "    if(newWindow != null) {\n" +
            "      newWindow = wrapObject(newWindow);\n" +
            "      newWindow.postMessage = function(message, targetOrigin, transfer) { this.postMessageInternal(JSON.stringify(message), targetOrigin, window.location.href, window.Id)};\n" +
            "      newWindow.checkLocation = function() {\n" +
            "        if(typeof(this.location) == 'string') {\n" +
            "          this.Base.location.href = this.location;\n" +
            "          this.location = this.Base.location;\n" +
            "        }\n" +
            "        else if(this.Base.location != this.location) {\n" +
            "          this.Base.location.href = this.location.href;\n" +
            "          this.location = this.Base.location;\n" +
            "        }\n" +
            "      }\n" +
            "      if(typeof nwbcChildWindowObserver == 'undefined'){\n" +
            "        nwbcObservedChildWindows = [];\n" +
            "        nwbcChildWindowObserver = setInterval(function() {\n" +
            "          for(i = 0; i < nwbcObservedChildWindows.length; i++){try {nwbcObservedChildWindows[i].checkLocation();}catch(e){};}\n" +
            "        }, 250);\n" +
            "      }\n" +
            "      nwbcObservedChildWindows.push(newWindow);\n" +
            "    }\n" +
            "    return newWindow;\n" +
            "  }\n" +
            "  window.open = function(url, windowName, features){\n" +
            "    if(typeof windowName == 'undefined') { windowName = \"ChildWindow\" + Date.now()};\n" +
            "    try {var windowProxy = wrapObject(window); windowProxy.IsProxy = true; window.external.windowOpening(windowName, window.Id, features, windowProxy);}catch(e){};\n" +
            "    var newWindow = (typeof features != 'undefined') ? this.openInternal(url, windowName, features) : this.openInternal(url, windowName);\n" +
            "    if(newWindow == null) {\n" +
            "      newWindow = nwbcCreateWindowProxy(windowName);\n" +
            "      if(newWindow != null) {\n" +
            "        newWindow.opener = window;\n" +
            "        newWindow.location.href = url;\n" +
            "      }\n" +
            "      return newWindow;\n" +
            "    }\n" +
            "    if(document.documentMode < 9) return newWindow;\n" +
            "    newWindow = wrapObject(newWindow);\n" +
            "    newWindow.Id = windowName;\n" +
            "    newWindow.resizeTo = function(width,height){this.Base.resizeTo(width,height);};\n" +
            "    newWindow.postMessage = function(message, targetOrigin, transfer){\n" +
            "      try {window.external.postMessage(message, targetOrigin, this.Id, window.location.href, window.Id);}catch(e){};\n" +
            "    };\n" +
            "    newWindow.focus = function(){\n" +
            "      try { this.Base.focus();}catch(e){};\n" +
            "    };\n" +
            "    newWindow.checkLocation = function() {\n" +
            "      if(this.Base.location != this.location) {\n" +
            "        this.Base.location = this.location;\n" +
            "        this.location = this.Base.location;\n" +
            "      }\n" +
            "    }\n" +
            "    if(typeof nwbcChildWindowObserver == 'undefined'){\n" +
            "      nwbcObservedChildWindows = [];\n" +
            "      nwbcChildWindowObserver = setInterval(function() {\n" +
            "        for(i = 0; i < nwbcObservedChildWindows.length; i++){try {nwbcObservedChildWindows[i].checkLocation();}catch(e){};}\n" +
            "      }, 250);\n" +
            "    }\n" +
            "    nwbcObservedChildWindows.push(newWindow);\n" +
            "    return newWindow;\n" +
            "  };\n" +
            "  if(window == window.top) { window.resizeTo = function(width,height){window.external.resizeNwbcPopup(width,height);}}\n" +
            "  \n" +
            "  if(typeof window.opener != 'undefined' && document.documentMode > 8) {\n" +
            "    var windowOpener = window.opener;\n" +
            "    if(typeof window.external.OpenerProxy != 'undefined')\n" +
            "      try {if(document.domain.indexOf(window.external.OpenerProxy.document.domain) == document.domain.length - window.external.OpenerProxy.document.domain.length) windowOpener = window.external.OpenerProxy; }catch(e){};\n" +
            "    var openerWrapper = wrapObject(windowOpener);\n" +
            "    openerWrapper.postMessage = function(message, targetOrigin, transfer){\n" +
            "      try {window.external.postMessage(message, targetOrigin, \"opener\", window.location.href, window.Id);}catch(e){};\n" +
            "    };\n" +
            "    window.opener=openerWrapper;\n" +
            "  };\n" +
            "  if(typeof window.addEventListener != 'undefined' && typeof window.nwbcWindowMessageListeners == 'undefined') {\n" +
            "    window.addEventListenerInternal = window.addEventListener;\n" +
            "    window.nwbcWindowMessageListeners = [];\n" +
            "    window.addEventListener = function(type, listener, useCapture)\n" +
            "    {\n" +
            "      if (type == \"message\")\n" +
            "        this.nwbcWindowMessageListeners.push(listener);\n" +
            "      this.addEventListenerInternal(type, listener, useCapture);\n" +
            "    }\n" +
            "  }\n" +
            "  function MessagePoster(targetWindowId) { this.targetWindowId = targetWindowId; }\n" +
            "  MessagePoster.prototype = { postMessage: function(message, targetOrigin, transfer) { try {window.external.postMessage(JSON.stringify(message), targetOrigin, this.targetWindowId, window.location.href, window.Id);}catch(e){};}};\n" +
            "  function nwbcOriginOf(url) { var a = document.createElement('a'); a.href = url; return (a.protocol + '//' + a.host).toLowerCase(); }\n" +
            "  function MessageReceiver() {}\n" +
            "  MessageReceiver.prototype = {\n" +
            "    dispatchMessage: function(message, targetOrigin, origin, sourceWindowId) {\n" +
            "      try { var oMessage = JSON.parse(message); message = oMessage;}catch(e){}\n" +
            "      if(targetOrigin == \"*\" || (typeof targetOrigin == 'string' && targetOrigin.indexOf('://') > 0 && nwbcOriginOf(targetOrigin) == nwbcOriginOf(window.location.href)))  {\n" +
            "        var source = new MessagePoster(sourceWindowId);\n" +
            "        try {\n" +
            "          for(i = 0; i < nwbcWindowMessageListeners.length; i++) { nwbcWindowMessageListeners[i]({data: message, origin: origin, source: source});}\n" +
            "        } catch(e){}\n" +
            "      }\n" +
            "    },\n" +
            "    executeWindowMethod: function(method) {\n" +
            "      if(method == 'blur') window.blur();\n" +
            "      else if(method == 'close') window.close();\n" +
            "      else if(method == 'focus') window.focus();\n" +
            "      else if(method == 'reload') window.location.reload();\n" +
            "    },\n" +
            "    setLocation: function(url, noHistory) {\n" +
            "      if(noHistory)\n" +
            "        window.location.replace(url);\n" +
            "      else\n" +
            "        window.location.href = url;\n" +
            "    }\n" +
            "  };\n" +
            "  nwbcMessageReceiver = new MessageReceiver();\n" +
            "  window.external.registerMessageReceiver(nwbcMessageReceiver, window.Id, window.location.href);\n" +
            "};\n";
  }
}
