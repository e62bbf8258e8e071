/*
 * Models one SAP GUI connection that is tied to a landscape entry, combining locally set user,
 * client and language with the values stored in that entry. The getters decide which source wins,
 * and setting User may write the new name back to the entry and to the settings store keyed by the
 * entry's GUID. Whether it does so depends on the forget-user-name option and on the connection
 * being online. Connect never shows a dialog here: in unit tests, or when the command-line
 * shortcut carries credentials, it just marks the connection online; otherwise it also records the
 * SNC/SSO mode and fires the logon-finished callback.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.remoting.implementation;
using dramevel.nw.nwbc.sapguiruntime.data;
using dramevel.nw.nwbc.sapguiruntime.login;
using dramevel.nw.nwbc.settings;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using ConnectionType = dramevel.nw.nwbc.model.api.runtime.ConnectionType;

namespace dramevel.nw.nwbc.sapguiruntime.core
{
    public class SapGuiConnection : PrimaryConnection
    {
        /// <summary>
        /// Local values behind User, Client and Language; for Client and Language a set entry value
        /// wins, while for User the local value wins once set.
        /// </summary>
        string _user;
        string _client;
        string _language;
        /// <summary>
        /// One login data object per connection, exposed through SapGuiLoginData; Connect resets
        /// its popup flag on every call.
        /// </summary>
        private ISapGuiLoginData _loginData = new SapGuiLoginData();

        public SapGuiConnection(Runtime runtime, ConnectionState state, ConnectionType type, ILandscapeItem landscapeService) : base(landscapeService.Name, runtime,
            landscapeService)
        {
            Status = ConnectionStatus.Default(state);
            Type = type;
        }

        public virtual bool IsBackendInAccessibilityMode => false;

        public string User
        {
            get
            {
                // Falls back to the entry only when no local user is set, e.g. local null and
                // entry "ABC" gives "ABC".
                if (!_user.IsSet() && LandscapeService is LandscapeServiceSapGui serviceSapGui &&
                    serviceSapGui.User.IsSet())
                {
                    return serviceSapGui.User;
                }

                return _user;
            }

            set
            {
                _user = value;
                // A copy goes by ref because SaveLogonUserInConfig may set it to null; _user above
                // keeps the given value either way, while the entry and stored setting receive the
                // possibly cleared copy.
                string tmpNewLogonUser = value;
                if (SaveLogonUserInConfig(ref tmpNewLogonUser))
                {
                    if (LandscapeService is LandscapeServiceSapGui serviceSapGui)
                    {
                        serviceSapGui.User = tmpNewLogonUser;
                    }

                    // Store only records the value; Persist right after writes it out, and both
                    // are skipped when the entry has no GUID.
                    if (LandscapeService != null && LandscapeService.GUID.IsSet())
                    {
                        Settings.INSTANCE.Store(LandscapeService.GUID, tmpNewLogonUser,
                            Settings.ConnectionUsers);
                        Settings.INSTANCE.Persist();
                    }
                }
            }
        }

        /// <summary>
        /// Returns true with the name cleared to null when the forget-user-name option is on or no
        /// configuration exists, which erases the remembered user. Otherwise it returns true only
        /// for an online connection with a set name that differs from the one stored under the
        /// GUID, e.g. stored "A", new "B" gives true, new "A" gives false.
        /// </summary>
        private bool SaveLogonUserInConfig(ref string newLogonUser)
        {
            String oldLogonUser = null;
            if (LandscapeService is LandscapeServiceSapGui landscapeServiceSapGui)
            {
                oldLogonUser = Settings.INSTANCE.Fetch(landscapeServiceSapGui.GUID, "", Settings.ConnectionUsers);
            }

            // The option is read as a boxed bool with default false, so an absent option means the
            // last user is remembered.
            bool isLastLogonUserUsed = NwbcConfiguration.Instance != null &&
                                       !(bool)NwbcConfiguration.Instance.GetSinglePropertyValue(
                                           CfgEnums.ConnectionHomepageForgetUserName, false);
            if (!isLastLogonUserUsed)
            {
                newLogonUser = null;
                return true;
            }

            return Status.State == ConnectionState.Online && newLogonUser.IsSet() && !newLogonUser.Equals(oldLogonUser) && isLastLogonUserUsed;
        }

        public override string Client
        {
            get
            {
                // A set client in the entry always wins, so assigning Client has no visible effect
                // while the entry carries one.
                if (LandscapeService is LandscapeServiceSapGui serviceSapGui && serviceSapGui.Client.IsSet())
                {
                    return serviceSapGui.Client;
                }

                return _client;
            }
            set { _client = value; }
        }

        public override string Language
        {
            get
            {
                if (LandscapeService is LandscapeServiceSapGui serviceSapGui && serviceSapGui.Language.IsSet())
                {
                    return serviceSapGui.Language;
                }

                return _language;
            }
            set { _language = value; }
        }

        /// <summary>
        /// These read-only facts come straight from a SAP GUI entry and are null for any other
        /// landscape type.
        /// </summary>
        public override string SystemId => (LandscapeService is LandscapeServiceSapGui gui ? gui.SystemID : null);

        public override string CurrentUser => User;

        public override string ServerName => (LandscapeService is LandscapeServiceSapGui gui ? gui.AppServer : null);

        public override string Description =>
            (LandscapeService is LandscapeServiceSapGui serviceSapGui ? serviceSapGui.Description : null);

        public string ServiceName =>
            (LandscapeService is LandscapeServiceSapGui serviceSapGui ? serviceSapGui.Name : null);

        public bool SncNoSso => LandscapeService is LandscapeServiceSapGui serviceSapGui && serviceSapGui.SncNoSso;

        public ISapGuiLoginData SapGuiLoginData => _loginData;
        
        public override Task Connect(CanvasWindowId windowId)
        {
            // Callers without a mode get SNC/SSO switched off.
            return Connect(SncSsoLogonMode.OFF, windowId);
        }

        public override async Task Connect(SncSsoLogonMode sncssoMode, CanvasWindowId windowId)
        {
            using var footprint = new Footprint(new object[] { "sncssoMode=", sncssoMode });

            _loginData.IsLoggedInViaPopup = false;

            // An already online connection returns without firing the logon callback.
            if (Status.State == ConnectionState.Online)
            {
                Log.Debug("Already Online!?");
                return;
            }

            bool isUnitTest = CommandLineOptions.IsUnitTest;
            if (isUnitTest)
            {
                Log.Debug("Skip SAP Gui Logon dialog because this is an unittest");
                SetStatus(ConnectionState.Online);
                return;
            }

            string sapShortcutStr = CommandLineOptions.SapShortcut;
            // A shortcut with both user and password marks the connection online without storing
            // SncSsoMode or firing the callback.
            if (!string.IsNullOrEmpty(sapShortcutStr))
            {
                SapShortcut sapShortcut = new SapShortcut(sapShortcutStr);
                if (sapShortcut.User.IsSet() && sapShortcut.Password.IsSet())
                {
                    Log.Debug("Skip SAP Gui Logon dialog because SAP shortcut contains user and password");
                    SetStatus(ConnectionState.Online);
                    return;
                }
            }

            SncSsoMode = sncssoMode;
            Log.Verbose("SAP GUI connection is started with SncSsoMode = ", SncSsoMode);

            // Status is set before the callback so its handlers already see Online; the callback
            // receives an already completed true result.
            SetStatus(ConnectionState.Online);
            FireUICallBackLogonFinished(windowId, Task.FromResult(true));
        }

        private void OnLoginScreenClosed(AutoResetEvent loginScreenClosed)
        {
            using var footprint = new Footprint("SapGuiLoginScreen.Closed");

            loginScreenClosed.Set();
        }

        private bool SaveLogonUserInConfig(String newLogonUser)
        {
            String oldLogonUser = null;
            if (LandscapeService is LandscapeServiceSapGui landscapeServiceSapGui)
            {
                oldLogonUser = landscapeServiceSapGui.User;
            }

            return Status.State == ConnectionState.Online && newLogonUser.IsSet() && !newLogonUser.Equals(oldLogonUser);
        }

        /// <summary>
        /// Only the local values are emptied; entry values stay visible wherever the getters prefer
        /// or fall back to them.
        /// </summary>
        public override void ClearAll()
        {
            _client = "";
            _user = "";
            _language = "";
        }

        /// <summary>
        /// True when the global landscape holds an entry with this connection's GUID.
        /// </summary>
        public override bool CreatedByAdmin =>
            LandscapeGlobal.Instance.GetServiceById(LandscapeService.GUID) != null;

        public override string[] BaseUrlPrefixes => null;
    }
}
