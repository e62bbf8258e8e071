using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.util.trace;
using System;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.desktopagent.commands;
using dramevel.nw.nwbc.desktopagent.pipe;
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.uiutil.api;

namespace dramevel.nw.nwbc.core.implementation.desktopagent
{
  /// <summary>
  /// Base handler for connection pipe client and pipe server for a Desktop Agent connection
  /// </summary>
  public class NdaBaseHandler
  {
    #region Fields and Properties.

    /// <summary>
    /// Pipe client for client initiated messages, e.g. process create message.
    /// </summary>
    protected readonly NdaPipeClient PipeClient;

    /// <summary>
    /// Pipe server for DesktopAgent initiated messages, e.g. close all processes.
    /// </summary>
    protected readonly ShellWndPipeServer PipeServer;

    /// <summary>
    /// Feature is disabled, e.g. after fatal/critical connection issues.
    /// </summary>
    protected bool FeatureOff;

    /// <summary>
    /// Handler has been started and is initialized
    /// </summary>
    protected bool IsInitialized;

    #endregion // Fields and Properties

    #region Construction, Destruction.

    /// <summary>
    /// Only creates the pipe objects; nothing is opened until Start connects to the agent.
    /// </summary>
    public NdaBaseHandler()
    {
      IsInitialized = false;
      PipeClient = new NdaPipeClient();
      PipeServer = new ShellWndPipeServer();
    }

    #endregion // Construction, Destruction.

    #region Interface.

    public virtual void Start()
    {
      using (new Footprint())
      {
        // A missing setting counts as false, so the feature stays off unless an admin enables it.
        var ndaSupport = (Boolean)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.DESKTOP_AGENT_SUPPORT, false);
        if (!ndaSupport)
        {
          Log.Verbose("Could not start DesktopAgent as it is not activated through admin settings.");
          return;
        }
        // An agent that is already running gets a single connection attempt; the retry chain below
        // runs only after this client started the agent.
        if (ProcessTools.CheckIfAProcessIsRunning(ProcessTools.DESKTOP_AGENT_NAME)) // DesktopAgent process is already running.
        {
          // Try connecting to desktop agent
          ConnectToDesktopAgent();
        }
        else
        {
          Log.Verbose("No running desktop agent found. Need to start the process now.");
          var result = ProcessTools.StartProcess(); // Start new process.
          // A negative result means the agent could not be started, so no connection is attempted.
          if (result >= 0)
          {
            // The counter is static and shared by all handlers, so it is reset before each new
            // retry chain.
            _tryCounter = 1;
            TryToConnect();
          }
        }
      }
    }

    #endregion
    #region Helpers

    private void TryToConnect()
    {
      using (new Footprint())
      {
        // Each attempt runs on the UI thread after 1000 ms. The counter starts at 1 and a retry is
        // queued while it is at most 5, so at most 6 attempts are made, the last about 6 s after
        // the start.
        var taskState = UI.Thread.BeginRun(new Task((a, b) => ConnectToDesktopAgent()),
                                           1000,
                                           "Try to connect to desktop agent after starting successfully => run " + _tryCounter);
        taskState.Finished += (a, b) =>
        {
          if (!IsInitialized && _tryCounter <= 5) // Desktop Agent handler has not been initialized yet => try again.
          {
            ++_tryCounter;
            TryToConnect();
          }
        };
      }
    }

    private void ConnectToDesktopAgent()
    {
      using (new Footprint())
      {
        if (ProcessTools.CheckIfAProcessIsRunning(ProcessTools.DESKTOP_AGENT_NAME)) // a relevant DesktopAgent process was found.
        {
          // Get pipe name
          var processId = ProcessTools.GetProcessId(ProcessTools.DESKTOP_AGENT_NAME);
          var pipeName = String.Format(PipeBase.PipeNamePattern, NdaDefs.PIPE_NAME_DESKTOP_AGENT, processId);
          Log.Verbose("Found running desktop agent with process name=" + ProcessTools.DESKTOP_AGENT_NAME + " and Process Id=" + processId + ". Try to connect to pipe: " + pipeName);

          // Initialize pipe Server if not done yet
          if (!PipeServer.IsPipeOpen())
          {
            // Guarded by IsPipeOpen so retries do not create a second server or subscribe
            // OnNdaCmdReceived again, which would handle each command twice.
            Log.Verbose("Create shell window pipe server with name 'nwbc-nda-handler'");
            PipeServer.CreatePipe(NdaDefs.PIPE_NAME_SHELLWINDOWHANDLER);
            PipeServer.WaitForClientMessages(true);
            PipeServer.NdaCmdReceived += OnNdaCmdReceived;
          }

          try
          {
            // Open Pipe to existing Desktop Agent
            PipeClient.OpenPipe(pipeName);

            // Send shell window handler initialized message to Desktop Agent
            var shellWindowHandlerInitializedMsg = new ShellWndInitializedCommand(PipeServer.Name);
            // The server name is sent so the agent can reach this client, which is why the server
            // is created before this message.
            PipeClient.SendMsg(shellWindowHandlerInitializedMsg);
            // Must be set before the next two messages, because SendPipeMessage drops anything
            // while IsEnabled is false.
            IsInitialized = true;
            // Send pending process created message
            var currentProcessId = ProcessTools.GetCurrentProcessId();
            SendPipeMessage(NdaDefs.DCMD_PROCESS_CREATED, new NwbcProcCreatedCommand(currentProcessId));
            // Send pending shell window created message (none exists yet when Start connects at startup)
            var shellWindow = dramevel.nw.nwbc.core.implementation.ui.windows.ShellWindow.LastUsedShellWindow;
            if (shellWindow != null)
            {
              SendPipeMessage(NdaDefs.DCMD_SHELL_CREATED, new ShellWndCreatedCommand(shellWindow.HWND, currentProcessId));
            }
          }
          catch (Exception ex)
          {
            // A failure before the handshake leaves IsInitialized false, so a running retry chain
            // tries again.
            Log.Warn("NdaHandler could not be initialized: " + ex.Message);
          }
        }
        else
        {
          Log.Warn("No Desktop Agent process found to connect.");
        }
      }
    }

    /// <summary>
    /// Base handler ignores agent commands; subclasses override this to act on them.
    /// </summary>
    protected virtual void OnNdaCmdReceived(NdaCmd msg)
    {
    }

    protected virtual Boolean IsEnabled
    {
      get
      {
        // The setting is read on every call, so turning it off stops sending even after the
        // handshake.
        var ndaSupport = (Boolean)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.DESKTOP_AGENT_SUPPORT, false);
        return ndaSupport && IsInitialized;
      }
    }

    protected virtual PipeAnswer SendPipeMessage(String msgName, PipeMessage msg)
    {
      using (new Footprint(null, "Try to send ShellWndCommand => ", msgName))
      {
        // Send message to desktop agent, if desktop agent pipe was opened before
        if (IsEnabled)
        {
          var answer = new PipeAnswer();
          PipeClient.SendMsg(msg, ref answer);
          return answer;
        }
        Log.Verbose("Feature not allowed or not yet initialized");
        // Callers get null rather than an answer when the feature is off or not yet connected.
        return null;
      }
    }

    #endregion

    #region fields

    private static int _tryCounter = 1;

    #endregion
  }
}
