/*
 * Bridges the shell's connections, canvases and landscape to SapguiEnvironment, which drives the
 * WinGui client. CreateSession turns a connection, an optional shortcut tag and login data into
 * one CreateSessionParameter and hands it to SapguiEnvironment together with a new
 * SapGuiSessionEx. Most other public methods forward a session id or handle to SapguiEnvironment.
 * The class also implements the environment's callback interfaces: it wraps sessions the GUI opens
 * itself, reacts to pipe start and pipe shutdown, and merges landscape entries written by the GUI
 * dialogs. Initialize must run first, since it creates SapguiEnvironment.INSTANCE with this object
 * as all three listeners. _protocolversion, _shuttingDown, _useGuiSystemPrefix and _uiListener are
 * the state shared across these calls.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Interop;
using dramevel.nw.nwbc;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.ui;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.api.windowexternal;
using dramevel.nw.nwbc.remoting.implementation;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.sapgui_com.api;
using dramevel.nw.nwbc.sapguiruntime.core;
using dramevel.nw.nwbc.settings;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using ambit = dramevel.nw.nwbc.util.trace.ambit;
using dramevel.nw.nwbc.util.win32;
using winformsUI = System.Windows.Forms;
using dramevel.nw.nwbc.core.implementation.ui.controls;
using static dramevel.nw.nwbc.sapgui_com.api.SapguiEnvironment;
using System.Net.Http;
using System.Xml.Linq;
using dramevel.nw.nwbc.core.implementation.ScreenManager;

namespace dramevel.nw.nwbc.core.implementation.sapgui
{
    internal class SapGuiController : ISapguiSessionService, IPipeListener, ISapGuiLogonDialogListener
    {
        /// <summary>
        /// The only instance, since the constructor is private. Initialize must still be called on
        /// it before the environment exists.
        /// </summary>
        public static readonly SapGuiController INSTANCE = new SapGuiController();


        /// <summary>
        /// Holds a landscape GUID and a logon description name, later copied into
        /// CreateSessionParameter. Two empty strings mean no matching description was found.
        /// </summary>
        internal class SapLogonSystemDescription
        {
            public SapLogonSystemDescription(string uuid, string name)
            {
                Uuid = uuid;
                Name = name;
            }

            public string Uuid { get; set; }
            public string Name { get; set; }
        }

        public enum ThemeSwitchResult
        {
            RestartNeeded,
            Done
        }

        /// <summary>
        /// The result depends only on SapguiEnvironment.IsSapguiRunning: RestartNeeded while the
        /// GUI client runs, otherwise Done, with no further work done here.
        /// </summary>
        public static ThemeSwitchResult SwitchToTheme(string theme)
        {
            if(SapguiEnvironment.IsSapguiRunning)
            {     // SAP GUI is running, we cannot switch the theme during runtime.
                return ThemeSwitchResult.RestartNeeded;
            }

            // no change needed.
            return ThemeSwitchResult.Done;
        }

        /// <summary>
        /// Set from the pipe handshake in OnPipeUpAndRunning and zero until then, so GetFullTitle
        /// adds no system prefix before the pipe is up.
        /// </summary>
        private int _protocolversion;

        public int Protocolversion { get { return _protocolversion; } }

        private static bool SameHost(SapguiUrl url, string connUrl)
        {
            try
            {
                Uri u = new Uri(connUrl);
                return url.Host.ToLower() == u.Host.ToLower();
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// An empty or null connection client is a wildcard. With connClient "" any url.Client
        /// matches; with "100" only "100" does.
        /// </summary>
        private static bool SameClient(SapguiUrl url, string connClient)
        {
            return string.IsNullOrEmpty(connClient) || url.Client == connClient;
        }

        /// <summary>
        /// Same wildcard rule as SameClient, applied to the connection's SYSTEM_INSTANCE value.
        /// </summary>
        private static bool SameSystemService(SapguiUrl url, string sipSystemService)
        {
            return string.IsNullOrEmpty(sipSystemService) || url.Service == sipSystemService;
        }
 
        /// <summary>
        /// Tries up to three sources in order: the given connection if host, client and instance
        /// all match the url; otherwise the first non-Fiori HttpConnection in
        /// FederatedRuntime.Connections that matches; otherwise the given connection again, if a
        /// url rebuilt from url.Url has a different host that matches it. The landscape GUID and
        /// SaplogonDescrProperty are returned only when a source is found and its property is
        /// non-empty.
        /// </summary>
        private static SapLogonSystemDescription GetSaplogonSystemDescriptionForUrl(SapguiUrl url, HttpConnection  connectionParam)
        {
            using (new Footprint<Ambits.SapGui>())
            {
                SapLogonSystemDescription description = new SapLogonSystemDescription("", "");

                HttpConnection connection = connectionParam;
                // Any one mismatch among host, client or instance drops the given connection and
                // starts the search over all connections.
                if (!SameHost(url, connectionParam.Url) || !SameClient(url, connectionParam.Client) || !SameSystemService(url, connectionParam.GetSysParamValue(SystemInfoParamT.SYSTEM_INSTANCE)))
                {
                    Log.Verbose("It is not the same host or it is not the same client or it is not the same system service (instance no.) => so we have to search through all connections to find a sapgui logon description");
                    connection = null;
                    // The first fitting connection wins, so enumeration order decides between
                    // several connections with the same host, client and instance.
                    foreach (Connection conn in App.FederatedRuntime.Connections)
                    {
                       if (conn is HttpConnection httpConn && !httpConn.IsFiori)
                        {
                            if (SameHost(url, conn.Url) && SameClient(url, conn.Client) && SameSystemService(url, httpConn.GetSysParamValue(SystemInfoParamT.SYSTEM_INSTANCE)))
                            {
                                connection = httpConn;
                                Log.Verbose("Found a connection which fits to the sapgui url host and the client and the system service (instance no.) => " + connection.Name);
                                break;
                            }
                        }
                    }

                    if (connection == null)
                    {
                        // the url may be modified by VHost
                        Log.Verbose("No connection found with the same host as the sapgui url host => " + url.Host + ". Check if this is a webdispatcher case");
                        // Re-parsing the raw url.Url gives the host before any change to url.Host.
                        // This path is taken only when that host differs from the current one and
                        // matches the given connection.
                        SapguiUrl origUrl = new SapguiUrl(url.Url);
                        if (url.Host != origUrl.Host && SameHost(origUrl, connectionParam.Url) && SameClient(origUrl, connectionParam.Client) && SameSystemService(origUrl, connectionParam.GetSysParamValue(SystemInfoParamT.SYSTEM_INSTANCE)))
                        {
                        Log.Verbose("Found the original HttpConnection which creates the sapgui url => " + connectionParam.Name);
                        connection = connectionParam;
                        }
                    }
                }
                // A connection found ... set to description.
                if (connection != null && !string.IsNullOrEmpty(connection.SaplogonDescrProperty))
                {
                    Log.Debug("Take Saplogon Description '", connection.SaplogonDescrProperty, "' from connection '", connection.Name, "'");
                    description.Uuid = connection.LandscapeService.GUID;
                    description.Name = connection.SaplogonDescrProperty;
                    return description;
                }
                return description;
            }
        }

        /// <summary>
        /// Only containers of type SAP_GUI contribute a session id; null or other containers give
        /// "". For example, switching from a browser tab to a GUI tab with session 5 sends ("",
        /// "5"). When both ids are empty, SapguiEnvironment is not called.
        /// </summary>
        public static void HandleUiTabChanged(CanvasContainerBase containerToHide, CanvasContainerBase containerToShow)
        {
            string sessionIdToHide = string.Empty;
            string sessionIdToShow = string.Empty;

            if (containerToHide != null && containerToHide.CanvasAppType == CanvasAppType.SAP_GUI)
            {
                sessionIdToHide = containerToHide.SessionInfo.Session.Id + "";
            }

            if (containerToShow != null && containerToShow.CanvasAppType == CanvasAppType.SAP_GUI)
            {
                sessionIdToShow = containerToShow.SessionInfo.Session.Id + "";
            }

            if (!string.IsNullOrEmpty(sessionIdToHide) || !string.IsNullOrEmpty(sessionIdToShow))
            {
                SapguiEnvironment.TabChanged(sessionIdToHide, sessionIdToShow);
            }
        }

        /// <summary>
        /// Must run on the UI thread, which AssureUiThread checks. The third button exists only
        /// when errorUrl is given. The "do not show again" choice is stored under
        /// "FallbackToWebguiWarning" but not persisted permanently.
        /// </summary>
        public static void ShowFallbackToWebguiWarningDialog(CanvasWindow optionalOwner, string errorUrl)
        {
            using (new Footprint<Ambits.SapGui>())
            {
                CoreUiUtil.AssureUiThread();

                string fallbackToWebguiText = Translation.Get(NwbcTextID.SH_FALLBACK_WEBGUI_TEXT, "1638715");

                string dialogHeaderText = Translation.Get(NwbcTextID.SH_SAPGUI_INTEGR_HEADER);
                string okButtonText = Translation.Get(NwbcTextID.SH_OK_BUTTON);

                string showNoteButtonText = null;
                if (null != errorUrl)
                {
                    showNoteButtonText = Translation.Get(NwbcTextID.SH_SHOW_NOTE_BUTTON);
                }

                MessageDialog.Form dialog = new MessageDialog.Form(dialogHeaderText, fallbackToWebguiText,
                    MessageDialogCanvas.Icon.Warning, okButtonText, okButtonText, showNoteButtonText);
                dialog.Owner = optionalOwner;
                dialog.ChoiceType = MessageDialog.Form.ChoiceT.DoNotShowAgainRememberDefaultBtn;
                dialog.ChoiceId = "FallbackToWebguiWarning";
                dialog.PermanentlyPersistChoice = false;

                string res = MessageDialog.Show(dialog);
                // With a null errorUrl, showNoteButtonText is null as well, so the null check
                // keeps a null result from opening a page.
                if (res == showNoteButtonText && null != errorUrl)
                {
                    ProcessUtil.StartUrlInIE(errorUrl);
                }
            }
            return;
        }

        /// <summary>
        /// The prefix is prepended only when the pipe protocol is 16 or higher, the prefix is set,
        /// and either the SAPGUI_PREFIX_IN_TAB config value or the registry flag read in Initialize
        /// is on. For example, prefix "ABC" with title "Display" gives "ABC Display".
        /// </summary>
        public string GetFullTitle(string prefix, string title)
        {
            if (_protocolversion >= 16 && prefix.IsSet())
            {
                bool forceMode = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.SAPGUI_PREFIX_IN_TAB, false);
                if (forceMode || _useGuiSystemPrefix)
                {
                    title = prefix + " " + title;
                }
            }

            return title;
        }

        /// <summary>
        /// If SapguiEnvironment has not been created yet, the method reports WINGUI_NOT_INSTALLED
        /// and false. Otherwise both the answer and errorCode come from the environment instance.
        /// </summary>
        public static bool CanBeOpenedInWinGui(SapguiUrl url, RfcDestinationDetails rfcDestinationDetails, bool trace, out SapguiEnvironment.WinguiProblem errorCode)
        {
            var thisEnvironment = SapguiEnvironment.INSTANCE;
            if (thisEnvironment == null)
            {
                Log.Error("SapguiEnvironment not initialized yet, cannot check WinGui for url: ", url);
                errorCode = SapguiEnvironment.WinguiProblem.WINGUI_NOT_INSTALLED;
                return false;
            }

            if (!SapguiEnvironment.INSTANCE.CanBeOpenedInWinGui(url, rfcDestinationDetails, trace, out errorCode))
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Builds the parameters in stages, and each later stage overwrites earlier values, so the
        /// order sets precedence. The stages are: connection-derived values, logon ticket, defaults
        /// and RFC user, popup login data, URL values when the active primary connection is a
        /// FioriConnection, and finally shortcut values. Returns null while shutting down;
        /// otherwise it returns the new session wrapper at once.
        /// </summary>
        public ISapGuiSession CreateSession(SapguiUrl url, ISessionInfo sessionInfo, IScreenshotWindow callingWindow, winformsUI.Control parentalControl, ISessionListener listener, object tag, RfcDestinationDetails rfcDetails)
        {
            Connection connection = sessionInfo.Session != null ? sessionInfo.Session.Connection : null;
            AccSettings accSettings = CurrentAccSettings();

            // Take over the language from the connection, if set and not PrimaryAppInfo
            string language = "";
            string client = "";
            string user = "";
            bool useWorkplaceModeConfigTheme = false;
            // This default stays in force for every connection that is not a SapGuiConnection.
            SapGuiLogonMode sapGuiLogonMode = SapGuiLogonMode.SAPLOGON_MODE_ALL_DATA;
            SapLogonSystemDescription description = new SapLogonSystemDescription("", "");
            // For a non-Fiori HTTP connection, language and client come from the connection, the
            // logon description comes from the host, client and instance lookup, and workplace
            // mode follows the current appearance setting.
            if (connection is HttpConnection httpConnection && !httpConnection.IsFiori)
            {
                language = httpConnection.Language ?? "";
                client = httpConnection.Client ?? "";
                description = GetSaplogonSystemDescriptionForUrl(url, httpConnection);
                useWorkplaceModeConfigTheme = CurrentSapguiAppearance().ActivateWorkplaceMode == SapguiAppearance.TriStateMode.ON;
            }
            bool SncNoSso = false;

            // For a SapGuiConnection, the description comes straight from its landscape service. A
            // shortcut service replaces it again and also writes its Command into url.Transaction,
            // which changes the caller's url object.
            if (connection as SapGuiConnection != null)
            {
                SapGuiConnection sapGuiConnection = connection as SapGuiConnection;
                description.Uuid = sapGuiConnection.LandscapeService.GUID;
                description.Name = sapGuiConnection.ServiceName ?? "";
                if (sapGuiConnection.LandscapeService is LandscapeServiceShortcut landscapeShortcut)
                {
                    description.Uuid = landscapeShortcut.GUID;
                    description.Name = landscapeShortcut.Description;
                    url.Transaction = landscapeShortcut.Command;
                    Log.Verbose("SapGuiController: The connection is of type Shortcut. Use landscapeShortcut.Description ( " + description + " ) and landscapeShortcut ( " + landscapeShortcut.Command + " ) as CreateSession parameters");
                }
               
                // The shell language is used only when the connection language is null; an empty
                // string is kept as it is.
                language = sapGuiConnection.Language ?? GetLanguageFromShell();
                client = sapGuiConnection.Client ?? "";
                user = sapGuiConnection.CurrentUser ?? "";

                // set sap gui logon mode if language, client and username are set
                sapGuiLogonMode = SapGuiLogonMode.SAPLOGON_MODE_USER_DATA;

                if (language.IsSet() && client.IsSet() && user.IsSet())
                {
                    sapGuiLogonMode = SapGuiLogonMode.SAPLOGON_MODE_ALL_DATA;
                }
                SncNoSso = sapGuiConnection.SncNoSso;
                Log.Verbose("SapGuiController: SAP GUI connection SncNoSso Flag is currently set to "+ SncNoSso);
            }

            // Checked after the connection values are gathered but before any session object
            // exists; callers must handle a null result.
            if(_shuttingDown)
            {
                return null;
            }
            using (new Footprint<Ambits.SapGui>(null, url, ", callingWindow=", callingWindow))
            {
                App.SendMsgSpyComment("SapGuiController.CreateSession(\"" + url.Transaction + "\")", IntPtr.Zero);

                // Reuses the id of the hosting session when there is one, so the GUI session and
                // the shell session share an id.
                SessionId sessionId = (sessionInfo.Session != null ? sessionInfo.Session.Id : null) ?? new SessionId();
                SapGuiSessionEx sapGuiSessionEx = new SapGuiSessionEx(sessionId, callingWindow, parentalControl, listener);
                sapGuiSessionEx.IsSapGuiConnection = connection is SapGuiConnection;

                SapguiEnvironment.CreateSessionParameter createSessionParameter = new SapguiEnvironment.CreateSessionParameter();

                if (sessionInfo.Session != null)
                {
                    // Logon tickets are resolved only when the session's connection implements
                    // ISapGuiSso2.
                    ISapGuiSso2 guiSso2 = sessionInfo.Session.Connection as ISapGuiSso2;

                    // Sap GUI ticket is asked only in workplace mode and Sap GUI Login via dialog
                    if (guiSso2 != null)
                    {
                        ActivateWorkplaceModeFallback();
                        // Every "http:" in the url becomes "https:" before the cookie is
                        // requested. A null cookie leaves the ticket type unchanged.
                        createSessionParameter.LogonTicket = guiSso2.GetSso2Cookie(url.Url.Replace("http:", "https:"));     // will ask the user for a certificate
                        if (createSessionParameter.LogonTicket != null)
                        {
                            createSessionParameter.LogonTicketType = SapguiEnvironment.LogonTicketType.TYPE_SSO2;
                        }

                        // Override logon ticket even with shortcut credentials if present
                        if (tag is SapShortcut)
                        {
                            createSessionParameter.LogonTicketType = GetLogonTicketTypeFromShortcut(tag as SapShortcut);
                        }

                        // In the fallback the connection supplies a ticket for the url, client and
                        // system id. Its kind is mapped to the environment's enum, and any unknown
                        // kind means no ticket.
                        if (createSessionParameter.LogonTicketType == SapguiEnvironment.LogonTicketType.TYPE_NO_LOGON_TICKET)
                        {
                            // no implicit login
                            switch (guiSso2.GetSapguiLogonTicket(url, url.Client, url.SystemId, out createSessionParameter.LogonTicket))
                            {
                                case dramevel.nw.nwbc.sapgui_com.api.LogonTicketType.CERTIFICATE:
                                    createSessionParameter.LogonTicketType = SapguiEnvironment.LogonTicketType.TYPE_CERT;
                                    break;
                                case dramevel.nw.nwbc.sapgui_com.api.LogonTicketType.SSO2:
                                    createSessionParameter.LogonTicketType = SapguiEnvironment.LogonTicketType.TYPE_SSO2;
                                    break;
                                default:
                                    createSessionParameter.LogonTicketType = SapguiEnvironment.LogonTicketType.TYPE_NO_LOGON_TICKET;
                                    break;
                            }
                        }
                    }
                }

                // With RFC details, the primary logon user is passed only when SameUser is set and
                // an empty user otherwise. Without RFC details the primary logon user is always
                // used.
                if (rfcDetails != null)
                {
                    createSessionParameter.User = rfcDetails.SameUser ? App.FederatedRuntime.ActivePrimaryLogonUser : "";

                }
                else
                {
                    createSessionParameter.User = App.FederatedRuntime.ActivePrimaryLogonUser;
                }
                createSessionParameter.ParentWindow = parentalControl;
                createSessionParameter.Url = url;
                createSessionParameter.Language = language;
                createSessionParameter.Client = client;
                // The password starts as null; only popup login data below sets it, while a
                // shortcut passes its own value through PasswordEncrypted.
                createSessionParameter.Password = null;
                createSessionParameter.SaplogonSystemDescriptionUuid = description.Uuid;
                createSessionParameter.SaplogonSystemDescriptionName = description.Name;
                createSessionParameter.SapguiAppearance = CurrentSapguiAppearance();
                // Workplace mode is ON only in the non-Fiori HTTP case computed above; a
                // FioriConnection may override it below.
                createSessionParameter.SapguiAppearance.ActivateWorkplaceMode = useWorkplaceModeConfigTheme ? SapguiAppearance.TriStateMode.ON : SapguiAppearance.TriStateMode.OFF;
                createSessionParameter.LogonMode = sapGuiLogonMode;
                createSessionParameter.rfcDetails = rfcDetails;
                createSessionParameter.SncNoSso = SncNoSso;
                createSessionParameter.isGuiConnection = connection as SapGuiConnection != null;
                createSessionParameter.AccSettings = SapguiEnvironment.CurrentAccSettings();

                // if the Sap Gui connection was started over app settings
                if (connection as SapGuiConnection != null)
                {   
                    SapGuiConnection _sapGuiConnection = connection as SapGuiConnection;
                    if (_sapGuiConnection.SapGuiLoginData != null)
                    {
                        if (_sapGuiConnection.SapGuiLoginData.IsLoggedInViaPopup)
                        {
                            Log.Verbose("SapGuiController.CreateSession => Detected that the SAP GUI connection do not use SNC and needs to fill some credentials");
                            createSessionParameter.User = _sapGuiConnection.SapGuiLoginData.LoginUser;
                            createSessionParameter.Client = _sapGuiConnection.SapGuiLoginData.Client;
                            createSessionParameter.Language = _sapGuiConnection.SapGuiLoginData.LoginLanguage;
                            createSessionParameter.Password = _sapGuiConnection.SapGuiLoginData.Password;
                        }
                    }
                }
                 

                FederatedRuntime runtime = FederatedRuntime.INSTANCE;
                Connection currentConnection = runtime.ActivePrimaryConnection;
                // This test uses the runtime's active primary connection, not the session's
                // connection. When that is a FioriConnection, language, client and user come from
                // the url, and a missing user is taken from SapguiEnvironment's reusable-session
                // lookup.
                if (currentConnection as FioriConnection != null)
                {
                    // Hard to check that the language code is a backend one
                    createSessionParameter.Language = url.Language;
                    createSessionParameter.Client = url.Client;
                    createSessionParameter.User = url.User;
                    if (!url.User.IsSet())
                    {
                        createSessionParameter.User = SapguiEnvironment.INSTANCE.GetUserForReusableSessions(url.SystemId, url.Client, url.Language);
                    }
                    createSessionParameter.SapguiAppearance.ActivateWorkplaceMode = SapguiEnvironment.CurrentSapguiAppearance().ActivateWorkplaceMode;
                }

                // Shortcut values are applied last, so they beat every source above and clear the
                // logon description.
                if(tag is SapShortcut)
                {
                    ConvertShortcutToSessionParameter(tag as SapShortcut, ref createSessionParameter);                    
                }
                
                SapguiEnvironment.CreateSession(createSessionParameter, sapGuiSessionEx, tag);

                // Traced as the OUT event matching the earlier comment, so both events bracket the
                // environment call.
                App.SendMsgSpyComment("SapGuiController.CreateSession(\"" + url.Transaction + "\")", IntPtr.Zero, EventInOut.OUT);

                return sapGuiSessionEx;
            }
        }

        /// <summary>
        /// Returns true without counting when there is no active connection or it is a
        /// SapGuiConnection. Otherwise it reads SYSTEM_ALTMODES, where 0 means no limit, and
        /// refuses when existing sessions plus this one exceed it. For example, with a limit of 6,
        /// a count of 6 gives 7 &gt; 6 and false, while a count of 5 gives true. Any exception is
        /// logged and the result is true.
        /// </summary>
        public bool IsNewSapGuiSessionPossible(SapguiUrl url, RfcDestinationDetails rfcDetails, ref int maxAltModes)
        {
            // check if there is already a WinGui Session for the backend system with the language, client and user
            FederatedRuntime runtime = FederatedRuntime.INSTANCE;
            Connection connection = runtime.ActivePrimaryConnection;
            if (connection == null || connection as SapGuiConnection != null)
            { // workaround: Connection object is not available for SAP GUI connections, no session counting
                return true;
            }
            try
            {
                // check the sessions in the same user context
                Connection subConnection = runtime.FindSubConnectionByUrl(url.Url);
                // Zeroed first, so the caller sees 0 if reading the system parameter throws.
                maxAltModes = 0;
                // A sub-connection matching the url takes precedence over the primary connection
                // as the source of the limit.
                maxAltModes = subConnection != null ? subConnection.GetSysParamValueT<int>(SystemInfoParamT.SYSTEM_ALTMODES) : connection.GetSysParamValueT<int>(SystemInfoParamT.SYSTEM_ALTMODES);
                if (maxAltModes == 0)
                {
                    return true;
                }

                String systemName = url.SystemId;
                String client = url.Client;
                String language = url.Language;
                String user = url.User;
                // we don't would like to get the product user for the backend id's, but we would like to get it for cloud id's.
                if(connection as HttpConnection != null && !(connection as HttpConnection).IsFiori)
                {
                    language = connection.Language ?? url.Language;
                    client = connection.Client ?? url.Client;
                }
                // The same reusable-session user lookup as in CreateSession, so both methods use
                // the same user for a FioriConnection with no url user.
                if ((connection as FioriConnection != null) && !url.User.IsSet())
                {
                    user = SapguiEnvironment.INSTANCE.GetUserForReusableSessions(url.SystemId, url.Client, url.Language);
                }
                int count = SapguiEnvironment.INSTANCE.GetSessionCount(systemName, client, user, language, rfcDetails);
                if ((count + 1) > maxAltModes) //plus currently requested session
                {
                    return false;
                }
            }
            catch (Exception e)
            {
                Log.LogException(e, "IsNewSapGuiSessionPossible throws an exception");
            }
            return true;
        }

        /// <summary>
        /// User and password together, or a logon ticket alone, give TYPE_SAP_SHORTCUT. A user
        /// without a password and without a ticket gives TYPE_NO_LOGON_TICKET.
        /// </summary>
        private SapguiEnvironment.LogonTicketType GetLogonTicketTypeFromShortcut(SapShortcut shortcut)
        {
            using (new Footprint<Ambits.SapGui>())
            {
                if (shortcut.User.IsSet() && shortcut.Password.IsSet())
                {
                    Log.Verbose("Shortcut contains credentials => LogonTicketType =  SapShortcut");
                    return SapguiEnvironment.LogonTicketType.TYPE_SAP_SHORTCUT;
                }
                else if(shortcut.LogonTicket.IsSet())
                {
                    Log.Verbose("Shortcut contains logon ticket => LogonTicketType =  SapShortcut");
                    // It seems that MYSAPSSO2= was removed in 770
                    return SapguiEnvironment.LogonTicketType.TYPE_SAP_SHORTCUT;
                }
                else
                {
                    return SapguiEnvironment.LogonTicketType.TYPE_NO_LOGON_TICKET;
                }
            }
        }

        /// <summary>
        /// Returns a language only when the UI5P_UPD_LANGUAGE config property exists and is true;
        /// for example, a login language "en" gives "EN". In every other case it returns "".
        /// </summary>
        private string GetLanguageFromShell()
        {
            string language = "";
            CfgProperty langFromUI5P = NwbcConfiguration.Instance.GetSingleProperty(CfgEnums.UI5P_UPD_LANGUAGE);
            if (langFromUI5P != null)
            {
                bool isUI5PLanguage = (bool)langFromUI5P.Value;
                if (isUI5PLanguage)
                {
                    language = FederatedRuntime.LoginLanguageForTranslationRefill;
                    if (!language.IsSet())
                    { 
                        return ""; 
                    }
                    return language.ToUpper();
                }
            }
            return language;
        }

        /// <summary>
        /// Overwrites user, language and client with the shortcut's values, even empty ones. It
        /// nulls both description fields and removes "MYSAPSSO2=" from a present ticket before
        /// converting it, so "MYSAPSSO2=abc" becomes "abc".
        /// </summary>
        private void ConvertShortcutToSessionParameter(SapShortcut shortcut, ref SapguiEnvironment.CreateSessionParameter p)
        {
            p.User = shortcut.User;
            p.Language = shortcut.Language;
            p.Client = shortcut.Client;
            p.PasswordEncrypted = shortcut.Password;
            p.SaplogonSystemDescriptionUuid = null;
            p.SaplogonSystemDescriptionName = null;
            p.guiParam = shortcut.GuiParm;
            if (shortcut.LogonTicket.IsSet())
            {
                p.LogonTicket = shortcut.LogonTicket.Replace("MYSAPSSO2=", "").AsSecureString();
            }
        }

        /// <summary>
        /// Pure forward to the environment instance, which must already exist.
        /// </summary>
        public static object GetGuiSessionObject(String sessionId, IntPtr hwndMainFrame)
        {
            return SapguiEnvironment.INSTANCE.GetGuiSessionObject(sessionId, hwndMainFrame);
        }


        /// <summary>
        /// Extractor initialisation is dispatched through UI.Thread.Run, and the extraction call
        /// that follows runs on the calling thread and fills extractedData.
        /// </summary>
        public static void ExtractDynproData(String sessionId, IntPtr hWndMainFrame, List<SapGuiTagData> fieldsToExtract,
                out SapguiEnvironment.ExtractedFieldDataList extractedData)
        {
            //UI.Thread is used to initialise the extractor DLL in 
            //a MVC thread (current thread)
            UI.Thread.Run(delegate (TaskState a, object[] b)
            {
                SapguiEnvironment.INSTANCE.InitExtractorPlugin(sessionId);
            });

            //continue with the data extraction part
            SapguiEnvironment.INSTANCE.ExtractDynproData(sessionId, hWndMainFrame, fieldsToExtract, out extractedData);            
        }

        /// <summary>
        /// This and the following static methods forward one session command to SapguiEnvironment
        /// and return its success flag unchanged.
        /// </summary>
        public static bool NavigateTo(String sessionId, SapguiUrl url)
        {
            return SapguiEnvironment.NavigateTo(sessionId, url);
        }

        public static bool SendOkCode(String sessionId, String okcode)
        {
            return SapguiEnvironment.SendOkCode(sessionId, okcode);
        }


        public static bool StopTransaction(String sessionId)
        {
            return SapguiEnvironment.StopTransaction(sessionId);
        }

        public static bool SendFkey(String sessionId, uint[] keycodes)
        {
            return SapguiEnvironment.SendFkey(sessionId, keycodes);
        }

        public static bool SendBackKeys(String sessionId)
        {
            return SapguiEnvironment.SendBackKeys(sessionId);
        }

        /// <summary>
        /// Ignored while _shuttingDown is set, so destroy requests that arrive during DoShutdown or
        /// OnPipesShutdown are dropped.
        /// </summary>
        public void DestroySession(String sessionId)
        {
            if (_shuttingDown)
            {
                return;
            }
            using (new Footprint<Ambits.SapGui>())
            {
                SapguiEnvironment.DestroySession(sessionId);
            }
        }

        public void DestroyCachedSessions()
        {
            using (new Footprint<Ambits.SapGui>())
            {
                SapguiEnvironment.DestroyCachedSessions();
            }
        }

        public SessionId GetSessionIdFromList(String sessionId)
        {
            return SapguiEnvironment.GetSessionIdFromList(sessionId);
        }

        /// <summary>
        /// Attaches an existing waiting session, found by its index and id, to a new
        /// SapGuiSessionEx with the given parent control and listener. The id comes from
        /// sessionInfo when present.
        /// </summary>
        public ISapGuiSession SetParentForBackendSession(SapGuiWaitingSession sapGuiWaitingSession, ISessionInfo sessionInfo, IScreenshotWindow callingWindow, winformsUI.Control parentalControl, ISessionListener listener)
        {
            using (new Footprint<Ambits.SapGui>(null, sapGuiWaitingSession, ", callingWindow=", callingWindow))
            {
                App.SendMsgSpyComment("SapGuiController.SetParentForBackendSession(\"" + sapGuiWaitingSession.WaitingSessionIndex + "\")", IntPtr.Zero);

                SessionId sessionId = (sessionInfo.Session != null ? sessionInfo.Session.Id : null) ?? new SessionId();

                SapGuiSessionEx sapGuiSessionEx = new SapGuiSessionEx(sessionId, callingWindow, parentalControl, listener);

                SapguiEnvironment.SetParentForBackendSession(sapGuiWaitingSession.WaitingSessionIndex, sapGuiWaitingSession.SessionId, parentalControl, sapGuiSessionEx);

                return sapGuiSessionEx;
            }
        }

        public static bool TabChanged(string sessionIdToHide, string sessionIdToShow)
        {
            return SapguiEnvironment.TabChanged(sessionIdToHide, sessionIdToShow);
        }

        /// <summary>
        /// Same wrapper set-up as CreateSession, but the environment starts the session from the
        /// shortcut file path and parameters are not built here.
        /// </summary>
        public static ISapGuiSession StartSapShortcut(SapGuiShortcutSession sapGuiShortcutSession, ISessionInfo sessionInfo, IScreenshotWindow callingWindow, winformsUI.Control parentalControl, ISessionListener listener)
        {
            using (new Footprint<Ambits.SapGui>(null, sapGuiShortcutSession, ", callingWindow=", callingWindow))
            {
                App.SendMsgSpyComment("SapGuiController.StartSapShortcut(\"" + sapGuiShortcutSession.SapShortcutPath + "\")", IntPtr.Zero);

                SessionId sessionId = (sessionInfo.Session != null ? sessionInfo.Session.Id : null) ?? new SessionId();

                SapGuiSessionEx sapGuiSessionEx = new SapGuiSessionEx(sessionId, callingWindow, parentalControl, listener);

                SapguiEnvironment.StartSapShortcut(sapGuiShortcutSession.SapShortcutPath, parentalControl, sapGuiSessionEx);

                return sapGuiSessionEx;
            }
        }

        // Methods for landscape editing

        public static bool CreateConnectionEntry(IntPtr parentWindowHwnd, string workspaceNodeUuid, string language, bool startInitial, bool userDefined, string systemId, string messageServer, string msPort, string sapRouter)
        {
            // The dialog parameters are bundled with both the local and the global landscape file
            // paths.
            App.SendMsgSpyComment("SapGuiController.CreateConnectionEntry()", IntPtr.Zero);

            CreateConnectionEntryParams createConnectionEntryParams = new CreateConnectionEntryParams()
            {
                ParentWindowHwnd = parentWindowHwnd,
                WorkspaceNodeUuid = workspaceNodeUuid,
                Language = language,
                StartInitial = startInitial,
                UserDefined = userDefined,
                SystemId = systemId,
                MessageServer = messageServer,
                MsPort = msPort,
                SapRouter = sapRouter
            };

            createConnectionEntryParams.LocalLandscapeFile = LandscapeLocal.Instance.LandscapeFilePath;
            createConnectionEntryParams.GlobalLandscapeFile = LandscapeGlobal.Instance.LandscapeFilePath;

            return SapguiEnvironment.CreateConnectionEntry(createConnectionEntryParams);
        }

        public static bool CreateShortcutEntry(IntPtr parentWindowHwnd, string workspaceNodeUuid, string language)
        {
            App.SendMsgSpyComment("SapGuiController.CreateShortcutEntry()", IntPtr.Zero);

            CreateShortcutEntryParams createShortcutEntryParams = new CreateShortcutEntryParams()
            {
                ParentWindowHwnd = parentWindowHwnd,
                WorkspaceNodeUuid = workspaceNodeUuid,
                Language = language,
            };

            createShortcutEntryParams.LocalLandscapeFile = LandscapeLocal.Instance.LandscapeFilePath;
            createShortcutEntryParams.GlobalLandscapeFile = LandscapeGlobal.Instance.LandscapeFilePath;

            return SapguiEnvironment.CreateShortcutEntry(createShortcutEntryParams);
        }

        /// <summary>
        /// Unlike the create methods, the modify methods pass only the local landscape file path.
        /// </summary>
        public static bool ModifyConnectionEntry(IntPtr parentWindowHwnd, string language, string name, string uuid)
        {
            App.SendMsgSpyComment("SapGuiController.ModifyConnectionEntry(\"" + name + "\")", IntPtr.Zero);

            return SapguiEnvironment.ModifyConnectionEntry(parentWindowHwnd, language, name, uuid, LandscapeLocal.Instance.LandscapeFilePath);
        }

        public static bool ModifyShortcutEntry(IntPtr parentWindowHwnd, string language, string name, string uuid)
        {
            App.SendMsgSpyComment("SapGuiController.ModifyShorcutEntry(\"" + name + "\")", IntPtr.Zero);

            return SapguiEnvironment.ModifyShortcutEntry(parentWindowHwnd, language, name, uuid, LandscapeLocal.Instance.LandscapeFilePath);
        }

        public static bool InitPipes()
        {
            return SapguiEnvironment.InitPipes();
        }

        /// <summary>
        /// The mainframe event handlers below forward inside a Footprint scope and add no logic of
        /// their own.
        /// </summary>
        public static void OnMainframeActivated(String sessionId, bool restoreFocus)
        {
            using (new Footprint<Ambits.SapGui>())
            {
                SapguiEnvironment.OnMainframeActivated(sessionId, restoreFocus);
            }
        }

        public static void OnMainframeDeactivated(String sessionId)
        {
            using (new Footprint<Ambits.SapGui>())
            {
                SapguiEnvironment.OnMainframeDeactivated(sessionId);
            }
        }

        public static void OnMainframeSizeMove(String sessionId, bool enter)
        {
            using (new Footprint<Ambits.SapGui>())
            {
                SapguiEnvironment.OnMainframeSizeMove(sessionId, enter);
            }
        }

        public static bool SetFocus(String sessionId, dramevel.nw.nwbc.sapgui_com.api.FocusAction action, bool groupMode, Rect currentScreenFocusRect)
        {
            using (new Footprint<Ambits.SapGui>())
            {
                return SapguiEnvironment.SetFocus(sessionId, action, groupMode, currentScreenFocusRect);
            }
        }

        /// <summary>
        /// Set around the environment's shutdown calls. While true, CreateSession returns null and
        /// DestroySession does nothing.
        /// </summary>
        private bool _shuttingDown;

        /// <summary>
        /// Does nothing if the environment was never created. The flag is cleared again afterwards,
        /// so the controller accepts sessions after this returns.
        /// </summary>
        public void DoShutdown(string reason)
        {
            if (SapguiEnvironment.INSTANCE == null)
            {
                return;
            }
            using (new Footprint<ambit.Infrastructure>("SapGuiController.DoShutdown: reason=" + reason))
            {
                _shuttingDown = true;   // anti-recursion guard
                SapguiEnvironment.INSTANCE.DoShutdown(reason);
                _shuttingDown = false;
            }
        }

        /// <summary>
        /// Only one listener is kept; registering replaces the previous one, and unregistering
        /// makes the landscape event handlers stop notifying.
        /// </summary>
        public void RegisterUiListener(ISapGuiUiListener listener)
        {
            _uiListener = listener;
        }

        public void UnregisterUiListener()
        {
            _uiListener = null;
        }

        ISapGuiUiListener _uiListener;
        /// <summary>
        /// Read once from the registry in Initialize and used by GetFullTitle.
        /// </summary>
        bool _useGuiSystemPrefix;

        private SapGuiController()
        {
        }

        /// <summary>
        /// Idempotent: it returns at once while an environment instance exists. It passes the theme
        /// and font size from the current accessibility settings to SapguiEnvironment.Create, then
        /// checks WinguiUsage. OK needs nothing; CANT_START still opens pipes in logon-system-url
        /// mode; TOO_OLD and WINGUI_NOT_INSTALLED log a warning and may show a dialog; any other
        /// value is logged as an error.
        /// </summary>
        internal void Initialize()
        {
            if (SapguiEnvironment.INSTANCE != null)
            {
                return;
            }

            using (new Footprint<Ambits.SapGui>())
            {
                AccSettings accSettings = SapguiEnvironment.CurrentAccSettings.Invoke();
                SapguiUrl.Theme theme = SapguiUrl.ThemeFromString(accSettings.Theme);
                _useGuiSystemPrefix = GetRegValueForTitlePrefix();

                SapguiEnvironment.Create(null, theme, accSettings.FontSize,
                    (ISapguiSessionService)this,
                    (IPipeListener)this,
                    (ISapGuiLogonDialogListener)this);

                // don't bother if disabled
                if (SapguiEnvironment.INSTANCE != null)
                {
                    bool showWarningMessage = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.SAPGUI_SHOW_WARNING_MSG, false);
                    switch (SapguiEnvironment.INSTANCE.WinguiUsage)
                    {
                        case SapguiEnvironment.WinguiProblem.OK:
                            break;
                        case SapguiEnvironment.WinguiProblem.CANT_START:
                            bool runsInSaplogonSystemUrlMode = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.UI5P_RUNS_IN_SAPLOGON_SYSTEM_URL_MODE, false);
                            if (runsInSaplogonSystemUrlMode)
                            {
                                InitPipes();
                            }
                            break;
                        case SapguiEnvironment.WinguiProblem.TOO_OLD:
                            // The two numbers are formatted invariantly and passed as arguments to
                            // the translated too-old text.
                            string minWinguiVersion = 730.ToString(CultureInfo.InvariantCulture);
                            string minProtocolVersion = 0.ToString(CultureInfo.InvariantCulture);
                            string msgText = Translation.Get(NwbcTextID.SH_SAPGUI_TOO_OLD, minWinguiVersion, minProtocolVersion);
                            Log.Warn(msgText);

                            if (showWarningMessage)
                            {
                                // The dialog is posted with BeginRun so that Initialize does not
                                // wait for it. Its choice id lets the user suppress the message
                                // permanently.
                                UI.Thread.BeginRun(delegate (TaskState a, object[] b)
                                {
                                    ShowInformationMessage(msgText, "WinguiTooOld");
                                });
                            }
                            break;
                        case SapguiEnvironment.WinguiProblem.WINGUI_NOT_INSTALLED:
                            Log.Warn(Translation.Get(NwbcTextID.SH_SAPGUI_NOT_INSTALLED));
                            if (showWarningMessage)
                            {
                                UI.Thread.BeginRun(delegate (TaskState a, object[] b)
                                {
                                    ShowInformationMessage(NwbcTextID.SH_SAPGUI_NOT_INSTALLED, "WinguiNotInstalled");
                                });
                            }
                            break;
                        default:
                            Log.Error("Unexpected return value: ", SapguiEnvironment.INSTANCE.WinguiUsage);
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Reads an integer value from the current-user hive and is true only when it equals 1; a
        /// missing value, 0 or 2 all give false.
        /// </summary>
        private bool GetRegValueForTitlePrefix()
        {
            // HKEY_CURRENT_USER\Software\SAP\SAPGUI Front\SAP Frontend Server\Administration
            // ShowAdditionalTitleInfo	REG_DWORD	0x00000001 (1)
            Registry reg = new Registry(Microsoft.Win32.Registry.CurrentUser);
            string regKeyPath = @"Software\SAP\SAPGUI Front\SAP Frontend Server\Administration";
            string valueName = "ShowAdditionalTitleInfo";
            int? showPrefix = reg.GetInteger(regKeyPath, valueName);
            if (showPrefix.HasValue && showPrefix == 1)
            {
                return true;
            }
            return false;
        }


        /// <summary>
        /// Posts the handling to the UI thread and returns. There the guard flag is set around the
        /// environment's OnShutdown, then Initialize runs, which creates a new environment only if
        /// OnShutdown left INSTANCE null.
        /// </summary>
        public void OnPipesShutdown(string reason)
        {
            using (new Footprint<Ambits.SapGui>())
            {
                TaskState taskState = UI.Thread.BeginRun(
                    delegate (TaskState a, object[] b)
                    {
                        using (new Footprint<Ambits.SapGui>("SapGuiController.OnPipesShutdown: reason=" + reason))
                        {
                            _shuttingDown = true;
                            if (SapguiEnvironment.INSTANCE != null)
                            {
                                SapguiEnvironment.INSTANCE.OnShutdown(Translation.Get(NwbcTextID.SH_SAPGUI_PIPE_SHUTDOWN));
                            }
                            _shuttingDown = false;
                            Initialize();
                        }
                    }
                );
            }
        }

        public void OnPipeUpAndRunning(int protocolVersion, int productVersion)
        {
            // Stored on the calling thread before any posting, so GetFullTitle sees the new
            // version at once.
            _protocolversion = protocolVersion;
            using (new Footprint<Ambits.SapGui>())
            {
                TaskState taskState = UI.Thread.BeginRun(
                    delegate (TaskState a, object[] b)
                    {
                        using (new Footprint<Ambits.SapGui>("SapGuiController.OnPipeUpAndRunning: protocolVersion=" + protocolVersion + "; productVersion = " + productVersion))
                        {
                            // With an older protocol version the workplace mode has to be switched as fallback
                            if (protocolVersion < HttpConnectionSupport.WSS_PROTOCOL_VERSION_15 && SapguiEnvironment.INSTANCE != null)
                            {
                                Log.Verbose("The pipe is running, protocol version is " + protocolVersion + " and SAP GUI Version is " + productVersion + ". Because the active connection is of type HTTP we have to switch the workplace mode to '1' as fallback for an older sapgui version.");
                                SapguiEnvironment.MarkToSetWorkplaceMode();
                            }

                        }
                    }, new object[0]
                );
            }
        }

        /// <summary>
        /// A plain warning dialog with one OK button and no remembered choice.
        /// </summary>
        private static void ShowWarningMessage(NwbcTextID idMsg)
        {
            string okButtonText = Translation.Get(NwbcTextID.SH_OK_BUTTON);
            string text = Translation.Get(idMsg);
            var form = new MessageDialog.Form(Translation.Get(NwbcTextID.SH_SAPGUI_INTEGR_HEADER),
                    text, MessageDialogCanvas.Icon.Warning,
                    okButtonText, okButtonText);

            MessageDialog.Show(form);
        }


        /// <summary>
        /// Resolves the text id and delegates to the string overload.
        /// </summary>
        private static void ShowInformationMessage(NwbcTextID idMsg, string choiceId)
        {
            string msg = Translation.Get(idMsg);
            ShowInformationMessage(msg, choiceId);
        }

        /// <summary>
        /// The choice is persisted permanently only when an id is given; a null id allows only a
        /// per-run choice.
        /// </summary>
        private static void ShowInformationMessage(string msg, string permanentChoiceId)
        {
            string okButtonText = Translation.Get(NwbcTextID.SH_OK_BUTTON);
            var form = new MessageDialog.Form(Translation.Get(NwbcTextID.SH_SAPGUI_INTEGR_HEADER),
                    msg, MessageDialogCanvas.Icon.Information, okButtonText, okButtonText);
            form.ChoiceType = MessageDialog.Form.ChoiceT.DoNotShowAgainRememberThisChoice;
            form.ChoiceId = permanentChoiceId;
            form.PermanentlyPersistChoice = permanentChoiceId != null;

            MessageDialog.Show(form);
        }



        /// <summary>
        /// Called through ISapguiSessionService when the environment needs a wrapper for a session
        /// it opened itself. The wrapper has no session id, parent or listener, belongs to the last
        /// used shell window, and hWndMainFrame is only logged.
        /// </summary>
        public SapguiSession GetNewSession(IntPtr hWndMainFrame)
        {
            Log.Debug("GetNewSession: ", hWndMainFrame);
            CanvasWindow callingWindow = ShellWindow.LastUsedShellWindow;
            SessionId sessionId = null;
            return new SapGuiSessionEx(sessionId, callingWindow, parentalControl: null, listener: null);
        }

        /// <summary>
        /// Same as GetNewSession but returns a SapGuiWaitingSession, which
        /// SetParentForBackendSession can later attach to a control.
        /// </summary>
        public SapguiSession GetNewWaitingSession()
        {
            Log.Debug("GetNewWaitingSession");
            CanvasWindow callingWindow = ShellWindow.LastUsedShellWindow;
            SessionId sessionId = null;
            return new SapGuiWaitingSession(sessionId, callingWindow, parentalControl: null, listener: null);
        }

        /// <summary>
        /// The wrapper is created and added to the parent on the UI thread. The method returns the
        /// variable set inside the delegate, so it depends on UI.Thread.Run having executed that
        /// delegate before returning.
        /// </summary>
        public SapguiWrapper CreateWrapper(winformsUI.Control parent)
        {
            SapguiWrapper wrapper = null;
            UI.Thread.Run(delegate (TaskState a, object[] b)
            {
                wrapper = new SapguiWrapper();
                parent.Controls.Add(wrapper);
                Log.Debug("SapguiWrapper created: ", wrapper.Handle.ToString("X"));
            });
            return wrapper;
        }

        /// <summary>
        /// Checked twice: the posted delegate runs later, and the wrapper may already be disposed
        /// by then.
        /// </summary>
        public void DisposeWrapper(SapguiWrapper wrapper)
        {
            if (wrapper == null || wrapper.IsDisposed)
            {
                return;
            }
            UI.Thread.BeginRun(delegate (TaskState a, object[] b)
            {
                if (wrapper.IsDisposed)
                {
                    return;
                }
                Log.Debug("Destroying SapguiWrapper: ", wrapper.Handle.ToString("X"));
                wrapper.Dispose();
            });
        }

        /// <summary>
        /// Hides through the given native handle; a zero handle or a disposed wrapper leaves the
        /// window untouched.
        /// </summary>
        public void HideWrapper(SapguiWrapper wrapper, IntPtr wrapperHandle)
        {
            if (wrapper == null || wrapper.IsDisposed)
            {
                return;
            }
            if (wrapperHandle != IntPtr.Zero)
            {
                Native.ShowWindow(wrapperHandle, Native.SHOWWINDOW.HIDE);
            }
        }

        public void OnConnectionEntryCreated(ISapguiEvent msg)
        {
            int returnValue;
            // The entry the GUI wrote is taken into the landscape (so a later save keeps it) also
            // while no listener is registered; only a registered listener is told.
            msg.GetValue("ReturnValue", out returnValue);
            // Event values are read by key; what an absent key yields depends on
            // ISapguiEvent.GetValue.
            bool landscapeModified;
            msg.GetValue("LandscapeModified", out landscapeModified);
            string itemUuid = null;
            msg.GetValue("ItemUuid", out itemUuid);

            string uuid;
            msg.GetValue("uuid", out uuid);
            // Without a uuid nothing is loaded, and a service that is not a LandscapeServiceSapGui
            // becomes null through the as-cast. Either case skips the listener call.
            LandscapeServiceSapGui lsService = uuid.IsSet() ? LandscapeLocal.Instance.GetNewServiceByIdFromXml(uuid, itemUuid) as LandscapeServiceSapGui : null;
            LandscapeLocal.Instance.UpdateMessageServersByNewlyCreated(lsService);
            if (lsService != null && _uiListener != null)
            {
                _uiListener.OnConnectionEntryCreated((GuiDialogResult)returnValue, landscapeModified, lsService);
            }
        }

        /// <summary>
        /// Reloads an existing entry by uuid instead of creating one. The message servers are not
        /// updated here, and the listener also receives the uuid.
        /// </summary>
        public void OnConnectionEntryModified(ISapguiEvent msg)
        {
            int returnValue;
            msg.GetValue("ReturnValue", out returnValue);
            bool landscapeModified;
            msg.GetValue("LandscapeModified", out landscapeModified);
            string uuid;
            msg.GetValue("uuid", out uuid);
            LandscapeServiceSapGui lsService = uuid.IsSet() ? LandscapeLocal.Instance.ModifyExistingServiceByIdFromXml(uuid) as LandscapeServiceSapGui : null;
            if (lsService != null && _uiListener != null)
            {
                _uiListener.OnConnectionEntryModified((GuiDialogResult)returnValue, landscapeModified, uuid, lsService);
            }
        }

        /// <summary>
        /// Mirrors OnConnectionEntryCreated for shortcut entries; the as-cast to
        /// LandscapeServiceShortcut decides whether the listener is told.
        /// </summary>
        public void OnShortcutEntryCreated(ISapguiEvent msg)
        {
            int returnValue;
            msg.GetValue("ReturnValue", out returnValue);
            bool landscapeModified;
            msg.GetValue("LandscapeModified", out landscapeModified);
            string itemUuid = null;
            msg.GetValue("ItemUuid", out itemUuid);

            string uuid;
            msg.GetValue("uuid", out uuid);
            LandscapeServiceShortcut lsService = uuid.IsSet() ? LandscapeLocal.Instance.GetNewServiceByIdFromXml(uuid, itemUuid) as LandscapeServiceShortcut : null;
            LandscapeLocal.Instance.UpdateMessageServersByNewlyCreated(lsService);
            //Note: There's no longer any need to create a system description for shortcuts because the language, client and user were already exluded from the system description creation and from the shortcut system aliasname
            if (lsService != null && _uiListener != null)
            {
                _uiListener.OnShortcutEntryCreated((GuiDialogResult)returnValue, landscapeModified, lsService);
            }
        }

        /// <summary>
        /// Mirrors OnConnectionEntryModified for shortcut entries.
        /// </summary>
        public void OnShortcutEntryModified(ISapguiEvent msg)
        {
            int returnValue;
            msg.GetValue("ReturnValue", out returnValue);
            bool landscapeModified;
            msg.GetValue("LandscapeModified", out landscapeModified);
            string uuid;
            msg.GetValue("uuid", out uuid);
            LandscapeServiceShortcut lsService = uuid.IsSet() ? LandscapeLocal.Instance.ModifyExistingServiceByIdFromXml(uuid) as LandscapeServiceShortcut : null;
            //Note: There's no longer any need to create a system description for shortcuts because the language, client and user were already exluded from the system description creation and from the shortcut system aliasname
            if (lsService != null && _uiListener != null)
            {
                _uiListener.OnShortcutEntryModified((GuiDialogResult)returnValue, landscapeModified, uuid, lsService);
            }
        }

        /// <summary>
        /// Builds a user-defined connection service from named event fields. An exception is logged
        /// and the partly filled object is still returned.
        /// </summary>
        private LandscapeServiceSapGui CreateGuiServiceFromEvent(ISapguiEvent msg, String itemGuid = null)
        {
            LandscapeServiceSapGui ls = new LandscapeServiceSapGui(user: true, guid: itemGuid);
            try
            {
                string strValue;
                msg.GetValue("uuid", out strValue);
                // The event's uuid replaces the GUID passed to the constructor.
                ls.GUID = strValue;
                msg.GetValue("EntryName", out strValue);
                ls.Name = strValue;
                msg.GetValue("Router", out strValue);
                msg.GetValue("Router2", out strValue);
                msg.GetValue("RouterChoice", out strValue);
                msg.GetValue("Server", out strValue);
                ls.AppServer = strValue;
                msg.GetValue("Database", out strValue);
                ls.Database = strValue;
                msg.GetValue("MSSysName", out strValue);
                int intValue;
                // The message server is matched by name in the global landscape; an unknown name
                // leaves MsgServerID unset.
                var messageServer = LandscapeGlobal.Instance.GetMessageServerByName(strValue);
                if (messageServer != null)
                {
                    ls.MsgServerID = messageServer.GUID;
                }
                msg.GetValue("MSSrvName", out strValue);
                msg.GetValue("MSSrvPort", out strValue);
                msg.GetValue("SncName", out strValue);
                ls.SncName = strValue;
                msg.GetValue("SncChoice", out intValue);
                ls.SncChoice = intValue;
                msg.GetValue("SncNoSSO", out strValue);
                // Only the exact string "1" turns the flag on; "0", "true" or an empty value leave
                // it off.
                ls.SncNoSso = (!String.IsNullOrEmpty(strValue) && strValue.Equals("1"));
                msg.GetValue("Codepage", out strValue);
                ls.SapCpg = strValue;
                msg.GetValue("CodepageIndex", out strValue);
                ls.CodepageIndex = strValue;
                msg.GetValue("Origin", out strValue);
                ls.Origin = strValue;
                msg.GetValue("Utf8Off", out strValue);
                // Same exact "1" rule as SncNoSso.
                ls.Utf8Off = ((!String.IsNullOrEmpty(strValue)) && strValue.Equals("1"));
                msg.GetValue("EncodingID", out strValue);
                ls.EncodingID = strValue;
                msg.GetValue("MSDescription", out strValue);
                ls.Description = strValue;
            }
            catch (Exception e)
            {
                Log.LogException(e, "Error when parsing and converting event parameters to sapguiservice");
            }

            return ls;
        }

        /// <summary>
        /// Builds a user-defined shortcut service from named event fields. Exceptions are logged
        /// and the partly filled object is returned.
        /// </summary>
        private LandscapeServiceShortcut CreateShortcutServiceFromEvent(ISapguiEvent msg, String itemGuid = null)
        {
            LandscapeServiceShortcut ls = new LandscapeServiceShortcut(user: true, guid: itemGuid);
            try
            {
                string strValue;
                msg.GetValue("uuid", out strValue);
                ls.GUID = strValue;
                msg.GetValue("EntryName", out strValue);
                ls.Name = strValue;
                msg.GetValue("ConnectionName", out strValue);
                ls.Description = strValue;
                // The shortcut is linked to the landscape item whose name equals ConnectionName;
                // with no such item LinkTo stays unset.
                ILandscapeItem item = Landscape.Instance.GetServiceByName(strValue);
                if (item != null)
                {
                    ls.LinkTo = item.GUID;
                }
                msg.GetValue("GuiParm", out strValue);
                msg.GetValue("SysID", out strValue);
                msg.GetValue("Client", out strValue);
                ls.Client = strValue;
                msg.GetValue("User", out strValue);
                ls.User = strValue;
                msg.GetValue("PasswordEnc", out strValue);
                msg.GetValue("Language", out strValue);
                ls.Language = strValue;
                msg.GetValue("Command", out strValue);
                ls.Command = strValue;
                msg.GetValue("Type", out strValue);
                ls.CommandType = strValue;
                msg.GetValue("Trace", out strValue);
                ls.TraceLevel = strValue;
                msg.GetValue("WindowSize", out strValue);
                // True only for "maximized" in any letter case; any other size string gives false.
                ls.WindowSize = !string.IsNullOrEmpty(strValue) && strValue.ToLower().Equals("maximized");
                msg.GetValue("WorkDirectory", out strValue);
                ls.WorkDirectory = strValue;
                msg.GetValue("OkCode", out strValue);
                msg.GetValue("Reuse", out strValue);
            }
            catch (Exception e)
            {
                Log.LogException(e, "Error when parsing and converting event parameters to shortcutservice");
            }
            return ls;
        }
    }
}
