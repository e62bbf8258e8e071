using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.model;
using dramevel.nw.nwbc.core.implementation.runtime;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.extension_api.plugins;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.remoting.implementation;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.runtime.implementation.favorites;
using dramevel.nw.nwbc.runtime.implementation.history;
using dramevel.nw.nwbc.settings;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using ModelConnectionType = dramevel.nw.nwbc.model.api.runtime.ConnectionType;
using RemotingConnectionType = dramevel.nw.nwbc.remoting.implementation.ConnectionType;
using ToolTipIcon = System.Windows.Forms.ToolTipIcon;

namespace dramevel.nw.nwbc.core.implementation
{
    /// <summary>Direction of a traced message (into or out of the shell).</summary>
    public enum EventInOut
    {
        IN,
        OUT
    }

    /// <summary>
    /// The shell application (NWBC.exe creates and runs it on the UI thread). On start it builds the runtime over its
    /// UI callback (RuntimeUi) and starts it: the runtime logs on to the startup connection and opens the shell window,
    /// or shows the system selection. It holds the program-wide services the screens use.
    /// </summary>
    public class App : Application
    {
        private static FlowDirection _flowDirection = FlowDirection.LeftToRight;
        private int _animationLocks;
        private bool _isRecording;

        public App()
        {
            MainThread = Thread.CurrentThread;
            ShutdownMode = ShutdownMode.OnExplicitShutdown;
            NavigationController = new NavigationController();
            TabManager = new TabManager();
        }

        public new static App Current
        {
            get { return (App)Application.Current; }
        }

        public static App CurrentApp
        {
            get { return Current; }
        }

        public static Settings SETTINGS
        {
            get { return Settings.INSTANCE; }
        }

        public static FederatedRuntime FederatedRuntime
        {
            get { return FederatedRuntime.INSTANCE; }
        }

        public static RuntimeUi RuntimeUI { get; private set; }

        public static ProcessLifecycle ProcessLifecycle { get; } = new ProcessLifecycle();

        public static PluginManager PluginManager { get; } =
            new PluginManager(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, PluginManager.PLUGIN_FOLDER));

        /// <summary>The thread the shell's windows live on.</summary>
        public static Thread MainThread { get; private set; }

        /// <summary>User agent handed to browsers that run in an external process (null: their own).</summary>
        public static string GlobalUserAgent { get; set; }

        public static string Version
        {
            get
            {
                Assembly assembly = typeof(App).Assembly;
                AssemblyInformationalVersionAttribute info = assembly.GetCustomAttribute<AssemblyInformationalVersionAttribute>();
                return info != null ? info.InformationalVersion : assembly.GetName().Version.ToString();
            }
        }

        public static string BuildDate
        {
            get { return File.GetLastWriteTime(typeof(App).Assembly.Location).ToString("d"); }
        }

        /// <summary>Reading direction of the shell (right-to-left for RTL logon languages); a change is announced by RtlChanged.</summary>
        public static FlowDirection FlowDirection
        {
            get { return _flowDirection; }
            set
            {
                if (_flowDirection != value)
                {
                    _flowDirection = value;
                    Current?.RtlChanged?.Invoke(Current, EventArgs.Empty);
                }
            }
        }

        public NavigationController NavigationController { get; private set; }

        public TabManager TabManager { get; private set; }

        /// <summary>The runtime's recents (the jump list and the speed bar read the same list the canvases fill).</summary>
        public RecentsManager RecentsManager => FederatedRuntime.INSTANCE.RecentsManager;

        /// <summary>The favourites' manager (it loads the favourites when it is made).</summary>
        public FavoritesManager FavoritesManager => FavoritesManager.Instance;

        public event EventHandler RtlChanged;

        public event EventHandler OnRecordingStateChanged;

        /// <summary>While true, navigations and element events of the canvases are recorded (test automation).</summary>
        public bool IsRecording
        {
            get { return _isRecording; }
            set
            {
                if (_isRecording != value)
                {
                    _isRecording = value;
                    OnRecordingStateChanged?.Invoke(this, EventArgs.Empty);
                }
            }
        }

