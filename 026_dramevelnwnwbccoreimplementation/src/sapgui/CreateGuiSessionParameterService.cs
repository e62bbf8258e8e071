/*
 * Builds the parameter set used to open a SAP GUI session for a SapguiUrl. GetSessionParameters
 * starts from defaults and then fills them in one of two ways. For a SapGuiConnection it uses the
 * landscape entry, the shortcut command and any popup credentials. For an HttpBaseConnection it
 * takes language and client from the connection or URL, gets the SAP Logon description from
 * GetSaplogonDescriptionForUrl and a ticket from TryGetLogonTicket, and takes the user from the
 * active connection. GetSaplogonDescriptionForUrl matches the URL to a connection by host, client
 * and system service through SameHost, SameClient and SameSystemService. The code reads shared
 * runtime state throughout: the active connection, configuration and SapguiEnvironment.
 */
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.fioriruntime.core;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.runtime;
using dramevel.nw.nwbc.nwbcruntime.core;
using dramevel.nw.nwbc.remoting.implementation;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.sapgui_com.api;
using dramevel.nw.nwbc.sapgui_com.implementation;
using TriStateMode = dramevel.nw.nwbc.sapgui_com.api.SapguiAppearance.TriStateMode;
using dramevel.nw.nwbc.sapguiruntime.core;
using dramevel.nw.nwbc.settings;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Security;
using System.Threading.Tasks;

namespace dramevel.nw.nwbc.core.implementation.sapgui
{
    public class CreateGuiSessionParameterService
    {
        /// <summary>
        /// Supplies the reusable-session user lookup for Fiori connections. The internal
        /// constructor lets a subclass with overridden virtual methods be passed in instead.
        /// </summary>
        private SapGuiEnvironmentService _sapGuiEnvironmentService;

        public CreateGuiSessionParameterService()
        {
            this._sapGuiEnvironmentService = new SapGuiEnvironmentService();
        }

        internal CreateGuiSessionParameterService(SapGuiEnvironmentService sapGuiEnvironmentService)
        {
            this._sapGuiEnvironmentService = sapGuiEnvironmentService;
        }

