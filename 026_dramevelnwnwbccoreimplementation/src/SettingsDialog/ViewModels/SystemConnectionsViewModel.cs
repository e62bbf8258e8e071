/*
 * Backs the system-connections page of the settings dialog. It builds one editable entry for each
 * NWBC, Fiori and SAP GUI landscape service, and it lets the user add, copy, select and connect to
 * entries. LoadConnections wraps each service field in a ConfigurationPropertyDataModel, registers
 * that model with the base page, sorts the entries and appends them to Connections. New and copied
 * entries go into the landscape at once, flagged ToBeSaved. Each is then added to NewConnections
 * and selected after Connections is rebuilt in sorted order. The Connect command persists or drops
 * pending edits, closes the dialog window and starts or restarts the runtime on the selected
 * entry.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.runtime;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels
{
    /// <summary>
    /// Page state such as Connections, SelectedConnection, NewConnections and IsReadOnly comes from
    /// ConnectionsPageViewModel. This class fills that state and adds the Connect and Copy
    /// commands, which are enabled only for a single, valid selection.
    /// </summary>
    class SystemConnectionsViewModel : ConnectionsPageViewModel
    {
        /// <summary>
        /// Both commands are built once in the constructor and are readonly. ActivateCommands and
        /// DeactivateCommands switch them on and off instead of replacing them.
        /// </summary>
        protected readonly CommandModel _connectCommand;
        protected readonly CommandModel _copyCommand;

        /// <summary>
        /// Reassigns both button labels through the Connect and Copy setters, so each raises a
        /// change notification and the bound labels refresh. The base class translates its own
        /// texts first.
        /// </summary>
        internal override void TranslateTexts()
        {
            base.TranslateTexts();

            Connect = Translation.Get(NwbcTextID.SH_LOGON_BUTTON);
            Copy = Translation.Get(NwbcTextID.SH_COPY_BUTTON);
        }

        /// <summary>
        /// Backing fields of the Connect and Copy properties. The setters write here and notify;
        /// the getters read here.
        /// </summary>
        private string CONNECT = "";
        private string COPY = "";

        public SystemConnectionsViewModel()
            : base()
        {
            // I18N
            CONNECT = Translation.Get(NwbcTextID.SH_LOGON_BUTTON);
            // The labels are read before the commands are built, because each command takes its
            // description when it is constructed.
            COPY = Translation.Get(NwbcTextID.SH_COPY_BUTTON);
            // init commands
            _connectCommand = new ConnectCommand(this, this.CONNECT);
            _copyCommand = new CopyCommand(this, this.COPY);
        }

        /// <summary>
        /// Activates all commands
        /// </summary>
        internal override void ActivateCommands()
        {
            // Both OnQueryEnabled handlers test IsActive, so Connect and Copy report CanExecute
            // false until this has run.
            _connectCommand.Activate();
            _copyCommand.Activate();
            base.ActivateCommands();
        }
        /// <summary>
        /// Deactivates all commands
        /// </summary>
        internal override void DeactivateCommands()
        {
            // Once deactivated, the two commands report CanExecute false whatever the selection
            // is.
            _connectCommand.Deactivate();
            _copyCommand.Deactivate();
            base.DeactivateCommands();
        }

        public CommandModel ConnectCommandModel
        {
            get
            {
                return _connectCommand;
            }
        }

        public CommandModel CopyCommandModel
        {
            get
            {
                return _copyCommand;
            }
        }

        /// <summary>
        /// Bound label of the Connect button. The setter raises PropertyChanged with the name
        /// "Connect", so the view refreshes when TranslateTexts assigns a new text.
        /// </summary>
        public string Connect
        {
            get
            {
                return CONNECT;
            }
            set
            {
                CONNECT = value;
                SendPropertyChanged("Connect");
            }
        }
        /// <summary>
        /// Bound label of the Copy button, with the same notify-on-set pattern as Connect.
        /// </summary>
        public string Copy
        {
            get
            {
                return COPY;
            }
            set
            {
                COPY = value;
                SendPropertyChanged("Copy");
            }
        }

        /// <summary>
        /// Keeps an entry's Type in step with its URL. Each time the Url value is validated while
        /// the entry is in edit mode, the type that ConnectionUrlRule detected is matched against
        /// the selectable Type items by AutomationId. A validation that runs outside edit mode
        /// leaves Type as it is.
        /// </summary>
        private void AddPathToConnectionTypeValidator(SystemConnectionView connection)
        {
            // The lambda captures the entry, so it keeps running on every later validation of this
            // Url wrapper. Calling this method twice for one entry would make the matching run
            // twice per validation.
            connection.Url.ValueWrapper.Validated += () =>
            {
                if (!connection.IsInEditMode)
                    return;

                // The cast assumes the Url model was built with a ConnectionUrlRule, as every
                // builder in this class does for an HTTP entry (a GUI entry gets no such rule and
                // no validator). Any other rule would throw an InvalidCastException here.
                ConnectionUrlRule connectionUrlValidation = (ConnectionUrlRule)connection.Url.ValueWrapper.ValidationRule;
                // The rule exposes the type it derived during the validation that raised this
                // event, so it is read inside the handler and not cached.
                NwbcConnectionTypeID connectionType = connectionUrlValidation.ValidatedConnectionType;

                // Every item is checked. When several items parse to the detected type, the last
                // one wins; when none does, Type keeps its previous value.
                foreach (ConfigurationPropertyWrapper connectionTypeItemWrapper in connection.Type.SelectableItems)
                {
                    try
                    {
                        // Enum.Parse throws for an AutomationId that is not a name or number of
                        // NwbcConnectionTypeID. The catch logs the error and moves on to the next
                        // item, so one bad item does not stop the matching.
                        if ((NwbcConnectionTypeID)Enum.Parse(typeof(NwbcConnectionTypeID), connectionTypeItemWrapper.AutomationId) == connectionType)
                        {
                            connection.Type.ValueWrapper = connectionTypeItemWrapper;
                        }
                    }
                    catch (Exception e)
                    {
                        Log.LogException(e, "Failed to compare ConnectionType ");
                    }
                }
            };
        }

        /// <summary>
        /// The NWBC, Fiori and SAP GUI builders each append to one local list and may mark the
        /// active entry. The whole list is sorted with ConnectionViewComparer before anything
        /// reaches Connections, so the page shows sorted order whichever builder added an entry.
        /// </summary>
        protected override void LoadConnections()
        {
            // The page is read-only when either the NWBC or the SAP GUI service list is read-only;
            // the Fiori list is not consulted.
            IsReadOnly = Landscape.Instance.AreServicesReadOnly(LandscapeServiceType.NWBC) || Landscape.Instance.AreServicesReadOnly(LandscapeServiceType.SAPGUI);

            // Automatically use a local folder when no access to desktop folder
            if (IsReadOnly)
                VerifyConfigFileIsAccessible();

            List<ConnectionEntryView> list = new List<ConnectionEntryView>();
            // The last used service id from the configuration decides which entry starts out
            // active and selected. For example, if the lookup returns a service whose GUID equals
            // a Fiori service's GUID, the Fiori builder marks that entry IsActive and stores it in
            // _selectedConnection.
            string activeConnectionServiceID = (string)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.CFG_ID_LAST_USED_SERVICE, false);
            ILandscapeItem activeConnectionService = Landscape.Instance.GetServiceById(activeConnectionServiceID);
            List<LandscapeServiceNwbc> nwbcServices = Landscape.Instance.GetServices<LandscapeServiceNwbc>();
            // A null list for a service type simply skips that builder.
            if (nwbcServices != null)
            {
                AddNwbcConnectionsToList(nwbcServices, activeConnectionService, list);
            }

            List<LandscapeServiceFiori> fioriServices = Landscape.Instance.GetServices<LandscapeServiceFiori>();
            if (fioriServices != null)
            {
                AddFioriConnectionsToList(fioriServices, activeConnectionService, list);
            }

            List<LandscapeServiceSapGui> sapGuiServices = Landscape.Instance.GetServices<LandscapeServiceSapGui>();
            if (sapGuiServices != null)
            {
                AddSapGuiConnectionsToList(sapGuiServices, activeConnectionService, list);
            }

            list.Sort(new ConnectionViewComparer());
            // The first sorted entry becomes the selection only when nothing was selected before
            // and no builder matched the active service. With an empty list the selection stays
            // null.
            if (this._selectedConnection == null)
            {
                this._selectedConnection = list.Count > 0 ? list[0] : null;
            }
            // add the sorted list to the collection in the view model
            foreach (SystemConnectionView connection in list)
            {
                // Entries are appended to what Connections already holds, not substituted for it.
                // The foreach casts to SystemConnectionView, which holds because all three
                // builders create only that type.
                Connections.Add(connection);
            }
        }

        /// <summary>
        /// Builds one entry per NWBC service, each field wrapping the service's own property and
        /// registered with the base page. Name gets a ConnectionNameRule bound to this page, Url a
        /// ConnectionUrlRule and SapGuiLogonDescription a SAPLogonDescriptionRule; the other fields
        /// have no rule.
        /// </summary>
        private void AddNwbcConnectionsToList(List<LandscapeServiceNwbc> allServices, ILandscapeItem activeConnectionService, List<ConnectionEntryView> list)
        {
            foreach (LandscapeServiceNwbc connectionService in allServices)
            {
                // create view model entry
                SystemConnectionView connectionView = new SystemConnectionView(this);
                connectionView.LandscapeService = connectionService;
                connectionView.Name = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_NAME), new ConnectionNameRule(this));
                RegisterConfigModel(connectionView.Name);
                // AutomationId is set once here from the service name, not from the Name model.
                connectionView.AutomationId = connectionService.Name;
                connectionView.Url = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_URL), new ConnectionUrlRule());
                RegisterConfigModel(connectionView.Url);
                connectionView.Client = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_CLIENT));
                RegisterConfigModel(connectionView.Client);
                connectionView.Type = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_CONNTYPE));
                RegisterConfigModel(connectionView.Type);
                connectionView.Lang = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_LANGUAGE));
                RegisterConfigModel(connectionView.Lang);
                connectionView.User = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_USER));
                RegisterConfigModel(connectionView.User);
                connectionView.Comment = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_COMMENT));
                RegisterConfigModel(connectionView.Comment);
                connectionView.ProxyUser = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_USER_RP));
                RegisterConfigModel(connectionView.ProxyUser);
                connectionView.ProxyPw = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_USER_PW));
                RegisterConfigModel(connectionView.ProxyPw);
                connectionView.SapGuiLogonDescription = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_SAPGUI_LOGON_DESCRIPTION), new SAPLogonDescriptionRule());
                RegisterConfigModel(connectionView.SapGuiLogonDescription);
                connectionView.UseSecureLoginClient = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_USE_SECURE_LOGIN_CLIENT));
                RegisterConfigModel(connectionView.UseSecureLoginClient);

                // check if connection is active service
                if ((activeConnectionService != null) && (connectionService.GUID == activeConnectionService.GUID))
                {
                    // On a GUID match with the last used service, this entry becomes both active
                    // and the initial selection. A match found later by another builder would
                    // overwrite _selectedConnection.
                    this._selectedConnection = connectionView;
                    connectionView.IsActive = true; // initially active must also be selected
                }
                list.Add(connectionView);

                // The handler is attached after the entry is in the list. It depends on Url having
                // been built above with a ConnectionUrlRule.
                AddPathToConnectionTypeValidator(connectionView);
            }
        }

        /// <summary>
        /// Line for line the same as the NWBC builder, same property ids and rules, apart from the
        /// service type it iterates.
        /// </summary>
        private void AddFioriConnectionsToList(List<LandscapeServiceFiori> allServices, ILandscapeItem activeConnectionService, List<ConnectionEntryView> list)
        {
            foreach (LandscapeServiceFiori connectionService in allServices)
            {
                // create view model entry
                SystemConnectionView connectionView = new SystemConnectionView(this);
                connectionView.LandscapeService = connectionService;
                connectionView.Name = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_NAME), new ConnectionNameRule(this));
                RegisterConfigModel(connectionView.Name);
                connectionView.AutomationId = connectionService.Name;
                connectionView.Url = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_URL), new ConnectionUrlRule());
                RegisterConfigModel(connectionView.Url);
                connectionView.Client = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_CLIENT));
                RegisterConfigModel(connectionView.Client);
                connectionView.Type = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_CONNTYPE));
                RegisterConfigModel(connectionView.Type);
                connectionView.Lang = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_LANGUAGE));
                RegisterConfigModel(connectionView.Lang);
                connectionView.User = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_USER));
                RegisterConfigModel(connectionView.User);
                connectionView.Comment = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_COMMENT));
                RegisterConfigModel(connectionView.Comment);
                connectionView.ProxyUser = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_USER_RP));
                RegisterConfigModel(connectionView.ProxyUser);
                connectionView.ProxyPw = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_USER_PW));
                RegisterConfigModel(connectionView.ProxyPw);
                connectionView.SapGuiLogonDescription = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_SAPGUI_LOGON_DESCRIPTION), new SAPLogonDescriptionRule());
                RegisterConfigModel(connectionView.SapGuiLogonDescription);
                connectionView.UseSecureLoginClient = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_USE_SECURE_LOGIN_CLIENT));
                RegisterConfigModel(connectionView.UseSecureLoginClient);

                // check if connection is active service
                if ((activeConnectionService != null) && (connectionService.GUID == activeConnectionService.GUID))
                {
                    this._selectedConnection = connectionView;
                    connectionView.IsActive = true; // initially active must also be selected
                }
                list.Add(connectionView);

                // As in the NWBC builder, the validator is attached last and relies on the
                // ConnectionUrlRule given to Url above.
                AddPathToConnectionTypeValidator(connectionView);
            }
        }

        /// <summary>
        /// SAP GUI services fill the same view slots from their own properties. The shortcut path
        /// goes into Url, the system number into Client, and the SAP GUI connection type into Type.
        /// So Url and Client mean different things for these entries; the shortcut path, which a
        /// system leaves empty, is not checked as a URL.
        /// </summary>
        private void AddSapGuiConnectionsToList(List<LandscapeServiceSapGui> allServices, ILandscapeItem activeConnectionService, List<ConnectionEntryView> list)
        {
            // These entries get no UseSecureLoginClient model and no Type validator.
            // CopyConnection checks for the missing model.
            foreach (LandscapeServiceSapGui connectionService in allServices)
            {
                // create view model entry
                SystemConnectionView connectionView = new SystemConnectionView(this);
                connectionView.LandscapeService = connectionService;
                connectionView.Name = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_NAME), new ConnectionNameRule(this));
                RegisterConfigModel(connectionView.Name);
                connectionView.AutomationId = connectionService.Name;
                connectionView.Url = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SAPGUI_SHORTCUT_PATH));
                RegisterConfigModel(connectionView.Url);
                connectionView.Client = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SAPGUI_SYSTEM_NUMBER));
                RegisterConfigModel(connectionView.Client);
                connectionView.Type = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SAPGUI_CONNTYPE));
                RegisterConfigModel(connectionView.Type);
                connectionView.Lang = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SAPGUI_LANGUAGE));
                RegisterConfigModel(connectionView.Lang);
                connectionView.User = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SAPGUI_USER));
                RegisterConfigModel(connectionView.User);
                connectionView.Comment = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SAPGUI_COMMENT));
                RegisterConfigModel(connectionView.Comment);
                connectionView.SapGuiLogonDescription = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SAPGUI_LOGON_DESCRIPTION), new SAPLogonDescriptionRule());
                // Proxy user and password use the NWBC service property ids even for SAP GUI
                // services.
                connectionView.ProxyUser = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_USER_RP));
                RegisterConfigModel(connectionView.ProxyUser);
                connectionView.ProxyPw = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_USER_PW));
                RegisterConfigModel(connectionView.ProxyPw);
                // SapGuiLogonDescription is registered here, after the proxy fields, not right
                // after it is built; it is still registered once.
                RegisterConfigModel(connectionView.SapGuiLogonDescription);

                // check if connection is active service
                if ((activeConnectionService != null) && (connectionService.GUID == activeConnectionService.GUID))
                {
                    this._selectedConnection = connectionView;
                    connectionView.IsActive = true; // initially active must also be selected
                }

                // Unlike the other two builders, no AddPathToConnectionTypeValidator call follows,
                // since this Url carries no ConnectionUrlRule for that handler's cast.
                list.Add(connectionView);
            }
        }

        /// <summary>
        /// A new entry is always created as an NWBC service. It joins the user landscape at once, as a
        /// copy does, so Cancel or OK's drop of an invalid entry takes it out again. ToBeSaved marks
        /// it for storing, but it is only written when the configuration is persisted.
        /// </summary>
        protected override void AddNewConnection()
        {
            // Take previous selected connection from view
            List<ConnectionEntryView> list = Connections.Cast<ConnectionEntryView>().ToList();

            // create new connection service item, but do not store yet!!!
            SystemConnectionView connectionView = new SystemConnectionView(this) { IsNew = true };
            // generate initial name
            String initialNameValue = CreateNewServiceName();
            // The generated name goes both into the service and, as the Name model's initial
            // value, into the view, so the entry shows that name before any edit.
            LandscapeServiceNwbc connectionService = new LandscapeServiceNwbc
            {
                Name = initialNameValue,
                ToBeSaved = true
            };
            Landscape.Instance.AddService(connectionService);
            connectionView.LandscapeService = connectionService;
            connectionView.Name = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_NAME), new ConnectionNameRule(this), initialNameValue);
            RegisterConfigModel(connectionView.Name);
            connectionView.AutomationId = connectionService.Name;
            // Url starts as an empty string under ConnectionUrlRule. CheckMandatoryFields
            // therefore follows that rule's verdict on an empty URL until the user types one.
            connectionView.Url = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_URL), new ConnectionUrlRule(), "");
            RegisterConfigModel(connectionView.Url);
            connectionView.Client = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_CLIENT));
            RegisterConfigModel(connectionView.Client);
            connectionView.Type = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_CONNTYPE));
            RegisterConfigModel(connectionView.Type);
            connectionView.Lang = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_LANGUAGE));
            RegisterConfigModel(connectionView.Lang);
            connectionView.User = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_USER));
            RegisterConfigModel(connectionView.User);
            connectionView.Comment = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_COMMENT));
            RegisterConfigModel(connectionView.Comment);
            connectionView.ProxyUser = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_USER_RP));
            RegisterConfigModel(connectionView.ProxyUser);
            connectionView.ProxyPw = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_USER_PW));
            RegisterConfigModel(connectionView.ProxyPw);
            connectionView.SapGuiLogonDescription = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_SAPGUI_LOGON_DESCRIPTION), new SAPLogonDescriptionRule());
            RegisterConfigModel(connectionView.SapGuiLogonDescription);
            connectionView.UseSecureLoginClient = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_USE_SECURE_LOGIN_CLIENT));
            RegisterConfigModel(connectionView.UseSecureLoginClient);


            // create new list including new connection
            list.Add(connectionView);
            // sort list
            list.Sort(new ConnectionViewComparer());
            // unselect old selected connection view
            if (SelectedConnection != null)
            {
                // The old entry's IsSelected flag is reset before the rebuild, and
                // SelectedConnection is nulled so that the later assignment is a change from null.
                SelectedConnection.IsSelected = false;
                SelectedConnection = null;
            }
            // update viewmodel
            Connections.Clear();
            // Clearing and re-adding is how the sorted order reaches the view; Connections becomes
            // the earlier snapshot plus the new entry.
            foreach (SystemConnectionView sortedConnection in list)
            {
                Connections.Add(sortedConnection);
            }
            // add new connection to new services
            NewConnections.Add(connectionView);
            // select new connection after update
            SelectedConnection = connectionView;

            // The URL-to-type validator is attached last, after the entry is in Connections and
            // selected.
            AddPathToConnectionTypeValidator(connectionView);
        }

        private void OnConnectionChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName.Equals("Value"))
            {
                ConnectionUrlRule connectionUrlValidation = (ConnectionUrlRule)((ConfigurationPropertyWrapper)sender).ValidationRule;
            }
        }

        /// <summary>
        /// Duplicates the entry of a landscape service. The service is cloned, marked ToBeSaved and
        /// added to the local landscape, and each field model starts from the source entry's
        /// current view value, so unsaved edits in the dialog carry into the copy. Nothing happens
        /// when no entry in Connections has the service's GUID.
        /// </summary>
        internal void CopyConnection(LandscapeService service)
        {
            // get corresponding connection entry; unfortunately null connection is valid
            SystemConnectionView connection = Connections.Where(entry => entry.LandscapeService.GUID.Equals(service.GUID)).Select((entry => entry as SystemConnectionView)).FirstOrDefault();

            // FirstOrDefault together with the as cast gives null both when no GUID matches and
            // when the match is not a SystemConnectionView.
            if (connection != null)
            {
                // take selected connection from view
                List<ConnectionEntryView> list = Connections.Cast<ConnectionEntryView>().ToList();

                // create new connection service item, but do not store yet!!!
                SystemConnectionView connectionView = new SystemConnectionView(this) { IsNew = true };
                LandscapeService connectionService = service.Clone();
                connectionService.ToBeSaved = true;
                // mark for storing!

                Landscape.Instance.GetWorkspaceItemByServiceId(service.GUID, out WorkspaceNode workspace);
                // The workspace node comes from the lookup by the source GUID. When the lookup found
                // none, or an admin folder, the copy is listed in the user's first folder.
                Landscape.Instance.Local.AddService(connectionService, workspace);

                // generate initial name
                connectionView.LandscapeService = connectionService;
                // The copy's name comes from CreateNewServiceName applied to the source's current
                // Name value, not its stored name.
                connectionView.Name = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_NAME), new ConnectionNameRule(this), ConnectionsPageViewModel.CreateNewServiceName((string)connection.Name.ValueWrapper.Value));
                RegisterConfigModel(connectionView.Name);
                connectionView.AutomationId = connectionService.Name;
                // A GUI system's copy keeps its own ids for Url, Client and Comment, as the list
                // builds them, and its shortcut path is not checked as a URL.
                bool gui = connectionService is LandscapeServiceSapGui;
                // Example: copying an NWBC entry gives gui false, so Url reads CFG_ID_SERVICE_URL
                // under a ConnectionUrlRule. Copying a SAP GUI entry reads
                // CFG_ID_SAPGUI_SHORTCUT_PATH with no rule.
                connectionView.Url = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(gui ? CfgEnums.CFG_ID_SAPGUI_SHORTCUT_PATH : CfgEnums.CFG_ID_SERVICE_URL), gui ? null : new ConnectionUrlRule(), connection.Url.ValueWrapper.Value);
                RegisterConfigModel(connectionView.Url);
                connectionView.Client = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(gui ? CfgEnums.CFG_ID_SAPGUI_SYSTEM_NUMBER : CfgEnums.CFG_ID_SERVICE_CLIENT), null, connection.Client.ValueWrapper.Value);
                RegisterConfigModel(connectionView.Client);
                // Type, Lang and User read the NWBC service property ids, which the GUI ids share.
                connectionView.Type = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_CONNTYPE), null, connection.Type.ValueWrapper.Value);
                RegisterConfigModel(connectionView.Type);
                connectionView.Lang = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_LANGUAGE), null, connection.Lang.ValueWrapper.Value);
                RegisterConfigModel(connectionView.Lang);
                connectionView.User = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_USER), null, connection.User.ValueWrapper.Value);
                RegisterConfigModel(connectionView.User);
                connectionView.Comment = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(gui ? CfgEnums.CFG_ID_SAPGUI_COMMENT : CfgEnums.CFG_ID_SERVICE_COMMENT), null, connection.Comment.ValueWrapper.Value);
                RegisterConfigModel(connectionView.Comment);
                connectionView.ProxyUser = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_USER_RP), null, connection.ProxyUser.ValueWrapper.Value);
                RegisterConfigModel(connectionView.ProxyUser);
                // The proxy password is copied from the source view like every other field.
                connectionView.ProxyPw = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_USER_PW), null, connection.ProxyPw.ValueWrapper.Value);
                RegisterConfigModel(connectionView.ProxyPw);
                // SapGuiLogonDescription reads the NWBC service id for both kinds of entry, unlike
                // the SAP GUI builder, which uses CFG_ID_SAPGUI_LOGON_DESCRIPTION.
                connectionView.SapGuiLogonDescription = new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_SERVICE_SAPGUI_LOGON_DESCRIPTION), new SAPLogonDescriptionRule(), connection.SapGuiLogonDescription.ValueWrapper.Value);
                RegisterConfigModel(connectionView.SapGuiLogonDescription);
                // SAP GUI entries built by AddSapGuiConnectionsToList have no UseSecureLoginClient
                // model. For them the copy starts from the property's own value instead of reading
                // through null.
                connectionView.UseSecureLoginClient = connection.UseSecureLoginClient != null
                    ? new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_USE_SECURE_LOGIN_CLIENT), null, connection.UseSecureLoginClient.ValueWrapper.Value)
                    : new ConfigurationPropertyDataModel(connectionService.GetPropertyById(CfgEnums.CFG_ID_USE_SECURE_LOGIN_CLIENT));
                RegisterConfigModel(connectionView.UseSecureLoginClient);


                // create new list including new connection
                list.Add(connectionView);
                // sort list
                list.Sort(new ConnectionViewComparer());
                // unselect old selected connection view
                if (SelectedConnection != null)
                {
                    SelectedConnection.IsSelected = false;
                    SelectedConnection = null;
                }
                // update viewmodel
                Connections.Clear();
                // This is the same deselect, rebuild and select sequence as in AddNewConnection.
                foreach (SystemConnectionView sortedConnection in list)
                {
                    Connections.Add(sortedConnection);
                }
                // add new connection to new services
                NewConnections.Add(connectionView);
                // select new connection after update
                SelectedConnection = connectionView;

                // As with new entries, the copy of an HTTP entry gets the URL-to-type validator only
                // after it is in the list and selected.
                if (!gui)
                    AddPathToConnectionTypeValidator(connectionView);
            }
        }

        /// <summary>
        /// Entry point for callers outside the class hierarchy, since AddNewConnection itself is
        /// protected.
        /// </summary>
        internal void AddConnection()
        {
            AddNewConnection();
        }

        /// <summary>
        /// Checks the mandatory fields. Only if the name and the URL are valid,
        /// the button shall be active, otherwise not
        /// </summary>
        /// <returns></returns>
        internal override bool CheckMandatoryFields()
        {
            // No selection, or a selection that is not a SystemConnectionView, yields false.
            SystemConnectionView selectedConnection = SelectedConnection as SystemConnectionView;
            if (selectedConnection != null && selectedConnection.Name.IsValid && selectedConnection.Url.IsValid)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Selects the first entry whose service GUID equals uuid. With no match the current
        /// selection is left unchanged.
        /// </summary>
        internal void SelectConnection(string uuid)
        {
            foreach (ConnectionEntryView con in Connections)
            {
                if (con.LandscapeService.GUID.Equals(uuid))
                {
                    SelectedConnection = con;
                    return;
                }
            }
        }

        /// <summary>
        /// Raised by the Connect command right after LogOn, including when no entry was selected.
        /// </summary>
        public event Action ConnectRestart;

        internal void InvokeConnectRestart()
        {
            // The null-conditional call makes this a no-op when nothing is subscribed.
            ConnectRestart?.Invoke();
        }

        /// <summary>
        /// Backs the Copy button. It is enabled under the same conditions as ConnectCommand and
        /// copies the selected entry through CopyConnection.
        /// </summary>
        class CopyCommand : CommandModel
        {
            private SystemConnectionsViewModel _view;

            public CopyCommand(SystemConnectionsViewModel view, String description)
                : base(description)
            {
                _view = view;
            }

            public override void OnQueryEnabled(object sender, System.Windows.Input.CanExecuteRoutedEventArgs e)
            {
                SystemConnectionsViewModel viewModel = _view;
                // Enabled only when the command is active, exactly one entry is selected, that
                // entry is valid and CheckMandatoryFields passes. Setting Handled stops the routed
                // query from going further.
                if (IsActive && viewModel != null && viewModel.SelectedConnection != null && viewModel.SelectedConnections.Count == 1 && viewModel.SelectedConnection.IsValid && viewModel.CheckMandatoryFields())
                {
                    e.CanExecute = true;
                }
                else
                {
                    e.CanExecute = false;
                }
                e.Handled = true;
            }

            public override void OnExecute(object sender, System.Windows.Input.ExecutedRoutedEventArgs e)
            {
                // Returns on an empty selection. OnQueryEnabled keeps the command disabled when
                // more than one entry is selected.
                if (_view.SelectedConnections.Count == 0)
                    return;
                SystemConnectionView system = _view.SelectedConnection as SystemConnectionView;
                if (system != null)
                {
                    _view.CopyConnection(system.LandscapeService);
                }
            }
        }

        /// <summary>
        /// Backs the Connect button. It settles pending edits, closes the dialog window and logs on
        /// to the selected entry.
        /// </summary>
        protected class ConnectCommand : CommandModel
        {
            /// <summary>
            /// Typed as OptionsDialogViewModel; the page-specific steps cast it to
            /// ConnectionsPageViewModel or SystemConnectionsViewModel.
            /// </summary>
            private OptionsDialogViewModel _viewModel;

            public ConnectCommand(OptionsDialogViewModel viewModel, String description)
                : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, System.Windows.Input.CanExecuteRoutedEventArgs e)
            {
                SystemConnectionsViewModel viewModel = _viewModel as SystemConnectionsViewModel;
                if (IsActive && viewModel != null && viewModel.SelectedConnection != null && viewModel.SelectedConnections.Count == 1 && viewModel.SelectedConnection.IsValid && viewModel.CheckMandatoryFields())
                {
                    e.CanExecute = true;
                }
                else
                {
                    e.CanExecute = false;
                }
                e.Handled = true;
            }

            public override void OnExecute(object sender, System.Windows.Input.ExecutedRoutedEventArgs e)
            {
                // There are three paths. Dirty and valid: persist here, then fall through to the
                // final else, because the next test needs IsValid false, and that else closes the
                // window and logs on. Dirty and invalid: ask the user. Not dirty: go straight to
                // the final else.
                if (_viewModel.IsDirty && _viewModel.IsValid)
                {
                    // save to landscape and update localized settings
                    _viewModel.PersistConfiguration();
                }
                if (_viewModel.IsDirty && !_viewModel.IsValid)
                {
                    // ask if user wants to  discard changes
                    var result = _viewModel.ShowWarning(NwbcTextID.SH_INPUT_INVALID_TITLE, _viewModel.Cancel, _viewModel.Ok, _viewModel.Cancel);
                    // Cancel keeps the dialog open. The loop selects each invalid entry in turn,
                    // so the last invalid one in Connections order ends up selected, and the
                    // method returns without persisting or logging on.
                    if (result.Equals(_viewModel.Cancel))
                    {
                        // focus invalid connection
                        ConnectionsPageViewModel m = _viewModel as ConnectionsPageViewModel;
                        foreach (ConnectionEntryView connection in m.Connections)
                        {
                            if (!connection.IsValid)
                            {
                                // invalid connection found
                                // first clear selection
                                if (m.SelectedConnection != null)
                                {
                                    m.SelectedConnection.IsSelected = false;
                                    m.SelectedConnection = null;
                                }
                                // focus invalid connection
                                m.SelectedConnection = connection;
                            }
                        }
                        // entries invalid, so do nothing
                        return;
                    }
                    else
                    {
                        // remove invalid connections first
                        ConnectionsPageViewModel x = _viewModel as ConnectionsPageViewModel;
                        if (x != null)
                        {
                            // Iterates over a copy so that DeleteConnection can change Connections
                            // without disturbing the loop.
                            List<ConnectionEntryView> l = new List<ConnectionEntryView>(x.Connections);
                            foreach (ConnectionEntryView connection in l)
                            {
                                if (!connection.IsValid)
                                {
                                    x.DeleteConnection(connection);
                                }
                            }
                        }
                        // Persisted only after the invalid entries are deleted, so the save no
                        // longer includes them.
                        _viewModel.PersistConfiguration();
                        CanvasWindow window = (sender as FrameworkElement).VisualAncestor<CanvasWindow>();
                        if (window != null && !window.IsClosed)
                        {
                            // This path closes with true, after a persist; the clean path below
                            // closes with false.
                            window.JustClose(true);
                        }
                        // get selected connection
                        SystemConnectionsViewModel y = _viewModel as SystemConnectionsViewModel;
                        if (y != null)
                        {
                            // LogOn runs after the window is closed and does nothing for a null
                            // selection; ConnectRestart is raised either way.
                            LogOn(y.SelectedConnection);
                            y.InvokeConnectRestart();
                        }
                    }
                }
                else
                {
                    // only close of is not dirty and not invalid
                    CanvasWindow window = (sender as FrameworkElement).VisualAncestor<CanvasWindow>();
                    // The clean path closes the window only when no canvas window is dirty; the
                    // logon below runs in both cases.
                    if (window != null && !window.IsClosed && !CanvasWindow.HasAnyDirtyWindows())
                    {
                        window.JustClose(false);
                    }
                    // get selected connection
                    SystemConnectionsViewModel y = _viewModel as SystemConnectionsViewModel;
                    if (y != null)
                    {
                        LogOn(y.SelectedConnection);
                        y.InvokeConnectRestart();
                    }
                }
            }

            /// <summary>
            /// Starts the logon for an entry and does nothing for null. If the federated runtime is
            /// already started, the application restarts on the service GUID. Otherwise the runtime
            /// thread activates the connection, passing the last shell window's id when one exists.
            /// </summary>
            private static void LogOn(ConnectionEntryView connection)
            {
                if (connection != null)
                {
                    if (App.FederatedRuntime.IsStarted)
                    {
                        App.Current.Restart(connection.LandscapeService.GUID);
                    }
                    else
                    {
                        // use last id to indicate that the last used window is still known, user did not close app between logon attempts
                        ShellWindow lastShellWindow = ShellWindow.LastUsedShellWindow;
                        // lastId stays null when no shell window has been used yet. It is read
                        // here, on the calling thread, and captured by the task.
                        CanvasWindowId lastId = null;
                        if (lastShellWindow != null)
                        {
                            lastId = lastShellWindow.CanvasWindowId;
                        }

                        // start runtime and activate connection
                        RuntimeUi.Thread.BeginRun(new Task((state, parm) =>
                        {
                            try
                            {
                                // Only LogonUnsuccessfulException is handled here, by
                                // RuntimeUi.HandleUnsuccessfulLogon; any other exception leaves
                                // the task.
                                App.FederatedRuntime.ActivateConnection(connection.LandscapeService.GUID, lastId, false);
                            }
                            catch (LogonUnsuccessfulException e)
                            {
                                RuntimeUi.HandleUnsuccessfulLogon(e, true);
                            }
                        }));
                    }
                }
            }
        }

    }
}
