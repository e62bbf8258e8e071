/*
 * A process-wide gateway between this application and the desktop agent, built on NdaBaseHandler
 * and working through pipe messages. Incoming agent commands arrive in OnNdaCmdReceived and are
 * dispatched by name to NdaCmdListener inside a task given to UI.Thread.BeginRun. The Send methods
 * report process, window, tab, connection, cookie and login events, each as a typed command under
 * a fixed message name. The Get methods use the PipeAnswer returned by SendPipeMessage and convert
 * it with NdaObjectConverter or, for cookies, with NdaCookieHandler.
 */
using System;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.desktopagent.commands;
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.httpruntime.login.data;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.desktopagent
{
    public class NdaHandler : NdaBaseHandler
    {
        /// <summary>
        /// The single shared instance, created on the first read of Instance; the constructor is
        /// private, so Instance is the only way to get one.
        /// </summary>
        private static volatile NdaHandler _instance;
        private readonly NdaCmdListener _ndaCmdListener;
        private readonly NdaCookieHandler _ndaCookieHandler;

        public static NdaHandler Instance
        {
            get { return _instance ?? (_instance = new NdaHandler()); }
        }

        private NdaHandler()
        {
            _ndaCmdListener = new NdaCmdListener();
            _ndaCookieHandler = new NdaCookieHandler();
        }

        protected override void OnNdaCmdReceived(NdaCmd cmd)
        {
            // The name lookup and listener calls run inside the task given to UI.Thread.BeginRun
            // rather than directly in this method.
            UI.Thread.BeginRun(new Task((state, args) =>
            {
                string cmdName = cmd.GetCmdName();
                // wndHandle is read from the "wndHandle" parameter for every command, including
                // CloseAll, whose handler does not take it.
                IntPtr wndHandle;
                ((ParamPipeMessage)cmd).GetParameterValue("wndHandle", out wndHandle);

                // Names that match no case are ignored without error, and matching is
                // case-sensitive, so for example "closeall" does nothing.
                switch (cmdName)
                {
                    case "CloseAll":
                        _ndaCmdListener.OnCloseAll();
                        break;
                    case "CloseWnd":
                        _ndaCmdListener.OnCloseWindow(wndHandle, cmd);
                        break;
                    case "ActivateWnd":
                        _ndaCmdListener.OnActivateWindow(wndHandle, cmd);
                        break;
                    case "AddNewTab":
                        _ndaCmdListener.OnAddNewTab(wndHandle, cmd);
                        break;
                    case "HandleShortcut":
                        _ndaCmdListener.OnHandleShortcut(wndHandle, cmd);
                        break;
                    case "RefreshJumplist":
                        _ndaCmdListener.OnRefreshJumplist(wndHandle, cmd);
                        break;
                    case "CloseTab":
                        _ndaCmdListener.OnCloseTab(wndHandle, cmd);
                        break;
                    case "SelectTab":
                        _ndaCmdListener.OnSelectTab(wndHandle, cmd);
                        break;
                }
            }), Array.Empty<object>());
        }

        /// <summary>
        /// Announces this process to the agent by its process id; SendProcessDestroyed sends the
        /// matching message with the same id.
        /// </summary>
        public void SendProcessCreated()
        {
            int processId = ProcessTools.GetCurrentProcessId();
            SendPipeMessage("NwbcProcCreated", new NwbcProcCreatedCommand(processId));
        }

        public void SendProcessDestroyed()
        {
            int processId = ProcessTools.GetCurrentProcessId();
            SendPipeMessage("NwbcProcDestroyed", new NwbcProcDestroyedCommand(processId));
        }

        /// <summary>
        /// Only window creation carries the process id next to the handle; the later window and tab
        /// messages identify the window by its handle alone.
        /// </summary>
        public void SendWndCreated(IntPtr wndHandle)
        {
            int processId = ProcessTools.GetCurrentProcessId();
            SendPipeMessage("ShellWndCreated", new ShellWndCreatedCommand(wndHandle, processId));
        }

        public void SendAddTab(IntPtr wndHandle, string tabId, string title, bool isActive)
        {
            SendPipeMessage("ShellTabAdded", new ShellAddTabCommand(wndHandle, tabId, title, isActive));
        }

        public void SendRemoveTab(IntPtr wndHandle, string tabId)
        {
            SendPipeMessage("ShellTabRemoved", new ShellRemoveTabCommand(wndHandle, tabId));
        }

        public void SendSetActiveTab(IntPtr wndHandle, string tabId)
        {
            SendPipeMessage("ShellSetActiveTab", new ShellSetActiveTabCommand(wndHandle, tabId));
        }

        public void SendTabTitleChanged(IntPtr wndHandle, string tabId, string title)
        {
            SendPipeMessage("ShellTabTitleChanged", new ShellTabTitleChangedCommand(wndHandle, tabId, title));
        }

        public void SendWndActivated(IntPtr wndHandle)
        {
            SendPipeMessage("ShellWndActivated", new ShellWndActivatedCommand(wndHandle));
        }

        public void SendWndClosed(IntPtr wndHandle)
        {
            SendPipeMessage("ShellWndClosed", new ShellWndClosedCommand(wndHandle));
        }

        /// <summary>
        /// With a zero handle, the message goes out for the last used shell window if there is one;
        /// otherwise IntPtr.Zero is sent unchanged. This overload does not check IsEnabled itself.
        /// </summary>
        public void SendSetConnection(IntPtr wndHandle, string serviceUuid, string systemId, string connectionName,
            string client, string user, string language)
        {
            if (wndHandle == IntPtr.Zero && ShellWindow.LastUsedShellWindow != null)
            {
                wndHandle = ShellWindow.LastUsedShellWindow.HWND;
            }
            SendPipeMessage("ShellWndSetConnectionName",
                new ShellWndSetConnectionNameCommand(wndHandle, serviceUuid, systemId, connectionName, client, user, language));
        }

        /// <summary>
        /// Takes all connection values from the active primary connection. Nothing is sent when
        /// there is no such connection, when its state is not Connected, or when IsEnabled is
        /// false.
        /// </summary>
        public void SendSetConnection(IntPtr wndHandle)
        {
            Connection connection = FederatedRuntime.INSTANCE.ActivePrimaryConnection;
            if (connection != null && connection.Status.State == ConnectionState.Connected)
            {
                string systemId = connection.SystemId;
                // When IsSet reports no system id and the connection is an HttpConnection, the
                // SystemId system parameter of that connection is used instead.
                if (!systemId.IsSet() && connection is HttpConnection)
                {
                    var httpConnection = connection as HttpConnection;
                    systemId = ((Connection)httpConnection).GetSysParamValue(SystemInfoParamT.SystemId);
                }
                ILandscapeItem landscapeService = connection.LandscapeService;
                if (IsEnabled)
                {
                    SendPipeMessage("ShellWndSetConnectionName",
                        new ShellWndSetConnectionNameCommand(wndHandle, landscapeService.GUID, systemId, connection.Name,
                            connection.Client, connection.CurrentUser, connection.Language));
                }
            }
        }

        public void SendTitleChanged(IntPtr wndHandle, string title)
        {
            SendPipeMessage("ShellWndTitleChanged", new ShellWndTitleChangedCommand(wndHandle, title));
        }

        public void SendCookieAdded(string connectionName, string url, string setCookieHeaderCmd)
        {
            SendPipeMessage("ShellWndCookieAdded", new ShellWndCookieAdded(connectionName, url, setCookieHeaderCmd));
        }

        public void SendSetLoginData(LoginData loginData)
        {
            SendPipeMessage("ShellWndSetLoginData", new ShellWndSetLoginDataCommand(loginData));
        }

        /// <summary>
        /// Synchronous query inside a Footprint scope: the answer is cast to ParamPipeMessage and
        /// converted into a ConnectionState.
        /// </summary>
        public ConnectionState GetConnectionStatus(string connectionName)
        {
            using (new Footprint())
            {
                PipeAnswer answer = SendPipeMessage("ShellWndGetConnectionState", new ShellWndGetConnectionState(connectionName));
                return NdaObjectConverter.PipeMessageToConnectionState((ParamPipeMessage)answer);
            }
        }

        /// <summary>
        /// Follows the same request-and-convert pattern as GetConnectionStatus, for the login data
        /// of the named connection.
        /// </summary>
        public object GetLoginData(string connectionName)
        {
            using (new Footprint())
            {
                PipeAnswer answer = SendPipeMessage("ShellWndGetLoginData", new ShellWndGetLoginData(connectionName));
                return NdaObjectConverter.PipeMessageToLoginData((ParamPipeMessage)answer);
            }
        }

        /// <summary>
        /// The answer is handed to NdaCookieHandler together with the connection name and URL, and
        /// the returned bool is whatever ParseCookies reports.
        /// </summary>
        public bool GetCookiesForUrl(string connectionName, string url)
        {
            using (new Footprint())
            {
                PipeAnswer answer = SendPipeMessage("ShellWndGetCookiesForUrl", new ShellWndGetCookiesForUrl(connectionName, url));
                return _ndaCookieHandler.ParseCookies(connectionName, url, (ParamPipeMessage)answer);
            }
        }
    }
}
