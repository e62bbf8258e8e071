/*
 * Runs as a hidden Windows Forms window with a tray icon and keeps a live record of NWBC shell
 * windows, tabs, processes, connections, login data and cookies, fed by messages arriving over the
 * named pipe "nwbc-desktop-agent". The constructor wires the pipe server events, starts the pipe
 * on its own thread and creates the shared runtime objects. OnShellCmdReceived updates
 * ShellWndHandler, NwbcProcHandler, FederatedRuntime and the cookie stores from one-way
 * notifications. OnPipeShellCmdAnswer answers requests by filling an EncodedParameterMap from that
 * same state. Changes are announced through events raised asynchronously via NDA.Thread.BeginRun,
 * and the Send methods push commands back through the pipe server.
 */
using System;
using System.Windows.Forms;
using dramevel.nw.nwbc.desktopagent;
using dramevel.nw.nwbc.desktopagent.controlcenter;
using dramevel.nw.nwbc.desktopagent.pipe;
using dramevel.nw.nwbc.desktopagent.UI;
using dramevel.nw.nwbc.desktopagent.commands;
using dramevel.nw.nwbc.desktopagent.cookies;
using dramevel.nw.nwbc.desktopagent.runtime;
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.httpruntime.login.data;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.pipelib.NamedPipes.Utils;
using dramevel.nw.nwbc.remoting.implementation;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.config;
using dramevel.nw.nwbc.util.cookiestore;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.win32;
using System.IO;
using Thread=System.Threading.Thread;
using ThreadStart=System.Threading.ThreadStart;
using System.Collections.Generic;
using System.Net;

namespace dramevel.nw.nwbc.desktopagent
{
    /// <summary>
    /// The NWBC control center handles all NWBC windows of one process
    /// </summary>
    public class ControlCenter : Form
    {

        /// <summary>
        /// Single pipe server that both receives notifications and requests from NWBC windows and
        /// sends commands back to them; every Send method and both message handlers go through it.
        /// </summary>
        private readonly NdaPipeServer _pipeServer = new NdaPipeServer();
        /// <summary>
        /// Not readonly because PipeServerPipeInitialized closes, disposes and nulls it once the
        /// server pipe is up; after that point this field is null.
        /// </summary>
        private NdaPipeClient _pipeClient = new NdaPipeClient();
        /// <summary>
        /// Holds the per-window state (handles, tabs, active window, connection data, login data)
        /// that the notification handler writes and the answer handler reads.
        /// </summary>
        private readonly ShellWndHandler _wndHandler = new ShellWndHandler();
        /// <summary>
        /// Tracks which NWBC processes are alive and which windows belong to them; its process
        /// count drives the automatic shutdown in the NwbcProcDestroyed case.
        /// </summary>
        private readonly NwbcProcHandler _procHandler = new NwbcProcHandler();

        /// <summary>
        /// Read once from configuration in the constructor; when false the tray icon stays
        /// invisible and SetBalloonTip does nothing.
        /// </summary>
        private bool _uiIsActive;

        /// <summary>
        /// Static so the UI object given to the FederatedRuntime is reachable without an instance;
        /// both are assigned in the constructor, each time a ControlCenter is built.
        /// </summary>
        internal static NdaRuntimeUi NdaRuntimeUi;

        /// The NWBC base runtime API for NWBC Desktop Agent implementation
        public static FederatedRuntime FederatedRuntime;

        // ReSharper disable UnusedMember.Global


        #region constructor / destructor
        /// <summary>
        ///  NWBC control center constructor
        /// </summary>
        public ControlCenter()
        {
            // Must run before the block below, because the new NotifyIcon takes m_Menu as its
            // context menu and m_Menu is created here.
            InitializeComponent();

            // Forces verbose tracing so the many VerboseTrace calls in the handlers are not
            // filtered out.
            LogInfrastructure.TraceLevel = System.Diagnostics.TraceLevel.Verbose;

            using (new Footprint())
            {
                // This configuration flag decides whether the tray icon and balloon tips are shown
                // at all.
                _uiIsActive = ConfigManager.Instance.ReadValue<bool>(ConfigEntry.HTTP_CONN_PERSISTENT);

                // Replaces the NotifyIcon created in InitializeComponent, so the icon's visibility
                // follows the configuration flag instead of the designer's fixed true value.
                _notifyIcon = new NotifyIcon
                {
                    Visible = _uiIsActive,
                    Icon = new System.Drawing.Icon( GetType(), "Icon.ico" ),
                    ContextMenuStrip = m_Menu
                };

                // Passes the two window message numbers named in the trailing comments, each with
                // the flag value 1, to the window message filter through the Native wrapper.
                Native.ChangeWindowMessageFilter( 0x6, 1 );   // WM_ACTIVATE
                Native.ChangeWindowMessageFilter( 0x112, 1 ); // WM_SYSCOMMAND

                // All handlers are attached before the pipe thread starts, so no event raised by
                // the new pipe can be lost for lack of a subscriber.
                _pipeServer.ShellCmdReceived        += OnShellCmdReceived;
                _pipeServer.TraceChanged            += OnTraceChanged;
                _pipeClient.TraceChanged            += OnTraceChanged;
                _pipeServer.EventAnswered           += OnPipeShellCmdAnswer;
                _pipeServer.PipeClosed              += OnPipeClosed;
                _pipeServer.PipeInitialized         += PipeServerPipeInitialized;

                VerboseTrace( "Create new pipe server in NdaPipeServer thread" );
                // CreatePipe runs on its own named thread, and the constructor continues without
                // waiting for it.
                var pipeServerThread = new Thread(new ThreadStart(() =>
                {
                    _pipeServer.CreatePipe( "nwbc-desktop-agent" );
                })) { Name = "NdaPipeServer" };
                pipeServerThread.Start();

                // NdaRuntimeUi must exist before FederatedRuntime, which receives it as its
                // constructor argument.
                NdaRuntimeUi = new NdaRuntimeUi();

                // base runtime initializing
                FederatedRuntime = new FederatedRuntime( NdaRuntimeUi );
            }
        }