        /// <summary>
        /// Mutates url: a shortcut landscape entry can set its Transaction. A null pSettings falls
        /// back to SapguiEnvironment.CurrentAccSettings().
        /// </summary>
        internal async Task<ISapGuiSessionParameters> GetSessionParameters(SapguiUrl url, Connection connection, object tag, RfcDestinationDetails rfcDetails, AccSettings? pSettings = null)
        {
            SapGuiSessionParameters sessionParams = new SapGuiSessionParameters();
            // This is the active connection, not the connection argument. Only the FioriConnection
            // checks use it, so the Fiori overrides depend on which connection is active.
            Connection conn = RuntimeServices.Connections.ActiveConnection;
            AccSettings settings = pSettings == null ? SapguiEnvironment.CurrentAccSettings() : pSettings.Value;
            string language = "";
            string client = "";
            string user = "";
            SecureString pw = null;
            // These defaults survive when connection is neither a SapGuiConnection nor an
            // HttpBaseConnection. In that case the result has an empty user, language and client,
            // ProvidedParams logon mode, automatic SNC/SSO, an empty description and no ticket.
            TriStateMode workplaceModeTriState = TriStateMode.TriStateModeAutomatic;
            SapGuiLogonMode logonMode = SapGuiLogonMode.ProvidedParams;
            SncSsoLogonMode sncssoMode = SncSsoLogonMode.Automatic;
            SapLogonDescription saplogonSystemDescription = new SapLogonDescription("", "");
            LogonTicketResult logonTicketResult = new LogonTicketResult();
            SapShortcut sapShortcut = tag as SapShortcut;
            TriStateMode showJouleButton = TriStateMode.TriStateModeOff;
            SapguiEnvironment.ShortcutCommandType shortCutCmdType = SapguiEnvironment.ShortcutCommandType.NotAnCommand;


            // A SAP GUI connection starts in SapLogonDescription mode. It switches back to
            // ProvidedParams for shortcut entries or when language, client and user are all known.
            if (connection is SapGuiConnection)
            {
                SapGuiConnection sapConnection = (SapGuiConnection)connection;
                saplogonSystemDescription.Uuid = sapConnection.LandscapeService.GUID;
                saplogonSystemDescription.Name = sapConnection.ServiceName == null ? "" : sapConnection.ServiceName;
                logonMode = SapGuiLogonMode.SapLogonDescription;

                // A shortcut entry replaces the landscape GUID and name with the shortcut's own
                // GUID and Description.
                if (sapConnection.LandscapeService is LandscapeServiceShortcut)
                {
                    LandscapeServiceShortcut sapShortcutLandscapeService = (LandscapeServiceShortcut)sapConnection.LandscapeService;
                    logonMode = SapGuiLogonMode.ProvidedParams;
                    saplogonSystemDescription.Uuid = sapShortcutLandscapeService.GUID;
                    saplogonSystemDescription.Name = sapShortcutLandscapeService.Description;
                    // The shortcut command fills the transaction only when the URL has none and
                    // tag is not a new GUI tab, so an explicit transaction wins.
                    if (!SapguiEnvironment.IsNewGuiTab(tag) && !url.Transaction.IsSet())
                    {
                        url.Transaction = sapShortcutLandscapeService.Command;
                    }

                    if (sapShortcutLandscapeService.CommandType.IsSet())
                    {
                        // The comparison ignores case: "REPORT" or "Report" gives Report, and any
                        // other value leaves NotAnCommand.
                        if (sapShortcutLandscapeService.CommandType.ToLower() == "report")
                        {
                            shortCutCmdType = SapguiEnvironment.ShortcutCommandType.Report;
                        }
                        else if (sapShortcutLandscapeService.CommandType.ToLower() == "systemcommand")
                        {
                            shortCutCmdType = SapguiEnvironment.ShortcutCommandType.SystemCommand;
                        }
                    }

                    Log.Verbose($"SapGuiController: The connection is of type Shortcut. Use landscapeShortcut.Description ( {saplogonSystemDescription} ) and landscapeShortcut ( {sapShortcutLandscapeService.Command} ) as CreateSession parameters");
                }

                // Without a connection language, GetLanguageFromShell supplies one, which may be
                // "". Null client or user become "" so IsSet checks stay valid.
                language = sapConnection.Language.IsSet() ? sapConnection.Language : GetLanguageFromShell();
                client = sapConnection.Client == null ? "" : sapConnection.Client;
                user = sapConnection.CurrentUser == null ? "" : sapConnection.CurrentUser;
                // For example, language "EN", client "100" and a non-empty user force
                // ProvidedParams, even for a non-shortcut landscape entry.
                if (language.IsSet() && client.IsSet() && user.IsSet())
                {
                    logonMode = SapGuiLogonMode.ProvidedParams;
                }

                sncssoMode = sapConnection.SncSsoMode;
                Log.Verbose($"SapGuiController: SAP GUI connection snsssoMode Flag is currently set to {sncssoMode.ToString()}");

                // Popup logon data overwrite user, client and language and add the password. This
                // happens after the check above, so logonMode is not re-evaluated against these
                // values.
                if (sapConnection.SapGuiLoginData != null && sapConnection.SapGuiLoginData.IsLoggedInViaPopup)
                {
                    //user might give credentials
                    Log.Verbose("SapGuiController.CreateSession => Detected that the SAP GUI connection do not use SNC and needs to fill some credentials");
                    user = sapConnection.SapGuiLoginData.LoginUser;
                    client = sapConnection.SapGuiLoginData.Client;
                    language = sapConnection.SapGuiLoginData.LoginLanguage;
                    pw = sapConnection.SapGuiLoginData.Password;
                }
            }

            // The HTTP path computes language, client, description, SNC mode, ticket and user from
            // the HTTP connection, the URL and the active connection.
            if (connection is HttpBaseConnection)
            {
                HttpBaseConnection httpBaseConnection = (HttpBaseConnection)connection;
                // Language prefers the connection, then the URL, then "". Client prefers the URL
                // first: connection "100" with URL client "200" gives "200".
                language = httpBaseConnection.Language.IsSet() ? httpBaseConnection.Language : url.Language.IsSet() ? url.Language : "";
                client = url.Client.IsSet() ? url.Client : httpBaseConnection.Client == null ? "" : httpBaseConnection.Client;
                // With an active Fiori connection, the URL's language and client are taken as they
                // are, even when empty.
                if (conn is FioriConnection)
                {
                    language = url.Language;
                    client = url.Client;
                }

                saplogonSystemDescription = GetSaplogonDescriptionForUrl(url, httpBaseConnection);

                // The workplace mode read here is written back onto the fresh appearance object
                // assembled below. For SAP GUI connections it stays Automatic whatever the
                // appearance says.
                workplaceModeTriState = SapguiEnvironment.CurrentSapguiAppearance().ActivateWorkplaceMode;
                // A found description whose landscape entry is a LandscapeServiceSapGui flagged
                // SncNoSso forces SncNoSso. That mode is passed on to the ticket request below.
                if (saplogonSystemDescription.Uuid.IsSet())
                {
                    LandscapeServiceSapGui landscapeServiceSapGui = LandscapeLocal.Instance.GetServiceById(saplogonSystemDescription.Uuid) as LandscapeServiceSapGui;
                    if (landscapeServiceSapGui != null && landscapeServiceSapGui.SncNoSso)
                    {
                        sncssoMode = SncSsoLogonMode.SncNoSso;
                        Log.Verbose($"SapGuiController.CreateSession => Be careful !!!! => The GUI Landscape service whith UUID {saplogonSystemDescription.Uuid} which is defined as SapLogonDescription has sncssoMode = SncNoSso ");
                    }
                }

                SapguiEnvironment.ActivateWorkplaceModeFallback();

                // The ticket lookup runs after sncssoMode is final, because the mode is part of
                // the request.
                logonTicketResult = await TryGetLogonTicket(url, sapShortcut, httpBaseConnection, sncssoMode);
                string currentLgnUser = RuntimeServices.Connections.ActiveConnection != null
                    ? RuntimeServices.Connections.ActiveConnection.CurrentUser
                    : "";
                // With RFC details, the active connection's user is taken only when SameUser
                // holds, otherwise the user is empty. Without RFC details, the active user is
                // always used, or "" when no connection is active.
                if (rfcDetails != null)
                    user = rfcDetails.SameUser
                        ? currentLgnUser
                        : "";
                else
                    user = currentLgnUser;
                if (conn is FioriConnection)
                {
                    // Fallback chain for an empty user: first the URL user, then the
                    // reusable-session user found by system id, client and language.
                    if (!user.IsSet())
                    {
                        user = url.User;
                        if (!url.User.IsSet())
                            user = _sapGuiEnvironmentService.GetUserForReusableSessions(url.SystemId, url.Client, url.Language);
                    }
                    // Names longer than 12 characters are dropped. For example, a 13-character
                    // name becomes "", and the session is created without a user.
                    if (user.IsSet() && user.Length > 12)
                    {
                        Log.Verbose($"SapGuiController: The given user {user} seems to be not a valid ABAP backend user. We cannot use it to create a session");
                        user = "";
                    }
                    // The Joule button is on only for an active Fiori connection with Joule
                    // bootstrap info. For every other case it stays off.
                    showJouleButton = RuntimeServices.Joule.IsJouleBootstrapInfoAvailable ? TriStateMode.TriStateModeOn : TriStateMode.TriStateModeOff;
                }
            }

            sessionParams.Url = url;
            sessionParams.User = user;
            sessionParams.Language = language;
            sessionParams.Client = client;
            sessionParams.Password = pw;
            sessionParams.SaplogonSystemDescriptionUuid = saplogonSystemDescription.Uuid;
            sessionParams.SaplogonSystemDescriptionName = saplogonSystemDescription.Name;
            // A fresh appearance is fetched, and only its ActivateWorkplaceMode is replaced by the
            // mode computed above.
            sessionParams.SapguiAppearance = SapguiEnvironment.CurrentSapguiAppearance();
            sessionParams.SapguiAppearance.ActivateWorkplaceMode = workplaceModeTriState;
            sessionParams.LogonMode = logonMode;
            sessionParams.rfcDetails = rfcDetails;
            sessionParams.SncSsoMode = sncssoMode;
            // Marks a SapGuiConnection argument, separate from the logonMode computed above.
            sessionParams.isGuiConnection = connection is SapGuiConnection;
            sessionParams.PrioritizeLogonTicket = CfgSingleProperty.Get<bool>(CfgEnums.ALLOW_PRIORIZE_LOGONTICKET);
            sessionParams.LogonTicket = logonTicketResult.LogonTicket;
            sessionParams.LogonTicketType = logonTicketResult.LogonTicketType;
            sessionParams.CommandType = shortCutCmdType;
            sessionParams.AccSettings = settings;
            sessionParams.userActivityNotifyInterval = SessionManager.UserActivityNotifyInterval;
            sessionParams.showJouleButton = showJouleButton;

            return sessionParams;
        }