        public bool IsNavigating { get; set; }

        public bool IsInDragDropState { get; set; }

        public bool IsAnimationAllowed
        {
            get { return _animationLocks == 0 && SystemParameters.ClientAreaAnimation; }
        }

        public bool IsTabAnimationAllowed
        {
            get { return IsAnimationAllowed && (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.ENABLE_TAB_ANIMATION); }
        }

        /// <summary>Suppresses animations (e.g. while many tabs are opened) until ResetAnimationLock.</summary>
        public void SetAnimationLock()
        {
            _animationLocks++;
        }

        public void ResetAnimationLock()
        {
            _animationLocks = 0;
        }

        /// <summary>The favourites' manager, for the callers that await it.</summary>
        public Task<FavoritesManager> GetFavoritesManager()
        {
            return Task.FromResult(FavoritesManager);
        }

        public void CanvasElementEvent(ICanvasContainer canvasContainer, object elementEvent)
        {
            Log.Debug("Recorded element event ", elementEvent, " in ", canvasContainer);
        }

        public void NavigationEvent(Node node, LsapiNavMode mode)
        {
            Log.Debug("Recorded navigation to ", node, " mode=", mode);
        }

        /// <summary>
        /// Starts the program again: into the connection of the given landscape service, or (null) into the system
        /// selection. This instance then ends.
        /// </summary>
        public void Restart(string serviceGuid)
        {
            using (new Footprint(null, "serviceGuid=", serviceGuid))
            {
                string arguments = serviceGuid.IsSet()
                    ? "/connectionid=" + serviceGuid
                    : CommandLineOptions.SYSTEMSELECTOR_OPTION;
                Process.Start(new ProcessStartInfo(SystemUtil.GetMainAssembly().Location, arguments) { UseShellExecute = false });
                ProcessLifecycle.CloseApp();
            }
        }

        protected override void OnStartup(StartupEventArgs e)
        {
            using (new Footprint())
            {
                base.OnStartup(e);
                SetTraceLevelFromConfig();
                UiStatus.Handler = new CanvasWindow.UiStatusHandler();
                SystemUtil.ErrorDialog = new util.ConfigurationMessageDialog();
                LogInfrastructure.LoggedException += new util.LoggedExceptionViewer().OnLoggedException;
                RuntimeUI = new RuntimeUi();
                dramevel.nw.nwbc.model.runtime.RuntimeServices.UiCallbacks = RuntimeUI;
                new FederatedRuntime(RuntimeUI);
                httpruntime.core.HttpRuntime.INSTANCE.XmlDownloader = XmlDownloadScreen.Downloader;
                ScreenManager.ScreenManager.IsActive = NwbcConfig.INSTANCE.GetSinglePropertyValue<bool>(CfgEnums.ENABLE_WINDOW_MANAGER, false);
                ScreenManager.ScreenManager.IsWindowManagerActive.Value = ScreenManager.ScreenManager.IsActive;
                ui.theme.ThemeSwitch.RestoreTheme();
                // The GUI environment is made once, on the UI thread, where GUI sessions and their host controls live.
                uiutil.api.UI.Thread.Run(new uiutil.api.Task((a, b) => sapgui.SapGuiController.INSTANCE.Initialize()));
                // Once, before the runtime's logon, which asks the desktop agent for another shell's logon and tells it this one.
                desktopagent.NdaHandler.Instance.Start();
                RuntimeUI.StartRuntimeInBackground();
                Task.Run(() => processagent.ProcAgentWrapper.Instance.OpenConnection());
            }
        }

        protected override void OnExit(ExitEventArgs e)
        {
            desktopagent.NdaHandler.Instance.SendProcessDestroyed();
            SETTINGS.Persist();
            base.OnExit(e);
        }