        /// <summary>
        /// Relays trace text from both the pipe server and the initial pipe client into this form's
        /// own TraceChanged event. FireTraceChanged raises it on a background task, so the pipe
        /// code never waits on trace listeners.
        /// </summary>
        void OnTraceChanged(string tracetext)
        {
            FireTraceChanged(tracetext);
        }

        /// <summary>
        ///     Sends message to the desktop agent to close all NWBC windows, optionally only those of the given connection
        /// </summary>
        public void SendCloseAll(string connectionName)
        {
            using (new Footprint())
            {
                // A null or empty name means no filter, so close-all goes to every window;
                // otherwise only windows of that connection are addressed.
                if (string.IsNullOrEmpty(connectionName))
                    _pipeServer.SendCloseAllCmd();
                else
                    _pipeServer.SendCloseAllCmd(connectionName);
            }
        }

        /// <summary>
        ///     Sends message to the desktop agent to close the current NWBC window
        /// </summary>
        public void SendCloseWindow(IntPtr wndHandle)
        {
            // Footprint wraps the send in a using block; the command goes out through the shared
            // pipe server addressed by the raw window handle.
            using (new Footprint())
            {
                _pipeServer.SendCloseWndCmd(wndHandle);
            }
        }

        /// <summary>
        ///     Sends message to the desktop agent to activate the current NWBC window
        /// </summary>
        public void SendActivateWindow(IntPtr wndHandle)
        {
            // Same pattern as SendCloseWindow, but with the activate command for the given window
            // handle.
            using (new Footprint())
            {
                _pipeServer.SendActivateWndCmd(wndHandle);
            }
        }

        /// <summary>
        ///     Sends message to the desktop agent to add a new tab to the current NWBC window
        /// </summary>
        public void SendAddNewTab(IntPtr wndHandle)
        {
            // Asks the window identified by wndHandle to open a new tab; the state here changes
            // only later, when ShellTabAdded comes back.
            using (new Footprint())
            {
                _pipeServer.SendAddNewTabCmd(wndHandle);
            }
        }

        /// <summary>
        ///     Sends message to the desktop agent to select the specified tab of the current NWBC window
        /// </summary>
        public void SendSelectTab(IntPtr wndHandle, string tabId)
        {
            // The tabId must be an id previously reported for that window by ShellTabAdded; it is
            // passed through unchanged.
            using (new Footprint())
            {
                _pipeServer.SendSelectTabCmd(wndHandle, tabId);
            }
        }

        /// <summary>
        ///     Sends message to the desktop agent to close the specified tab of the current NWBC window
        /// </summary>
        public void SendCloseTab(IntPtr wndHandle, string tabId)
        {
            // Local tab state is not touched here; it is removed only when the window answers with
            // ShellTabRemoved.
            using (new Footprint())
            {
                _pipeServer.SendCloseTabCmd(wndHandle, tabId);
            }
        }

        /// <summary>
        /// Forwards the outcome of a GUI connection dialog and the entered connection data to the
        /// window identified by shellWndHandle. All values pass through to the pipe server
        /// unchanged.
        /// </summary>
        public void SendGuiConnectionCreated(IntPtr shellWndHandle, System.Windows.Forms.DialogResult result, bool landscapeModified,
                                             string description, string appserver, string instanceNumber, string sysId, string router)
        {
            using (new Footprint())
            {
                _pipeServer.SendGuiConnectionCreated(shellWndHandle, result, landscapeModified, description, appserver, instanceNumber, sysId, router);
            }
        }

        #endregion

        #region internal event handler methods


        /// <summary>
        /// Raised once the server pipe is ready. The initial client pipe is then torn down on a
        /// background task, which lets the pipe server's caller return at once; after this
        /// _pipeClient is null.
        /// </summary>
        private void PipeServerPipeInitialized(object sender, EventArgs e)
        {

            NDA.Thread.BeginRun(new Task((b, s) =>
            { // Prevent blocking of the Boot NWBC caller
                VerboseTrace( "Close initial pipe client." );
                // On first start the initial pipe client is not required anymore, so shut it down.
                _pipeClient.ClosePipe();
                _pipeClient.Dispose();
                _pipeClient = null;
            }));
        }

        /// <summary>
        /// Sets the balloon tip to a given text
        /// </summary>
        /// <param name="text">The text to set</param>
        /// <param name="timeout">The balloon tip visibility timeout</param>
        private void SetBalloonTip(string text, int timeout)
        {
            // With the UI inactive the text is dropped rather than stored, so a later change of
            // the flag would not show earlier tips.
            if (_uiIsActive)
            {
                _notifyIcon.BalloonTipText = text;
                _notifyIcon.ShowBalloonTip(timeout);
            }
        }

        /// <summary>
        /// Cleans up after a client pipe disconnects. Every window handle registered through that
        /// pipe is removed from the window handler before the pipe itself is disposed, then
        /// listeners are told the window list changed.
        /// </summary>
        private void OnPipeClosed(NdaPipeHandler handler)
        {
            foreach (IntPtr wnd in handler.WndHandles)
            {
                _wndHandler.RemoveShellWindow(wnd);
            }

            handler.DisposeClientPipe();
            SetBalloonTip("Client pipe closed", 5000);
            FireShellWndChanged();
        }