        /// <summary>
        /// Result precedence: an SSO2 cookie first, then a type derived from the shortcut, and
        /// finally a ticket requested from the connection when the type is still None. The method
        /// is virtual, so the ticket source can be overridden.
        /// </summary>
        public virtual async Task<LogonTicketResult> TryGetLogonTicket(
            SapguiUrl sapguiUrl,
            SapShortcut sapShortcut,
            HttpBaseConnection httpBaseConnection,
            SncSsoLogonMode sncSsoLogonMode)
        {
            LogonTicketResult logonTicketResult = new LogonTicketResult();
            string urlToLogonTicket = sapguiUrl.Url;
            logonTicketResult.LogonTicket =
                httpBaseConnection.GetSso2Cookie(urlToLogonTicket.Replace("http:", "https:"));
            if (logonTicketResult.LogonTicket != null) logonTicketResult.LogonTicketType = LogonTicketType.SapNetweaverSso2Cookie;
            // A non-null shortcut overwrites any cookie type. When the shortcut yields None, the
            // request below runs and replaces the cookie value.
            if (sapShortcut != null) logonTicketResult.LogonTicketType = GetLogonTicketTypeFromShortcut(sapShortcut);

            if (logonTicketResult.LogonTicketType == LogonTicketType.None)
            {
                KeyValuePair<LogonTicketType, SecureString> sapguiLogonTicketForSC = await httpBaseConnection.GetSapguiLogonTicket(
                    sapguiUrl,
                    sapguiUrl.Client,
                    sapguiUrl.SystemId,
                    sncSsoLogonMode);

                logonTicketResult.LogonTicket = sapguiLogonTicketForSC.Value;
                // Only the three known ticket kinds keep their type. Any other key gives None,
                // although LogonTicket still holds the returned value.
                switch (sapguiLogonTicketForSC.Key)
                {
                    case LogonTicketType.SapNetweaverSso2Cookie:
                        logonTicketResult.LogonTicketType = LogonTicketType.SapNetweaverSso2Cookie;
                        break;
                    case LogonTicketType.FioriLaunchpadSessionCookie:
                        logonTicketResult.LogonTicketType = LogonTicketType.FioriLaunchpadSessionCookie;
                        break;
                    case LogonTicketType.SapSessionCookie:
                        logonTicketResult.LogonTicketType = LogonTicketType.SapSessionCookie;
                        break;
                    default:
                        logonTicketResult.LogonTicketType = LogonTicketType.None;
                        break;
                }
            }

            return logonTicketResult;
        }