        /// <summary>A value of the logon data of the active connection.</summary>
        public static string GetSystemInfo(SystemInfoString info)
        {
            Connection connection = FederatedRuntime?.ActivePrimaryConnection;
            if (connection == null)
            {
                return null;
            }
            switch (info)
            {
                case SystemInfoString.System:
                    return connection.SystemId;
                case SystemInfoString.User:
                    return connection.CurrentUser;
                case SystemInfoString.Client:
                    return connection.Client;
                case SystemInfoString.Language:
                case SystemInfoString.UserLanguage:
                    return connection.Language;
                case SystemInfoString.SystemClient:
                    return connection.SystemId + "/" + connection.Client;
                case SystemInfoString.UserLanguageAndSystemClient:
                    return connection.CurrentUser + " (" + connection.Language + ") " + connection.SystemId + "/" + connection.Client;
                case SystemInfoString.SystemClientAndUserLanguage:
                    return connection.SystemId + "/" + connection.Client + " " + connection.CurrentUser + " (" + connection.Language + ")";
            }
            return null;
        }

        /// <summary>A system parameter the back end of the active connection sent at logon.</summary>
        public static string GetSystemParam(SystemInfoParamT param)
        {
            return FederatedRuntime?.ActivePrimaryConnection?.GetSysParamValue(param);
        }

        /// <summary>The sap-nwbc:// URL that starts the program directly into the active connection (and the tab's page).</summary>
        public static string GetDirectStartupUrl(TabModel tab)
        {
            Connection connection = FederatedRuntime?.ActivePrimaryConnection;
            if (connection == null)
            {
                return null;
            }
            RemotingConnectionType type = connection.Type == ModelConnectionType.FIORI ? RemotingConnectionType.Fiori
                : connection.Type == ModelConnectionType.CONNECTION_TYPE_PORTAL ? RemotingConnectionType.Portal
                : RemotingConnectionType.Abap;
            return SapNwbcUrl.Render(connection.Url, type, connection.CurrentUser, null, connection.Client, connection.Language,
                false, tab?.NavigationContext?.Node?.Url);
        }

        /// <summary>Writes a marker into the message trace (to relate traced window messages to shell actions).</summary>
        public static void SendMsgSpyComment(string comment, IntPtr hwnd, EventInOut direction = EventInOut.IN)
        {
            Log.Verbose("MsgSpy ", direction, " hwnd=", hwnd, ": ", comment);
        }

        /// <summary>The direction as a number (0 in, 1 out).</summary>
        public static void SendMsgSpyComment(string comment, IntPtr hwnd, int direction)
        {
            SendMsgSpyComment(comment, hwnd, (EventInOut)direction);
        }

        /// <summary>Closes the start screen once the first window shows (the shell has no splash image: nothing to close).</summary>
        public static void CloseSplash()
        {
        }

        /// <summary>Sets the trace level to the one chosen on the Support page (TRACE_LEVEL: a level's name or number), where one is.</summary>
        internal static void SetTraceLevelFromConfig()
        {
            if (Enum.TryParse(NwbcConfig.INSTANCE.GetSinglePropertyValue<string>(CfgEnums.TRACE_LEVEL), true, out TraceLevel level))
            {
                LogInfrastructure.TraceLevel = level;
            }
        }

        /// <summary>Tells the user (tray balloon) that the trace runs at a detailed level, which slows the program.</summary>
        public static void WarnAboutTraceLevel()
        {
            TraceLevel level = LogInfrastructure.TraceLevel;
            if (level == TraceLevel.Info || level == TraceLevel.Verbose)
            {
                NwbcTextID levelText = level == TraceLevel.Verbose
                    ? NwbcTextID.TXT_NWBC_PV_RT_GLOBAL_TRACE_LEVEL_VERBOSE
                    : NwbcTextID.TXT_NWBC_PV_RT_GLOBAL_TRACE_LEVEL_INFO;
                NwbcTrayIcon.INSTANCE.ShowBalloonNoTrace(ToolTipIcon.Warning, Translation.Get(NwbcTextID.TXT_NWBC_PROPERTY_RT_GLOBAL_TRACE_LEVEL),
                    Translation.Get(levelText), null);
            }
        }
    }
}