        /// <summary>
        /// A message internally forwarded from the pipe sever was received
        /// </summary>
        /// <param name="cmd">The message that was received</param>
        private void OnShellCmdReceived(ShellCmd cmd)
        {
            // Dispatches on the command name. Each case casts cmd to ParamPipeMessage to read
            // typed parameters by name, and any name not listed falls through the switch with no
            // effect.
            switch (cmd.GetCmdName())
            {
                case "NwbcProcCreated":
                {
                    // The process id is sent by the NWBC process itself when it starts.
                    int processId;
                    ((ParamPipeMessage)cmd).GetParameterValue("processId", out processId);

                    // AddNwbcProcess reports whether the process was newly added, so the tip
                    // appears only for the first notification of a given id.
                    if (_procHandler.AddNwbcProcess(processId))
                    {
                        SetBalloonTip("New NWBC process created", 5000);
                    }
                    break;
                }
                case "NwbcProcDestroyed":
                {
                    int processId;
                    ((ParamPipeMessage)cmd).GetParameterValue("processId", out processId);

                    // The removal result only controls the tip. The process count check below runs
                    // either way, so a destroy message for an unknown id also triggers shutdown
                    // once the count is already 0.
                    if (_procHandler.RemoveNwbcProcess(processId))
                    {
                        SetBalloonTip("NWBC process destroyed", 5000);
                    }
                    
                    // Check whether the last NWBC window of any NWBC process has been destroyed
                    if (_procHandler.GetProcessCount() == 0)
                    {
                        // With 2 processes registered, the first destroy leaves 1 and nothing
                        // happens; the second leaves 0 and schedules shutdown. The task goes to
                        // NDA.Thread.BeginRun with 2000, and this trace text describes that as a
                        // two-second wait.
                        VerboseTrace("The last NWBC process was destroyed. Desktop Agent will be closed in 2 sec.");
                        NDA.Thread.BeginRun(new Task((b, s) =>
                        { // Prevent blocking of the Boot NWBC caller
                               // Close is followed by Kill of the current process, so the agent
                               // ends outright once the task runs.
                               Close();
                            System.Diagnostics.Process.GetCurrentProcess().Kill();
                        }),
                                            2000,
                                            "Kill Desktop Agent process after waiting for 5 sec.");
                    }
                        
                    break;
                }
                case "ShellWndCreated":
                {
                    // Window creation carries both the window handle and the owning process id, so
                    // the window can be linked to its process.
                    IntPtr wndHandle;
                    ((ParamPipeMessage)cmd).GetParameterValue("wndHandle", out wndHandle);

                    int processId;
                    ((ParamPipeMessage)cmd).GetParameterValue("processId", out processId);

                    // AddShellWindow returns false for a handle it already knows, so a repeated
                    // creation message neither registers the window with its process twice nor
                    // fires a change.
                    if (_wndHandler.AddShellWindow(wndHandle, processId))
                    {
                        var wndData = _wndHandler.GetWndData(wndHandle);
                        // The window data fetched after adding is the same object kept by the
                        // window handler, and the process handler receives that object.
                        _procHandler.AddWindowToProcess(processId, wndData);

                        FireShellWndChanged();
                        SetBalloonTip("New NWBC window detected", 5000);
                    }
                    break;
                }
                case "ShellWndActivated":
                {
                    IntPtr wndHandle;
                    ((ParamPipeMessage)cmd).GetParameterValue("wndHandle", out wndHandle);

                    // The previous active window must be read before SetActiveWnd replaces it,
                    // otherwise both variables would describe the new window.
                    var oldActiveWndData = _wndHandler.GetActiveWnd();
                    _wndHandler.SetActiveWnd(wndHandle);
                    var activeWndData = _wndHandler.GetWndData(wndHandle);

                    // If either side is null (for example, the first activation, when no window
                    // was active yet) nothing is announced and no jumplist refresh is sent.
                    if (oldActiveWndData != null  &&  activeWndData != null)
                    {
                        // Switching from window A to window B fires a change and a one-second tip;
                        // activating A again while it is already active does neither.
                        if (oldActiveWndData.WndHandle != activeWndData.WndHandle)
                        {
                            FireShellWndChanged();
                            SetBalloonTip("New NWBC window activated", 1000);
                        }

                        // Checked separately from the handle comparison, so re-activating the same
                        // window after its service or connection name was set still sends the
                        // refresh. A switch between two windows of the same service and connection
                        // sends none.
                        if (oldActiveWndData.ServiceId != activeWndData.ServiceId  ||  oldActiveWndData.ConnectionName != activeWndData.ConnectionName)
                        { // If service/ connection has changed, or has been set first time after some path had been loaded, the NWBC 2.0 services need to know about it
                            VerboseTrace("Need to inform new acticated window to change the taskbar/jumplist content");
                            _pipeServer.SendRefreshTaskbarJumplistCmd(wndHandle);
                        }
                    }
                    break;
                }
                case "ShellTabAdded":
                {
                    // The tab notification carries the window handle, tab id, title and whether
                    // the new tab is the active one.
                    IntPtr wndHandle;
                    ((ParamPipeMessage)cmd).GetParameterValue("wndHandle", out wndHandle);

                    string tabId;
                    ((ParamPipeMessage)cmd).GetParameterValue("tabId", out tabId);

                    string title;
                    ((ParamPipeMessage)cmd).GetParameterValue("title", out title);

                    bool isActive;
                    ((ParamPipeMessage)cmd).GetParameterValue("isActive", out isActive);

                    // The tab is stored under its window; the balloon text uses the reported
                    // title.
                    _wndHandler.AddTab(wndHandle, tabId, title, isActive);
                    FireShellWndChanged();
                    SetBalloonTip("New tab added: " + title, 1000);
                    break;
                }
                case "ShellTabRemoved":
                {
                    IntPtr wndHandle;
                    ((ParamPipeMessage)cmd).GetParameterValue("wndHandle", out wndHandle);

                    string tabId;
                    ((ParamPipeMessage)cmd).GetParameterValue("tabId", out tabId);

                    // Tabs are identified by the pair of window handle and tab id; the tip shows
                    // the id because the title is not part of this message.
                    _wndHandler.RemoveTab(wndHandle, tabId);
                    FireShellWndChanged();
                    SetBalloonTip("Remove tab: " + tabId, 1000);
                    break;
                }
                case "ShellSetActiveTab":
                {
                    IntPtr wndHandle;
                    ((ParamPipeMessage)cmd).GetParameterValue("wndHandle", out wndHandle);

                    string tabId;
                    ((ParamPipeMessage)cmd).GetParameterValue("tabId", out tabId);

                    // Marks the given tab as active within its window; other windows' active tabs
                    // are not touched.
                    _wndHandler.SetActiveTab(wndHandle, tabId);
                    FireShellWndChanged();
                    SetBalloonTip("New tab selected: " + tabId, 1000);
                    break;
                }
                case "ShellTabTitleChanged":
                {
                    IntPtr wndHandle;
                    ((ParamPipeMessage)cmd).GetParameterValue("wndHandle", out wndHandle);

                    string tabId;
                    ((ParamPipeMessage)cmd).GetParameterValue("tabId", out tabId);

                    string title;
                    ((ParamPipeMessage)cmd).GetParameterValue("title", out title);

                    // Updates only the title of the tab identified by window handle and tab id.
                    _wndHandler.SetTabTitle(wndHandle, tabId, title);
                    FireShellWndChanged();
                    SetBalloonTip("Tab title changed", 1000);
                    break;
                }
                case "ShellWndClosed":
                {
                    // Closing a window is the main teardown path, cleaning the window handler, the
                    // process handler and possibly the connection state.
                    IntPtr wndHandle;
                    ((ParamPipeMessage)cmd).GetParameterValue("wndHandle", out wndHandle);

                    var wndData = _wndHandler.GetWndData(wndHandle);
                    // An unknown handle, such as a second close for the same window, ends the case
                    // here with no events fired.
                    if (wndData == null)
                        break;

                    // The service id is saved before removal because the window data is no longer
                    // registered afterwards, yet the count check below needs it.
                    String serviceId = wndData.ServiceId;
                    _wndHandler.RemoveShellWindow(wndHandle);
                    // The same window data object is removed from its owning process, mirroring
                    // AddWindowToProcess in ShellWndCreated.
                    _procHandler.RemoveWindowFromProcess(wndData.ProcessId, wndData);
                    FireShellWndChanged();

                    // If the last ShellWnd of a connection is removed, the status has to be changed, since all the NBS/... jobs are now closed, too.
                    if(this._wndHandler.WndHandles(serviceId).Count == 0)
                    {
                        // For example, if two windows share service S and one closes, S keeps a
                        // count of 1 and stays as it was; when the second closes the count is 0
                        // and DISCONNECTED is announced for S.
                        this.FireConnectionStateChanged(serviceId, ConnectionState.DISCONNECTED);
                    }

                    SetBalloonTip("NWBC window closed", 5000);
                    VerboseTrace("Current count of still opened NWBC windows: " + _wndHandler.GetWndCount());
                    break;
                }
                case "ShellWndSetConnectionName":
                {
                    // Sent after a window has logged on; it carries the identity of the connection
                    // the window now uses.
                    IntPtr wndHandle;
                    ((ParamPipeMessage)cmd).GetParameterValue("wndHandle", out wndHandle);

                    string serviceId,
                           systemId;
                    ((ParamPipeMessage)cmd).GetParameterValue("serviceId", out serviceId);
                    ((ParamPipeMessage)cmd).GetParameterValue("systemId", out systemId);

                    string connectionName;
                    ((ParamPipeMessage)cmd).GetParameterValue("connectionName", out connectionName);

                    string client,
                           user,
                           language;
                    ((ParamPipeMessage)cmd).GetParameterValue("client", out client);
                    ((ParamPipeMessage)cmd).GetParameterValue("user", out user);
                    ((ParamPipeMessage)cmd).GetParameterValue("language", out language);

                    // The window data is updated in place, so later lookups by service, system,
                    // client, user and language (as in UrlHandlerCheckSameConnection) find this
                    // window.
                    var wndData = _wndHandler.GetWndData(wndHandle);
                    if (wndData != null) // can't happen
                    {
                        wndData.ServiceId = serviceId;
                        // When no system id is set, the connection name stands in as the system
                        // id. UrlHandlerCheckSameConnection applies the same fallback, so both
                        // sides build matching keys.
                        wndData.SystemId = systemId.IsSet() ? systemId : connectionName;
                        wndData.ConnectionName = connectionName;
                        wndData.Client = client;
                        wndData.User = user;
                        wndData.Language = language;

                        // The window's own state is set directly, independent of whether a
                        // Connection object is found below.
                        wndData.State = ConnectionState.CONNECTED;  // set to CONNECTED because for QWB the login dialog is skiped, so no CONNECTED is coming automatically
                    }

                    // set state to connected
                    Connection login = FederatedRuntime.FindConnectionById(serviceId) ?? FederatedRuntime.FindConnection(connectionName);
                    // The lookup tries the service id first and falls back to the connection name;
                    // if neither matches, only the window data above was updated.
                    if (login != null)
                    {
                        login.SetStatus(ConnectionState.CONNECTED);
                        // The state reported is read back from the connection after SetStatus
                        // rather than assumed.
                        FireConnectionStateChanged(serviceId, login.Status.State);
                    }

                    FireShellWndChanged();
                    SetBalloonTip("NWBC successfully connected against " + connectionName, 5000);
                }
                // This break sits outside the braces of the case block, which C# permits since it
                // still ends the case section.
                break;

                case "ShellWndSetLoginData":
                {
                    // The converter builds LoginData from the raw message; a null result means the
                    // message was not usable and the case does nothing.
                    LoginData loginData = NdaObjectConverter.PipeMessageToLoginData(cmd);
                    if (loginData != null)
                    {
                        // Login data is keyed by connection name; ShellWndGetLoginData and
                        // ShellWndGetConnectionState later look it up with the same name.
                        _wndHandler.AddLoginData(loginData.ConnectionName, loginData);

                        SetBalloonTip("Retrieved Login Data for system " + loginData.ConnectionName, 5000);
                        // The whole LoginData object is written to the verbose trace through its
                        // string form.
                        VerboseTrace("Retreived Login Data for connection " + loginData.ConnectionName + ": " + loginData);
                    }
                }
                break;
                
                case "ShellWndTitleChanged":
                {
                    // Window titles are kept separately from tab titles and only for windows
                    // already registered.
                    IntPtr wndHandle;
                    ((ParamPipeMessage)cmd).GetParameterValue("wndHandle", out wndHandle);

                    string title;
                    ((ParamPipeMessage)cmd).GetParameterValue("title", out title);

                    var wndData = _wndHandler.GetWndData(wndHandle);
                    // Title messages for an unknown handle are ignored rather than creating window
                    // data.
                    if (wndData != null)
                    { // When both methods are called by call back framework, the QWB/ NBS/ atc title is not known yet
                        wndData.Title = title;
                    }
                    break;
                }
                case "ShellWndCookieAdded":
                {
                    // Cookies are stored per connection name, not per window, so all windows of
                    // one connection share a store.
                    string connectionName;
                    ((ParamPipeMessage)cmd).GetParameterValue("connectionName", out connectionName);

                    string url;
                    ((ParamPipeMessage)cmd).GetParameterValue("url", out url);

                    string responseHeader;
                    ((ParamPipeMessage)cmd).GetParameterValue("responseHeader", out responseHeader);

                    // Parse cookie without hostname (hostname is already given in URL parameter)
                    Cookie cookie = GlobalCookieHandler.ParseCookie(new Uri(url), responseHeader);

                    SetBalloonTip("New cookie added: " + cookie.Name, 1000);

                    // The store is created first so that the lookup on the next line has a store
                    // to return for a connection seen for the first time.
                    GlobalCookieHandler.Instance.CreateCookieStore(connectionName);
                    ICookieStore cookieStore = GlobalCookieHandler.Instance.CookieStoreCollection.GetCookieStore(connectionName);
                    // The original response header is stored together with the parsed cookie.
                    cookieStore.Add(new Uri(url), cookie, responseHeader);
                }
                break;
            }
        }