        /// <summary>
        /// Returns the SaplogonDescrProperty of the connection matched to the URL, or an empty ("",
        /// "") description when no match is found or the matched connection has none.
        /// </summary>
        public SapLogonDescription GetSaplogonDescriptionForUrl(SapguiUrl url, HttpBaseConnection httpBaseConnection)
        {
            using (new Footprint(new object[] { null, "SapguiUrl=", url }))
            {
                SapLogonDescription result = new SapLogonDescription("", "");
                HttpBaseConnection connection = httpBaseConnection;
                // A null connection returns the empty description right away.
                if (connection == null)
                {
                    Log.Verbose("Current connection is null. Not able to find the SAP GUI Logon Description");
                    return result;
                }

                Log.Verbose($"Current connection parameters are: Url = {connection.Url}; Client = {connection.Client};");
                if (connection.UsesWebDispatcher) Log.Verbose($"=========> The connection with system ID ({connection.SystemId}) and connection name ({connection.Name}) uses a webdispatcher ");
                if (connection is AbapSecondaryConnection) Log.Verbose("=========> This is a sub connection without a logon description.");

                // This result only drives the log message; the condition below evaluates the
                // service comparison again.
                bool sameSystemService = SameSystemService(url, connection.Backend.GetSysParamValue(SystemInfoParamT.SysInfoService_1));
                if (!sameSystemService)
                    Log.Verbose($"The ~service parameter in the URL ({url.Service}) and the current connection service ({connection.Backend.GetSysParamValue(SystemInfoParamT.SysInfoService_1)}) is different");

                Log.Verbose("Check if host or client or service are different.");
                // On any mismatch, all federated connections are searched. SameClient and
                // SameSystemService treat an empty connection value as a match, so only a
                // non-empty value can cause a mismatch.
                if (!SameHost(url, connection.Url) || !SameClient(url, connection.Client) || !SameSystemService(url, connection.Backend.GetSysParamValue(SystemInfoParamT.SysInfoService_1)))
                {
                    Log.Verbose("It is not the same host or it is not the same client or it is not the same system service (instance no.) => so we have to search through all connections to find a sapgui logon description");

                    Log.Verbose($"Searching through connections with the following parameters: Host = {url.Host}, Client = {url.Client}, Service = {url.Service}");
                    // Reset so that a null value after the search means no connection matched.
                    connection = null;
                    var connsMatchingHost = new List<HttpBaseConnection>();
                    var connections = FederatedRuntime.INSTANCE.Connections.ToList();
                    Log.Verbose($"{connections.Count} connections found in the list of all connections");
                    foreach (var conn in connections)
                    {
                        // Candidates must match host and client only; the system service is used
                        // only to choose among several candidates.
                        if (conn is HttpBaseConnection httpBaseConn && SameHost(url, conn.Url) && SameClient(url, conn.Client))
                        {
                            connsMatchingHost.Add(httpBaseConn);
                            Log.Verbose($"Found matching connection => {httpBaseConn.Name}");
                        }
                    }
                    Log.Verbose("Found connections with same host and same client =>" + connsMatchingHost.Count);

                    // A single candidate is taken even when its system service differs from the
                    // URL.
                    if (connsMatchingHost.Count == 1)
                    {
                        connection = connsMatchingHost[0];
                        Log.Verbose("There is only one connection which can be used, therefore ignore the system service (instance no.) and use this connection anyway => " + connection.Name);
                    }
                    else if (connsMatchingHost.Count > 1)
                    {
                        Log.Verbose("There are more than one connection found, therefore we have to check if the same system service (instance no.) can be found");
                        // The first candidate with a matching service wins. When none matches, the
                        // first candidate in the list order of
                        // FederatedRuntime.INSTANCE.Connections is taken.
                        foreach (HttpBaseConnection httpBaseConn in connsMatchingHost)
                        {
                            if (SameSystemService(url, httpBaseConn.Backend.GetSysParamValue(SystemInfoParamT.SysInfoService_1)))
                            {
                                connection = httpBaseConn;
                                Log.Verbose("Found a connection which fits to the sapgui url host and the client and the system service (instance no.) => " + connection.Name);
                                break;
                            }
                        }

                        if (connection == null)
                        {
                            connection = connsMatchingHost[0];
                            Log.Verbose("No connection found where host, client and the system service (instance no.) are equal, therefore use the first one in the list => " + connection.Name);
                        }
                    }
                    else
                    {
                        Log.Verbose("No connection found where host and client are equal to the given SapGuiUrl");
                    }

                    // This fallback runs only when no candidate exists. It re-parses url.Url and
                    // compares the passed connection against the parsed host and client, while the
                    // service still comes from url.
                    if (connection == null)
                    {
                        Log.Verbose("No connection found with the same host as the sapgui url host => " + url.Host + ". Check if this is a webdispatcher case");

                        // Check for webdispatcher
                        SapguiUrl connectionUrl = new SapguiUrl(url.Url);
                        // The check applies only when the host parsed from the raw URL string
                        // differs from url.Host; otherwise connection stays null.
                        if (url.Host != connectionUrl.Host)
                        {
                            Log.Verbose($"Check if current connection fits to the following parameters: Host = {connectionUrl.Host}, Client = {connectionUrl.Client}, Service = {url.Service}");

                            HttpBaseConnection sapguiConnection = httpBaseConnection;
                            // A secondary connection without its own description is replaced by
                            // the active primary connection, which is then compared instead.
                            if (sapguiConnection is AbapSecondaryConnection && sapguiConnection.SaplogonDescrProperty == null)
                            {
                                Log.Verbose("As the session connection is a sub connection and no SAP GUI Logon Description is defined, we have to check the active primary connection instead.");
                                sapguiConnection = RuntimeServices.Connections.ActiveConnection as HttpBaseConnection;
                            }

                            if (sapguiConnection != null)
                            {
                                Log.Verbose("We try to compare the connection with the name " + sapguiConnection.Name + " with the sapgui Url");
                                if (SameHost(connectionUrl, sapguiConnection.Url) &&
                                    SameClient(connectionUrl, sapguiConnection.Client) &&
                                    SameSystemService(url, sapguiConnection.Backend.GetSysParamValue(SystemInfoParamT.SysInfoService_1)))
                                {
                                    Log.Verbose("Found the original NwbcConnection which creates the sapgui url => " + sapguiConnection.Name);
                                    connection = sapguiConnection;
                                }
                            }
                        }
                    }
                }
                else
                {
                    Log.Verbose("Host, Client and Service of SAP GUI Url and connection URL are identical. " +
                                "if this is a sub connection we now check if the primary connection has the same parameters and has a SAP Logon Description.");
                    // In this branch connection still holds the argument. If the substituted
                    // primary does not match, the argument's description, which may be null,
                    // decides the result.
                    HttpBaseConnection sapguiConnection = httpBaseConnection;
                    if (sapguiConnection is AbapSecondaryConnection && sapguiConnection.SaplogonDescrProperty == null)
                    {
                        Log.Verbose("As the session connection is a sub connection and no SAP GUI Logon Description is defined, we have to check the active primary connection instead.");
                        sapguiConnection = RuntimeServices.Connections.ActiveConnection as HttpBaseConnection;
                    }

                    if (sapguiConnection != null)
                    {
                        Log.Verbose("We try to compare the connection with the name " + sapguiConnection.Name + " with the sapgui Url");
                        if (SameHost(url, sapguiConnection.Url) &&
                            SameClient(url, sapguiConnection.Client) &&
                            SameSystemService(url, sapguiConnection.Backend.GetSysParamValue(SystemInfoParamT.SysInfoService_1)))
                        {
                            Log.Verbose("Found the original Connection which creates the sapgui url => " + sapguiConnection.Name);
                            connection = sapguiConnection;
                        }
                    }
                }

                // The connection's own description object is returned, not a copy made here.
                if (connection?.SaplogonDescrProperty != null)
                {
                    Log<Ambits.SapGui>.Verbose("Take Saplogon Description '", connection.SaplogonDescrProperty, "' from connection '", connection.Name, "'");
                    return connection.SaplogonDescrProperty;
                }

                Log<Ambits.SapGui>.Verbose("No Saplogon description found.");

                return result;
            }
        }

