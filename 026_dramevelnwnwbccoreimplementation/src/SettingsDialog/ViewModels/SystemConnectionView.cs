/*
 * Holds the editable fields of one connection entry in the settings dialog, along with the choice
 * lists and status text that the dialog binds to. Each connection field is a
 * ConfigurationPropertyDataModel whose setter stores it and passes it to RegisterIsValidListener,
 * and GetMyModels gathers these together with the base class models. System IDs and languages are
 * built on first read and cached. Server, URL and logon description lists start empty and are
 * swapped out whole through notifying setters. Busy and warning messages feed derived properties,
 * where a busy message takes precedence, and their setters may show tray balloons.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Forms;

using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.httpruntime.login.nwsso;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels
{
    /// <summary>
    /// The base ConnectionEntryView adds its own models to the list that GetMyModels returns.
    /// </summary>
    class SystemConnectionView : ConnectionEntryView
    {
        #region Connection entries in dialog
        /// <summary>
        /// Backing fields for the bound connection fields; each stays null until its property
        /// setter runs.
        /// </summary>
        private ConfigurationPropertyDataModel _messageServerUid;
        private ConfigurationPropertyDataModel _server;
        private ConfigurationPropertyDataModel _client;
        private ConfigurationPropertyDataModel _type;
        private ConfigurationPropertyDataModel _lang;
        private ConfigurationPropertyDataModel _comment;
        private ConfigurationPropertyDataModel _description;
        private ConfigurationPropertyDataModel _user;
        private ConfigurationPropertyDataModel _proxyUser;
        private ConfigurationPropertyDataModel _proxyPw;
        private ConfigurationPropertyDataModel _sapGuiLogonDescription;

        private ConfigurationPropertyDataModel _useSecureLoginClient;
        private ConfigurationPropertyDataModel _portalFilterId;
        private ConfigurationPropertyDataModel _useDisplayRules;

        /// <summary>
        /// Returns this class's fourteen models in declaration order, followed by the base models.
        /// A field that was never set still appears as a null entry, so callers walking the list
        /// must expect nulls.
        /// </summary>
        internal override IList<ConfigurationPropertyDataModel> GetMyModels()
        {
            List<ConfigurationPropertyDataModel> res = new List<ConfigurationPropertyDataModel>()
            {
                _messageServerUid,
                _server,
                _client,
                _type,
                _lang,
                _comment,
                _description,
                _user,
                _proxyUser,
                _proxyPw,
                _sapGuiLogonDescription,
                _useSecureLoginClient,
                _portalFilterId,
                _useDisplayRules
            };

            res.AddRange(base.GetMyModels());
            return res;
        }

        #endregion

        /// <summary>
        /// Built once from the names of Landscape.Instance.MessageServers, sorted by name, and
        /// cached. Landscape changes after the first read are not picked up, and no change
        /// notification is raised. For example, servers named QA1 and DEV give the list DEV, QA1,
        /// and duplicate names are kept.
        /// </summary>
        public ObservableCollection<string> AvailableSystemIds
        {
            get
            {
                if (_availableSystemIds == null)
                {
                    _availableSystemIds = new ObservableCollection<string>();
                    foreach (MessageServer server in Landscape.Instance.MessageServers.OrderBy(a => a.Name))
                    {
                        _availableSystemIds.Add(server.Name);
                    }
                }
                return _availableSystemIds;
            }
        }

        /// <summary>
        /// Lists the translated display names of the NwbcClientLanguage members, sorted and cached
        /// on first read.
        /// </summary>
        public ObservableCollection<string> AvailableLanguages
        {
            get
            {
                if (_availableLanguages == null)
                {
                    List<string> availableLanguages = new List<string>();
                    foreach (string language in System.Enum.GetNames(typeof(NwbcClientLanguage)))
                    {
                        // The enum member auto becomes an empty entry. With the default string
                        // comparison it sorts first, so the blank choice heads the list.
                        if (language == "auto")
                        {
                            availableLanguages.Add("");
                        }
                        else
                        {
                            // The key is built from the upper-cased enum name, so a member named
                            // en looks up TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_EN. Members without a
                            // matching text ID are left out of the list.
                            NwbcTextID languageTxt = NwbcTextID.Get("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_" + language.ToUpperInvariant());
                            if (null != languageTxt)
                            {
                                availableLanguages.Add(Translation.Get(languageTxt));
                            }
                        }
                    }

                    // Sorting happens on the translated text rather than on the enum names, so the
                    // order follows what the user sees.
                    _availableLanguages = new ObservableCollection<string>();
                    foreach (string language in availableLanguages.OrderBy(a => a))
                    {
                        _availableLanguages.Add(language);
                    }
                }
                return _availableLanguages;
            }
        }

        public ObservableCollection<string> AvailableServers
        {
            get
            {
                // This list starts empty rather than null. The setter replaces the whole
                // collection and tells the bound choice box.
                return _availableServers;
            }
            set
            {
                _availableServers = value;
                SendPropertyChanged("AvailableServers");
            }
        }

        /// <summary>
        /// Follows the same pattern as AvailableServers. The setter notifies even when the same
        /// instance is assigned again.
        /// </summary>
        public ObservableCollection<string> AvailableUrls
        {
            get
            {
                return _availableUrls;
            }
            set
            {
                _availableUrls = value;
                SendPropertyChanged("AvailableUrls");
            }
        }

        /// <summary>
        /// Holds ComboBoxItem objects rather than strings, so each entry can carry its own content
        /// and tag for the bound choice box.
        /// </summary>
        public ObservableCollection<ComboBoxItem> AvailableSapGuiLogonDescriptions
        {
            get
            {
                return _availableSapGuiLogonDescriptions;
            }
            set
            {
                _availableSapGuiLogonDescriptions = value;
                SendPropertyChanged("AvailableSapGuiLogonDescriptions");
            }
        }

        public string BusyMessage
        {
            get
            {
                return _busyMessage;
            }
            set
            {
                // Only real changes go on. A null value means not busy, and an empty string still
                // counts as busy.
                if (value != _busyMessage)
                {
                    // The old text is kept so the finished balloon can name the task that just
                    // ended.
                    string oldMessage = _busyMessage;
                    _busyMessage = value;
                    // All four derived properties read BusyMessage, so each one is notified to
                    // keep the status area in step.
                    SendPropertyChanged("BusyMessage");
                    SendPropertyChanged("IsBusy");
                    SendPropertyChanged("HasWarning");
                    SendPropertyChanged("StatusMessage");
                    SendPropertyChanged("HasStatusMessage");

                    // Balloons appear only while a screen reader runs. A new non-null message
                    // announces a start, so going from A to B shows a start balloon for B.
                    // Clearing from Loading to null shows a finished balloon for Loading, but only
                    // if no warning is pending.
                    if (ScreenReader.IsRunning)
                    {
                        if (null != value)
                        {
                            NwbcTrayIcon.INSTANCE.ShowBalloon(ToolTipIcon.Info, Translation.Get(NwbcTextID.SH_STARTING_BG_TASK), value);
                        }
                        else if (null == _warningMessage && null != oldMessage)
                        {
                            NwbcTrayIcon.INSTANCE.ShowBalloon(ToolTipIcon.Info, Translation.Get(NwbcTextID.SH_BG_TASK_FINISHED), oldMessage);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Derived only from BusyMessage, so it changes only through the BusyMessage setter.
        /// </summary>
        public bool IsBusy
        {
            get
            {
                return null != BusyMessage;
            }
        }

        private ObservableCollection<string> _availableServers = new ObservableCollection<string>();
        private ObservableCollection<string> _availableUrls = new ObservableCollection<string>();
        private ObservableCollection<ComboBoxItem> _availableSapGuiLogonDescriptions = new ObservableCollection<ComboBoxItem>();
        private ObservableCollection<string> _availableSystemIds;
        private ObservableCollection<string> _availableLanguages;
        private string _busyMessage;
        /// <summary>
        /// Also read by the BusyMessage setter, where a pending warning suppresses the finished
        /// balloon.
        /// </summary>
        private string _warningMessage;

        /** Constructor for SystemConnections */
        public SystemConnectionView(SystemConnectionsViewModel systemConnectionsViewModel)
        {
            // Only the systems owner is set here. NwbcCViewmodel stays null, so code that uses
            // either owner must check which one is present.
            ScViewmodel = systemConnectionsViewModel;
        }
        /** Constructor for NwbcConnections */
        public SystemConnectionView(NwbcConnectionViewModel systemConnectionsViewModel)
        {
            // Only the NWBC owner is set here. ScViewmodel stays null.
            NwbcCViewmodel = systemConnectionsViewModel;
        }

        public string WarningMessage
        {
            get
            {
                return _warningMessage;
            }
            set
            {
                if (value != _warningMessage)
                {
                    _warningMessage = value;
                    // IsBusy is not notified because it does not depend on the warning.
                    SendPropertyChanged("WarningMessage");
                    SendPropertyChanged("HasWarning");
                    SendPropertyChanged("StatusMessage");
                    SendPropertyChanged("HasStatusMessage");

                    // Unlike the busy balloon, this runs whether or not a screen reader is
                    // present. It runs on every change to a non-null warning.
                    if (null != value)
                    {
                        NwbcTrayIcon.INSTANCE.ShowBalloon(ToolTipIcon.Warning,
                            Translation.Get(NwbcTextID.SH_MESSAGE_TYPE_WARNING), value);
                    }
                }
            }
        }

        /// <summary>
        /// Hidden while busy, but the warning is kept. For example, a warning X with busy text Y
        /// gives false, and once BusyMessage is cleared it gives true again.
        /// </summary>
        public bool HasWarning
        {
            get
            {
                return (null != WarningMessage && !IsBusy);
            }
        }

        /// <summary>
        /// Busy text wins over a warning. With busy Y and warning X the result is Y, with busy null
        /// it is X, and with both null it is null.
        /// </summary>
        public string StatusMessage
        {
            get
            {
                if (IsBusy)
                {
                    return BusyMessage;
                }
                else
                {
                    return WarningMessage;
                }
            }
        }

        public bool HasStatusMessage
        {
            get
            {
                return null != StatusMessage;
            }
        }

        #region Connection model properties

        /// <summary>
        /// Like every setter in this region, it raises no change notification. Assign these before
        /// the dialog binds to them.
        /// </summary>
        public ConfigurationPropertyDataModel MessageServerUid
        {
            get
            {
                return _messageServerUid;
            }
            set
            {
                // Stores the model and hands it to RegisterIsValidListener, as the other
                // connection setters do.
                _messageServerUid = value;
                RegisterIsValidListener(value);
            }
        }

        public ConfigurationPropertyDataModel Server
        {
            get
            {
                return _server;
            }
            set
            {
                _server = value;
                RegisterIsValidListener(value);
            }
        }

        public ConfigurationPropertyDataModel Client
        {
            get
            {
                return _client;
            }
            set
            {
                _client = value;
                RegisterIsValidListener(value);
            }
        }

        public ConfigurationPropertyDataModel Type
        {
            get
            {
                return _type;
            }
            set
            {
                _type = value;
                RegisterIsValidListener(value);
            }
        }

        public ConfigurationPropertyDataModel Lang
        {
            get
            {
                return _lang;
            }
            set
            {
                _lang = value;
                RegisterIsValidListener(value);
            }
        }

        public ConfigurationPropertyDataModel Comment
        {
            get
            {
                return _comment;
            }
            set
            {
                _comment = value;
                RegisterIsValidListener(value);
            }
        }

        public ConfigurationPropertyDataModel Description
        {
            get
            {
                return _description;
            }
            set
            {
                _description = value;
                RegisterIsValidListener(value);
            }
        }

        public ConfigurationPropertyDataModel User
        {
            get
            {
                return _user;
            }
            set
            {
                _user = value;
                RegisterIsValidListener(value);
            }
        }

        public ConfigurationPropertyDataModel ProxyUser
        {
            get
            {
                return _proxyUser;
            }
            set
            {
                _proxyUser = value;
                RegisterIsValidListener(value);
            }
        }

        public ConfigurationPropertyDataModel ProxyPw
        {
            get
            {
                return _proxyPw;
            }
            set
            {
                _proxyPw = value;
                RegisterIsValidListener(value);
            }
        }

        public ConfigurationPropertyDataModel SapGuiLogonDescription
        {
            get
            {
                return _sapGuiLogonDescription;
            }
            set
            {
                _sapGuiLogonDescription = value;
                RegisterIsValidListener(value);
            }
        }

        public ConfigurationPropertyDataModel UseSecureLoginClient
        {
            get
            {
                return _useSecureLoginClient;
            }
            set
            {
                _useSecureLoginClient = value;
                RegisterIsValidListener(value);
            }
        }

        public ConfigurationPropertyDataModel PortalFilterId
        {
            get
            {
                return _portalFilterId;
            }
            set
            {
                _portalFilterId = value;
                RegisterIsValidListener(value);
            }
        }

        public ConfigurationPropertyDataModel UseDisplayRules
        {
            get
            {
                return _useDisplayRules;
            }
            set
            {
                _useDisplayRules = value;
                RegisterIsValidListener(value);
            }
        }

        public bool IsNwSsoInstalled
        {
            get
            {
                // Read from configuration on every access with a default of false, so nothing here
                // is cached.
                bool nwSsoRequired = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.NWBC_NWSSO_ENABLE, false);
                // True only when NwSsoCom reports an installation and the configuration flag is
                // also true.
                return NwSsoCom.IsNwSsoInstalled && nwSsoRequired;
            }
        }
        #endregion

        /// <summary>
        /// Plain accessors with no notification. The owner can also be replaced after construction.
        /// </summary>
        public SystemConnectionsViewModel ScViewmodel
        {
            get { return _scViewmodel; }
            set { this._scViewmodel = value; }
        }

        public NwbcConnectionViewModel NwbcCViewmodel
        {
            get { return _nwbcCViewmodel; }
            set { this._nwbcCViewmodel = value; }
        }

        private SystemConnectionsViewModel _scViewmodel;
        private NwbcConnectionViewModel _nwbcCViewmodel;
    }
}