        /// <summary>
        /// Message has been received from one of the connected NWBC/ Native HTML controls, so answer is required
        /// </summary>
        /// <param name="cmd">The <see cref="ShellCmd"/> that arrived with request for answer</param>
        /// <param name="encodedParamMap">The encoded parameter map to write the response to</param>
        private void OnPipeShellCmdAnswer(ShellCmd cmd, ref EncodedParameterMap encodedParamMap)
        {
            // The command name is read once for both the trace footprint label and the switch.
            string cmdName = cmd.GetCmdName();
            using (new Footprint(
                     "NdaControlCenter.OnPipeShellCmdAnswer(\"" + cmdName + "\")"))
            {
                // Every handled case first creates the map if the caller passed null. For an
                // unhandled name the map is left as it came in, possibly null.
                switch (cmdName)
                {
                    case "ShellWndGetConnectionState":
                    {
                        if (encodedParamMap == null)
                            encodedParamMap = new EncodedParameterMap();

                        string connectionName;
                        cmd.GetValue("connectionName", out connectionName);

                        // Connections are looked up by name only here, unlike
                        // ShellWndSetConnectionName, which tries the service id first.
                        var login = FederatedRuntime.FindConnection(connectionName);
                        if (login != null)
                        {
                            // DISCONNECTED is the default even for a known connection; the real
                            // status is reported only when login data has also been stored under
                            // this name. A known connection without ShellWndSetLoginData therefore
                            // answers DISCONNECTED.
                            var state = Enum.GetName(typeof(ConnectionState), ConnectionState.DISCONNECTED);

                            var loginData = this._wndHandler.GetLoginData(connectionName);
                            if (loginData != null)
                            {
                                state = Enum.GetName(typeof(ConnectionState), login.Status.State);
                            }

                            // The enum member name is sent as text, encoded for XML like every
                            // other value in the map.
                            encodedParamMap.Add("connectionState", EncodingTools.EncodeForXml(state));
                            VerboseTrace("Return value for ShellWndGetConnectionState is: " + state);
                        }

                        else
                        {
                            encodedParamMap.Add("connectionState", EncodingTools.EncodeForXml(Enum.GetName(typeof(ConnectionState), ConnectionState.DISCONNECTED)));
                            VerboseTrace("Return value for ShellWndGetConnectionState is: " + ConnectionState.DISCONNECTED);
                        }
                    }
                    break;

                    case "ShellWndGetLoginData":
                    {
                        // The answer always contains isLoginDataValid; the remaining keys are
                        // present only when it is true.
                        if (encodedParamMap == null)
                            encodedParamMap = new EncodedParameterMap();

                        string connectionName;
                        cmd.GetValue("connectionName", out connectionName);

                        var loginData = _wndHandler.GetLoginData(connectionName);
                        if (loginData != null)
                        {
                            // Each LoginData field goes under its own key with the property name's
                            // spelling, so the reader must use these exact key names.
                            encodedParamMap.Add("isLoginDataValid", EncodingTools.EncodeForXml(true));
                            encodedParamMap.Add("RedirectedLoginUrl", EncodingTools.EncodeForXml(loginData.RedirectedLoginUrl));
                            encodedParamMap.Add("AbapRuntimeVersion", EncodingTools.EncodeForXml(loginData.AbapRuntimeVersion));
                            encodedParamMap.Add("LoginLanguage", EncodingTools.EncodeForXml(loginData.LoginLanguage));
                            encodedParamMap.Add("Client", EncodingTools.EncodeForXml(loginData.Client));
                            encodedParamMap.Add("LoginUser", EncodingTools.EncodeForXml(loginData.LoginUser));
                            encodedParamMap.Add("Server", EncodingTools.EncodeForXml(loginData.Server));
                            encodedParamMap.Add("LogonUrl", EncodingTools.EncodeForXml(loginData.LogonUrl));
                            encodedParamMap.Add("ConnectionUrl", EncodingTools.EncodeForXml(loginData.ConnectionUrl));
                            encodedParamMap.Add("IsBasicAuthentification", EncodingTools.EncodeForXml(loginData.IsBasicAuthentification));
                            encodedParamMap.Add("IsAccessibilityMode", EncodingTools.EncodeForXml(loginData.IsAccessibilityMode));
                            encodedParamMap.Add("ConnectionName", EncodingTools.EncodeForXml(loginData.ConnectionName));

                            VerboseTrace("Return value for ShellWndGetLoginData is: " + loginData);
                        }
                        else
                        {
                            encodedParamMap.Add("isLoginDataValid", EncodingTools.EncodeForXml(false));
                            VerboseTrace("Return value for ShellWndGetLoginData is: Invalid");
                        }
                    }
                    break;

                    case "UrlHandlerGetInstanceCount":
                    {
                        if (encodedParamMap == null)
                            encodedParamMap = new EncodedParameterMap();

                        // The count is the number of registered shell windows, not of processes or
                        // tabs.
                        var count = _wndHandler.GetWndCount();
                        encodedParamMap.Add("count", EncodingTools.EncodeForXml(count));
                        VerboseTrace("Return value for UrlHandlerCmdGetInstanceCount is: " + count);
                    }
                    break;

                    case "UrlHandlerGetConnectionForUrl":
                    {
                        if (encodedParamMap == null)
                            encodedParamMap = new EncodedParameterMap();

                        string url;
                        cmd.GetValue("url", out url);

                        // The URL is parsed once so its login URL, client, user and language can
                        // feed the lookups below.
                        var nwbcUrl = new SapNwbcUrl(url);

                        // Find a matching connection via a suitable login URL
                        Connection conn = FederatedRuntime.FindConnectionByUrl(nwbcUrl.LoginUrl);
                        // Step one searches every connection FederatedRuntime knows for one with
                        // this login URL.
                        if (conn != null)
                            VerboseTrace("Found suitable connection in complete connections list: " + conn);
                        else
                            VerboseTrace("Can't find a suitable connection");

                        // Step two keeps the step-one result only if the window handler also knows
                        // it; the result may be null when step one found nothing.
                        conn = _wndHandler.FindConnection(conn);
                        if (conn != null)
                            VerboseTrace("Found the connection also in desktop agent connection list: " + conn);
                        else
                            VerboseTrace("Can't find a suitable connection in desktop agent list");

                        // Remembers whether steps one and two already succeeded, so the trace
                        // below can tell a fallback hit from an earlier match.
                        bool wasAlreadyFound = conn != null;

                        // try to find a direct match with login url and other parameters
                        conn = conn ?? _wndHandler.FindConnectionByUrl(nwbcUrl.LoginUrl, nwbcUrl.AbapClient, nwbcUrl.User, nwbcUrl.Language);
                        // Step three, tried only when the earlier steps gave nothing, matches
                        // windows' connections by login URL together with client, user and
                        // language.
                        if (conn != null & !wasAlreadyFound)
                            VerboseTrace("Finally found the connection because of the URL in the desktop agent list: " + conn);
                        else if(conn == null)
                            VerboseTrace("Finally can't find any suitable connection in all lists");

                        if (conn != null)
                        {
                            // A connection without a landscape service reports an empty service id
                            // rather than omitting the key.
                            string serviceId = conn.LandscapeService != null ? conn.LandscapeService.GUID : "";
                            encodedParamMap.Add("foundConnection", EncodingTools.EncodeForXml(true));
                            encodedParamMap.Add("serviceId", EncodingTools.EncodeForXml(serviceId));
                            encodedParamMap.Add("systemId", EncodingTools.EncodeForXml(conn.SystemId));
                            encodedParamMap.Add("name", EncodingTools.EncodeForXml(conn.Name));
                            VerboseTrace("Return value for UrlHandlerCmdGetConnectionForUrl is foundConnection = true (systemId: " + conn.SystemId + "; Name: " + conn.Name);
                        }
                        else
                        {
                            encodedParamMap.Add("foundConnection", EncodingTools.EncodeForXml(false));
                            VerboseTrace("Return value for UrlHandlerCmdGetConnectionForUrl is foundConnection = false");
                        }
                    }
                    break;

                    case "UrlHandlerCheckSameConnection":
                    {
                        if (encodedParamMap == null)
                            encodedParamMap = new EncodedParameterMap();

                        string serviceId, systemId, connectionName,
                               client, user, language;

                        // These six values describe the connection the caller wants to open, in
                        // the same fields that ShellWndSetConnectionName stores per window.
                        cmd.GetValue("serviceId", out serviceId);
                        cmd.GetValue("systemId", out systemId);
                        cmd.GetValue("connectionName", out connectionName);
                        cmd.GetValue("client", out client);
                        cmd.GetValue("user", out user);
                        cmd.GetValue("language", out language);

                        // Same fallback as in ShellWndSetConnectionName, so a window stored with
                        // its connection name as system id is found again by the same name.
                        systemId = systemId.IsSet() ? systemId : connectionName;
                        var wndData = _wndHandler.GetWndData(serviceId, systemId, client, user, language);
                        if (wndData != null)
                        {
                            // When a matching window exists its handle is returned with
                            // reuseConnection true; otherwise IntPtr.Zero and false are sent, so
                            // both keys are always present.
                            encodedParamMap.Add("wndHandle", EncodingTools.EncodeForXml(wndData.WndHandle));
                            encodedParamMap.Add("reuseConnection", EncodingTools.EncodeForXml(true));
                            VerboseTrace("Return value for UrlHandlerCmdCheckSameConnection is: reuseConnection = true; wndHandle = " + wndData.WndHandle);
                        }
                        else
                        {
                            encodedParamMap.Add("wndHandle", EncodingTools.EncodeForXml(IntPtr.Zero));
                            encodedParamMap.Add("reuseConnection", EncodingTools.EncodeForXml(false));
                            VerboseTrace("Return value for UrlHandlerCmdCheckSameConnection is: reuseConnection = false");
                        }
                    }
                    break;

                    case "ShellWndGetCookiesForUrl":
                    {
                        if (encodedParamMap == null)
                            encodedParamMap = new EncodedParameterMap();

                        string connectionName;
                        cmd.GetValue("connectionName", out connectionName);

                        string url;
                        cmd.GetValue("url", out url);

                        // The store is fetched by connection name without creating it first,
                        // unlike ShellWndCookieAdded, which creates it before use.
                        ICookieStoreInternal cookieStore = GlobalCookieHandler.Instance.CookieStoreCollection.GetCookieStoreInternal(connectionName);
                        List<ICookieData> cookieDatas = cookieStore.GetCookieDatasForUrl(new Uri(url));
                        if (cookieDatas != null)
                        {
                            encodedParamMap.Add("isCookieDataValid", EncodingTools.EncodeForXml(true));
                            // cookieCount tells the reader how many numbered Cookie keys follow.
                            encodedParamMap.Add("cookieCount", EncodingTools.EncodeForXml(cookieDatas.Count));

                            // Numbering starts at 1: with two cookies the map gets Cookie1 and
                            // Cookie2 and cookieCount 2; with an empty list only cookieCount 0 is
                            // added.
                            int i = 1;
                            foreach (ICookieData cookieData in cookieDatas)
                            {
                                // Each entry carries the cookie's header text, not the parsed
                                // cookie.
                                encodedParamMap.Add("Cookie" + i, EncodingTools.EncodeForXml(cookieData.CookieHeader));
                                i++;
                            }

                            VerboseTrace("Return value for ShellWndGetCookiesForUrl is: " + cookieDatas);
                        }
                        else
                        {
                            encodedParamMap.Add("isCookieDataValid", EncodingTools.EncodeForXml(false));
                            VerboseTrace("Return value for ShellWndGetCookiesForUrl is: Invalid");
                        }
                    }
                    break;
                }
            }
        }
        #endregion