        /// <summary>
        /// Returns "" unless the NWBC_SL_ENABLE_GUI_LANGU property exists and is true. When it is,
        /// the converted login language is returned in upper case, for example "de" becomes "DE".
        /// The cast requires the property value to be a bool.
        /// </summary>
        private string GetLanguageFromShell()
        {
            string converted = string.Empty;
            CfgProperty cfgProp = NwbcConfiguration.Instance.GetSingleProperty(CfgEnums.NWBC_SL_ENABLE_GUI_LANGU);
            if (cfgProp != null)
            {
                bool enableGuiLangu = (bool)cfgProp.Value;

                if (enableGuiLangu)
                {
                    converted = RuntimeServices.Connections.ConvertedLoginLanguage;
                    if (!converted.IsSet())
                    {
                        return "";
                    }

                    return converted.ToUpperInvariant();
                }
            }

            return converted;
        }

        private static bool SameHost(SapguiUrl url, string connUrl)
        {
            try
            {
                Uri origUri = new Uri(connUrl);
                return url.Host.ToLowerInvariant() == origUri.Host.ToLowerInvariant();
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// An empty or null connection client matches any URL client. Otherwise the comparison is
        /// exact: "100" matches "100" but not "200".
        /// </summary>
        private static bool SameClient(SapguiUrl url, string connClient)
        {
            return string.IsNullOrEmpty(connClient) || url.Client == connClient;
        }

        /// <summary>
        /// An empty service from the system info matches anything. Otherwise url.Service must be
        /// equal exactly.
        /// </summary>
        private static bool SameSystemService(SapguiUrl url, string sipSystemService)
        {
            return string.IsNullOrEmpty(sipSystemService) || url.Service == sipSystemService;
        }

        /// <summary>
        /// A shortcut with both user and password, or one with a logon ticket, gives SapShortcut. A
        /// user alone, or nothing, gives None.
        /// </summary>
        private LogonTicketType GetLogonTicketTypeFromShortcut(SapShortcut shortcut)
        {
            using (new Footprint(Array.Empty<object>()))
            {
                LogonTicketType retVal = LogonTicketType.None;
                if (shortcut.User.IsSet() && shortcut.Password.IsSet())
                {
                    Log.Verbose("Shortcut contains credentials => LogonTicketType =  SapShortcut");
                    retVal = LogonTicketType.SapShortcut;
                }
                else if (shortcut.LogonTicket.IsSet())
                {
                    Log.Verbose("Shortcut contains logon ticket => LogonTicketType =  SapShortcut");
                    retVal = LogonTicketType.SapShortcut;
                }

                return retVal;
            }
        }
    }

    /// <summary>
    /// Pairs a ticket with its kind. A new instance has type None and a null ticket, which callers
    /// read as no ticket.
    /// </summary>
    public class LogonTicketResult
    {
        public LogonTicketType LogonTicketType { get; set; }
        public SecureString LogonTicket { get; set; }

        public LogonTicketResult()
        {
            this.LogonTicketType = LogonTicketType.None;
        }
    }
}