        /// <summary>
        /// Tray icon whose visibility follows _uiIsActive; it is assigned twice, first in
        /// InitializeComponent and again in the constructor.
        /// </summary>
        private NotifyIcon _notifyIcon;
        /// <summary>
        /// Designer container owning the components created in InitializeComponent; Dispose
        /// releases it.
        /// </summary>
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Tray context menu holding the Open, Status, Close All and Exit entries.
        /// </summary>
        private ContextMenuStrip m_Menu;
        /// <summary>
        /// Despite its name, this item is labelled Open and opens an AppWindow through
        /// MenuOpenClick.
        /// </summary>
        private ToolStripMenuItem menu_ShowLog;
        private ToolStripMenuItem menu_Exit;
        private ContextMenuStrip NavTreeSubMenu;
        private ContextMenuStrip SysInfoSubMenu;
        private ToolStripSeparator toolStripMenuItem2;
        private ToolStripMenuItem menuStatus;
        private ToolStripSeparator toolStripMenuItem3;
        private ContextMenuStrip SystemsSubMenu;
        /// <summary>
        /// Labelled Close All; it sends the unfiltered close-all command to every connected window.
        /// </summary>
        private ToolStripMenuItem closeAllToolStripMenuItem;

        /// <summary>
        /// Exposes the shared window handler so other classes can read the window, tab and login
        /// state kept here.
        /// </summary>
        public ShellWndHandler WndHandler { get { return _wndHandler; } }

        #region Internal service functions
        /// <summary>
        /// For other classes to trigger update of windows list
        /// </summary>
        public delegate void ShellWndChangedHandler();
        /// <summary>
        /// Triggers update of windows list
        /// </summary>
        public event ShellWndChangedHandler ShellWndChanged;
        /// <summary>
        /// The event field is copied to a local before the null check, so a listener unsubscribing
        /// between the check and the call cannot cause a null invocation. The call runs on
        /// NDA.Thread, so pipe handlers do not wait for listeners.
        /// </summary>
        private void FireShellWndChanged()
        {
            NDA.Thread.BeginRun(new Task((b, s) =>
            {
                var eh = ShellWndChanged;
                if(eh != null)
                    eh();
            }));
        }

        /// <summary>
        /// Listeners receive the service id together with the new state, as sent from the
        /// ShellWndClosed and ShellWndSetConnectionName cases.
        /// </summary>
        public delegate void ConnectionStateHandler(string serviceId, ConnectionState state);
        /// <summary>
        /// Triggers an update of the connections list
        /// </summary>
        public event ConnectionStateHandler ConnectionStateChanged;
        /// <summary>
        /// serviceId and state are captured by the lambda, so listeners receive the values as of
        /// this call even though they run later on NDA.Thread.
        /// </summary>
        private void FireConnectionStateChanged(string serviceId, ConnectionState state)
        {
            NDA.Thread.BeginRun(new Task((b, s) =>
            {
                var eh = ConnectionStateChanged;
                if(eh != null)
                    eh(serviceId, state);
            }));
        }

        /// <summary>
        /// For other classes to trigger update of trace
        /// </summary>
        public delegate void TraceTextHandler(string traceText);
        /// <summary>
        /// Triggers update of trace text
        /// </summary>
        public event TraceTextHandler TraceChanged;
        /// <summary>
        /// Used both by VerboseTrace and by the relayed pipe traces, so listeners see every trace
        /// line in one stream.
        /// </summary>
        private void FireTraceChanged(string traceText)
        {
            NDA.Thread.BeginRun(new Task((b, s) =>
            {
                var eh = TraceChanged;
                if(eh != null)
                    eh(traceText);
            }));
        }
        #endregion

        #region menu handlers
        /// <summary>
        /// The tray icon is disposed first so it is removed from the notification area before the
        /// process is killed. Kill then ends the process outright after Close.
        /// </summary>
        private void MenuExitClick(object sender, EventArgs e)
        {
            _notifyIcon.Dispose();
            Close();
            System.Diagnostics.Process.GetCurrentProcess().Kill();
        }

        private void MenuCloseAllClick(object sender, EventArgs e)
        {
            // No connection filter is given, so every connected window receives the close command.
            _pipeServer.SendCloseAllCmd();
        }

        private void MenuOpenClick(object sender, EventArgs e)
        {
            // Each click opens a new AppWindow that receives this control center; earlier
            // instances are not reused.
            var appWindow = new AppWindow(this);
            appWindow.Show();
        }

        private void MenuStatusClick(object sender, EventArgs e)
        {
            // Shows the directory derived from the executing assembly's CodeBase, which is a
            // URI-form location, in a message box.
            String desktopAgentPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase);
            MessageBox.Show(desktopAgentPath);
        }
        #endregion
        #region IDisposable

        protected override void Dispose(bool disposing)
        {
            // Designer components are released only on explicit disposal, but the tray icon is
            // disposed in either case.
            if (disposing && (components != null)) 
                components.Dispose();

            // This disposes the icon assigned in the constructor, which is the one shown in the
            // tray.
            _notifyIcon.Dispose();
            base.Dispose(disposing);
        }
        #endregion

        /// <summary>
        /// Builds the tray menu and makes the form itself invisible: zero opacity, no border, no
        /// control box, not in the taskbar and minimized. Only the tray icon and its menu are
        /// reachable by the user.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            _notifyIcon = new NotifyIcon( components );
            m_Menu = new ContextMenuStrip( components );
            menu_ShowLog = new ToolStripMenuItem();
            toolStripMenuItem2 = new ToolStripSeparator();
            menuStatus = new ToolStripMenuItem();
            closeAllToolStripMenuItem = new ToolStripMenuItem();
            toolStripMenuItem3 = new ToolStripSeparator();
            menu_Exit = new ToolStripMenuItem();
            NavTreeSubMenu = new ContextMenuStrip( components );
            SysInfoSubMenu = new ContextMenuStrip( components );
            SystemsSubMenu = new ContextMenuStrip( components );
            m_Menu.SuspendLayout();
            SuspendLayout();
            // 
            // _notifyIcon
            // 
            _notifyIcon.BalloonTipText = "C# Runtime 4.0";
            _notifyIcon.Visible = true;
            // 
            // m_Menu
            // 
            m_Menu.Items.AddRange( new ToolStripItem[] {
            menu_ShowLog,
            toolStripMenuItem2,
            menuStatus,
            closeAllToolStripMenuItem,
            toolStripMenuItem3,
            menu_Exit} );
            m_Menu.Name = "m_Menu";
            m_Menu.RenderMode = ToolStripRenderMode.System;
            m_Menu.Size = new System.Drawing.Size( 153, 126 );
            // 
            // menu_ShowLog
            // 
            menu_ShowLog.Name = "menu_ShowLog";
            menu_ShowLog.Size = new System.Drawing.Size( 152, 22 );
            menu_ShowLog.Text = "Open";
            menu_ShowLog.Click += MenuOpenClick;
            // 
            // toolStripMenuItem2
            // 
            toolStripMenuItem2.Name = "toolStripMenuItem2";
            toolStripMenuItem2.Size = new System.Drawing.Size( 149, 6 );
            // 
            // menuStatus
            // 
            menuStatus.Name = "menuStatus";
            menuStatus.Size = new System.Drawing.Size( 152, 22 );
            menuStatus.Text = "Status";
            menuStatus.Click += MenuStatusClick;
            // 
            // closeAllToolStripMenuItem
            // 
            closeAllToolStripMenuItem.Name = "closeAllToolStripMenuItem";
            closeAllToolStripMenuItem.Size = new System.Drawing.Size( 152, 22 );
            closeAllToolStripMenuItem.Text = "Close All";
            closeAllToolStripMenuItem.Click += MenuCloseAllClick;
            // 
            // toolStripMenuItem3
            // 
            toolStripMenuItem3.Name = "toolStripMenuItem3";
            toolStripMenuItem3.Size = new System.Drawing.Size( 149, 6 );
            // 
            // menu_Exit
            // 
            menu_Exit.Name = "menu_Exit";
            menu_Exit.Size = new System.Drawing.Size( 152, 22 );
            menu_Exit.Text = "Exit";
            menu_Exit.Click += MenuExitClick;
            // 
            // NavTreeSubMenu
            // 
            NavTreeSubMenu.Name = "m_Menu";
            NavTreeSubMenu.RenderMode = ToolStripRenderMode.System;
            NavTreeSubMenu.Size = new System.Drawing.Size( 61, 4 );
            // 
            // SysInfoSubMenu
            // 
            SysInfoSubMenu.Name = "m_Menu";
            SysInfoSubMenu.RenderMode = ToolStripRenderMode.System;
            SysInfoSubMenu.Size = new System.Drawing.Size( 61, 4 );
            //
            // SystemsSubMenu
            // 
            SystemsSubMenu.Name = "SystemsSubMenu";
            SystemsSubMenu.RenderMode = ToolStripRenderMode.System;
            SystemsSubMenu.Size = new System.Drawing.Size( 61, 4 );
            // 
            // ControlCenter
            // 
            AutoScaleDimensions = new System.Drawing.SizeF( 6F, 13F );
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new System.Drawing.Size( 292, 208 );
            ControlBox = false;
            FormBorderStyle = FormBorderStyle.None;
            Name = "ControlCenter";
            Opacity = 0D;
            ShowIcon = false;
            ShowInTaskbar = false;
            Text = "NwbcControlCenter";
            WindowState = FormWindowState.Minimized;
            m_Menu.ResumeLayout( false );
            ResumeLayout( false );

        }

        #region trace_helpers

        /// <summary>
        /// Writes a trace message
        /// </summary>
        /// <param name="text">The text to trace</param>
        public void VerboseTrace(String text)
        {
            // Writes to the log and then raises TraceChanged with the same text, so UI listeners
            // mirror what is logged.
            Log.Verbose(text);
            FireTraceChanged(text);
        }
        #endregion
    }
}
