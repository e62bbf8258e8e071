/*
 * Builds the settings-dialog view models for search providers, side panels and the support tab.
 * The two connection pages turn each landscape service into an entry view. Each entry's fields are
 * ConfigurationPropertyDataModel objects registered with the page, and name and URL carry
 * validation rules. The pages rebuild the bound Connections list whenever its order or content
 * changes. The search page also merges per-user enabled flags and sort priorities from Settings,
 * hides the four built-in providers whose global switch is locked, and lists read-only providers
 * before editable ones ahead of sorting. The support page binds three configuration values and,
 * after saving, passes the trace level on to the shell, the process agent and external browsers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using dramevel.nw.nwbc.browser.external;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules;
using dramevel.nw.nwbc.core.implementation.ui.controls.speedbar;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.settings;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util.trace;
using System.Windows;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels
{
    /// <summary>
    /// This class extends the ConnectionEntryView by the mnemonic and the enabled flag 
    /// </summary>
    internal class SearchConnectionView : ConnectionEntryView
    {
        /// <summary>
        /// Backing fields for the two extra models; they stay null until LoadConnections or
        /// AddNewConnection assigns them through the properties.
        /// </summary>
        private ConfigurationPropertyDataModel _mnemonic = null;        
        private ConfigurationPropertyDataModel _isEnabled = null;

        /// <summary>
        /// Assigning through the setter also hooks the model into the entry's validity tracking via
        /// RegisterIsValidListener, so a new model must be set here, not on the field.
        /// </summary>
        public ConfigurationPropertyDataModel Mnemonic
        {
            get { return _mnemonic; }
            set
            {
                _mnemonic = value;
                RegisterIsValidListener(value);
            }
        }

        /// <summary>
        /// Holds the provider's enabled flag; on load its value is overwritten with the per-user
        /// setting, as LoadConnections shows.
        /// </summary>
        public ConfigurationPropertyDataModel IsEnabled
        {
            get { return _isEnabled; }
            set
            {
                _isEnabled = value;
                RegisterIsValidListener(value);
            }
        }       

        /// <summary>
        /// Int32.MaxValue is the default and the value FetchInteger returns when no priority was
        /// stored, so it marks an entry with no saved position.
        /// </summary>
        internal int SortPriority = Int32.MaxValue;

        /// <summary>
        /// Appends the mnemonic and enabled models to the base list, so anything iterating
        /// GetMyModels covers all four fields of a search entry.
        /// </summary>
        internal override IList<ConfigurationPropertyDataModel> GetMyModels() => base.GetMyModels().Concat(new[] { _mnemonic, _isEnabled }).ToList();

    }

    /// <summary>
    /// This class is a view model for the Search connections page. It has a list of connection model objects and supports changing the connection definitions.
    /// </summary>
    internal class SearchProviderConnectionsViewModel : ConnectionsPageViewModel
    {
        #region Public methods

        /// <summary>
        /// Order matters here: every provider is first mapped to an entry with its stored settings,
        /// then split into read-only and editable lists, then numbered if needed, and finally
        /// sorted into Connections.
        /// </summary>
        protected override void LoadConnections()
        {
            //Set read only flag
            IsReadOnly = Landscape.Instance.AreServicesReadOnly(LandscapeServiceType.GLOBAL_SEARCH_PROVIDER);
            if (IsReadOnly)
            {
                // Only checked when the landscape marks search providers read-only.
                VerifyConfigFileIsAccessible();
            }

            List<LandscapeServiceSearchProvider> searchProviders = Landscape.Instance.GetServices<LandscapeServiceSearchProvider>();
            //Translations
            string favoriteRecents = Translation.Get(NwbcTextID.SH_FAVORITES_AND_RECENTS);
            // Built-in providers are recognised by comparing the provider name with these
            // translated texts, so the match depends on the current UI language.
            string standardNav = Translation.Get(NwbcTextID.SH_STANDARD_NAVIGATION_ITEMS);
            string appSearch = Translation.Get(NwbcTextID.SH_TRANSACTIONS_APPLICATIONS);
            string searchDesktop = Translation.Get(NwbcTextID.SH_SEARCH_DESKTOP);

            // The four global switches are read once before the loop; each supplies a default
            // enabled value and a read-only state for one built-in provider.
            CfgProperty isFrontendSearchEnabled = NwbcConfiguration.Instance.GetSingleProperty(CfgEnums.FRONTEND_SEARCH_ENABLED);
            CfgProperty isTransactionCodeSearchEnabled = NwbcConfiguration.Instance.GetSingleProperty(CfgEnums.TRANSACTION_CODE_SEARCH_ENABLED);
            CfgProperty isStandardNavSearchEnabled = NwbcConfiguration.Instance.GetSingleProperty(CfgEnums.STANDARD_NAVIGATION_SEARCH_ENABLED);
            CfgProperty isFavoritesRecentsEnabled = NwbcConfiguration.Instance.GetSingleProperty(CfgEnums.FRONTEND_FAVORITES_RECENTS_SEARCH_ENABLED);
            // With no active primary connection, connectionName is null and isStandalone is false;
            // connectionName is passed as the scope of every Settings lookup below.
            Connection primaryConn = FederatedRuntime.INSTANCE.ActivePrimaryConnection;
            String connectionName = primaryConn?.Name;
            bool isStandalone = primaryConn != null && primaryConn.Type == ConnectionType.STANDALONE;

            List<SearchConnectionView> readOnlyconnections = new List<SearchConnectionView>();
            List<SearchConnectionView> connections = new List<SearchConnectionView>();

            // If one SortPriority setting does not exist use initial sort
            bool useInitialSort = false;

            foreach (LandscapeServiceSearchProvider searchProvider in searchProviders) {

                // Each entry gets its name, URL and mnemonic models bound to the service's
                // properties and registered with the page before any stored setting is read,
                // because the setting keys use the name value.
                SearchConnectionView connection = new SearchConnectionView();
                connection.LandscapeService = searchProvider;
                // LandscapeService was just assigned, so the key is normally the service GUID;
                // together with the name it forms the stored-setting keys below.
                string propFileKey = connection.LandscapeService != null ? connection.LandscapeService.GUID : connection.Name.ValueWrapper.Value.ToString();
                
                connection.Name = new ConfigurationPropertyDataModel(searchProvider.GetPropertyById(CfgEnums.SERVICE_ACTION_NAME), new ConnectionNameRule(this));
                RegisterConfigModel(connection.Name);

                connection.Url = new ConfigurationPropertyDataModel(searchProvider.GetPropertyById(CfgEnums.SERVICE_ACTION_SERVICE), new SearchUrlRule());
                RegisterConfigModel(connection.Url);

                connection.Mnemonic = new ConfigurationPropertyDataModel(searchProvider.GetPropertyById(CfgEnums.SERVICE_ACTION_MNEMONIC));
                RegisterConfigModel(connection.Mnemonic);

                // Once one provider has no stored priority, lookups stop for the rest. Example:
                // stored 2, none, 5 gives 2, then MaxValue sets the flag, and the third keeps
                // MaxValue; all are then renumbered after the loop.
                if (!useInitialSort)
                {
                    int sortPriority = Settings.INSTANCE.FetchInteger("SP_SortPrio_" + connection.Name.ValueWrapper.Value + "_" + propFileKey, Int32.MaxValue, connectionName);
                    connection.SortPriority = sortPriority;
                    if (sortPriority == Int32.MaxValue)
                    {
                        useInitialSort = true;
                    }
                }

                connection.IsEnabled = new ConfigurationPropertyDataModel(searchProvider.GetPropertyById(CfgEnums.SERVICE_ACTION_IS_ENABLED));

                // Read from property file; if not existing use value of service (config file) as initial value
                bool isEnabled = Settings.INSTANCE.FetchBoolean("SP_IsEnabled_" + connection.Name.ValueWrapper.Value + "_" + propFileKey, CfgProperty.ConvertTo<bool?>(connection.IsEnabled.ValueWrapper.Value) ?? true, connectionName);
                
                // For the four built-in providers the same key is read again, but the default
                // becomes the matching global switch instead of the service value.
                if (searchProvider.Name.Equals(favoriteRecents))
                {
                    isEnabled = Settings.INSTANCE.FetchBoolean("SP_IsEnabled_" + connection.Name.ValueWrapper.Value + "_" + propFileKey, (bool)isFavoritesRecentsEnabled.Value, connectionName);
                }
                else if (searchProvider.Name.Equals(standardNav))
                {
                    isEnabled = Settings.INSTANCE.FetchBoolean("SP_IsEnabled_" + connection.Name.ValueWrapper.Value + "_" + propFileKey, (bool)isStandardNavSearchEnabled.Value, connectionName);
                }
                else if (searchProvider.Name.Equals(appSearch))
                {
                    isEnabled = Settings.INSTANCE.FetchBoolean("SP_IsEnabled_" + connection.Name.ValueWrapper.Value + "_" + propFileKey, (bool)isTransactionCodeSearchEnabled.Value, connectionName);
                }
                else if (searchProvider.Name.Equals(searchDesktop))
                {
                    isEnabled = Settings.INSTANCE.FetchBoolean("SP_IsEnabled_" + connection.Name.ValueWrapper.Value + "_" + propFileKey, (bool)isFrontendSearchEnabled.Value, connectionName);
                }

                // Writing the resolved flag and then clearing IsDirty keeps this loaded value from
                // counting as an unsaved change.
                connection.IsEnabled.ValueWrapper.Value = isEnabled;
                connection.IsEnabled.IsDirty = false;
                RegisterConfigModel(connection.IsEnabled);

                // The first provider processed becomes the initial selection, set on the backing
                // field rather than through the SelectedConnection property.
                if (_selectedConnection == null)
                {
                    _selectedConnection = connection;
                }

                //separate read-only port definitions
                if (!searchProvider.Name.Equals(favoriteRecents) || !(isFavoritesRecentsEnabled.IsReadOnly || isStandalone))
				{
					if (!searchProvider.Name.Equals(standardNav) || !(isStandardNavSearchEnabled.IsReadOnly || isStandalone))
					{
						if (!searchProvider.Name.Equals(appSearch) || !isTransactionCodeSearchEnabled.IsReadOnly)
						{
							if (!searchProvider.Name.Equals(searchDesktop) || !isFrontendSearchEnabled.IsReadOnly)
							{
								if (searchProvider.IsReadOnly)
								{
									readOnlyconnections.Add(connection);
								}
								else
								{
									connections.Add(connection);
								}
							}
						}
					}
				}
            }

            // Keep initial sort for new SortPriority settings
            int iCounter = 0;
            // Read-only entries go first and the counter carries on into the editable list.
            // Example: two read-only and three editable entries get 0 and 1, then 2, 3 and 4,
            // replacing any stored priorities.
            foreach (SearchConnectionView conn in readOnlyconnections)
            {
                if (useInitialSort)
                {
                    conn.SortPriority = iCounter;
                    iCounter++;
                }
                Connections.Add(conn);
            }

            foreach (SearchConnectionView conn in connections)
            {
                if (useInitialSort)
                {
                    conn.SortPriority = iCounter;
                    iCounter++;
                }
                Connections.Add(conn);
            }

            //Sort for order change
            List<ConnectionEntryView> sortedConnections = Connections.ToList();
            // The sort runs on a copy, then Connections is cleared and refilled so the bound
            // collection takes the comparer's order.
            sortedConnections.Sort(new SearchProviderViewComparer());
            Connections.Clear();
            foreach (ConnectionEntryView conn in sortedConnections)
            {
                Connections.Add(conn);
            }
        }

        /// <summary>
        /// Rebuilds Connections from a snapshot plus the new entry and then selects the new entry,
        /// so the view shows it ready for editing.
        /// </summary>
        protected override void AddNewConnection()
        {
            List<ConnectionEntryView> updatedConnections = Connections.ToList();

            SearchConnectionView newConn = new SearchConnectionView();
            
            newConn.IsNew = true;
            string newServiceName = CreateNewServiceName();
            // ToBeSaved marks the generated service for saving, and it is added to the landscape
            // at once so the new entry's models bind to a real service.
            LandscapeServiceSearchProvider newSearchProvider = new LandscapeServiceSearchProvider() { ToBeSaved = true, Name = newServiceName };
            Landscape.Instance.AddSearchProviderService(newSearchProvider);
            newConn.LandscapeService = newSearchProvider;

            // The extra argument seeds the name model with the generated name; the other models
            // bind to the empty service properties.
            newConn.Name = new ConfigurationPropertyDataModel(newSearchProvider.GetPropertyById(CfgEnums.SERVICE_ACTION_NAME), new ConnectionNameRule(this), newServiceName);
            RegisterConfigModel(newConn.Name);
            newConn.AutomationId = newSearchProvider.Name;

            newConn.Url = new ConfigurationPropertyDataModel(newSearchProvider.GetPropertyById(CfgEnums.SERVICE_ACTION_SERVICE), new SearchUrlRule());
            RegisterConfigModel(newConn.Url);

            newConn.Mnemonic = new ConfigurationPropertyDataModel(newSearchProvider.GetPropertyById(CfgEnums.SERVICE_ACTION_MNEMONIC));
            RegisterConfigModel(newConn.Mnemonic);

            // Unlike on load, no stored flag is read, and the new entry keeps SortPriority at
            // Int32.MaxValue.
            newConn.IsEnabled = new ConfigurationPropertyDataModel(newSearchProvider.GetPropertyById(CfgEnums.SERVICE_ACTION_IS_ENABLED));
            RegisterConfigModel(newConn.IsEnabled);

            // Appended to the end of the list; this page does not sort after adding.
            updatedConnections.Add(newConn);

            // The old selection is marked unselected and cleared before the list is rebuilt, and
            // the new entry is only selected once it is in Connections.
            if (SelectedConnection != null)
            {
                SelectedConnection.IsSelected = false;
                SelectedConnection = null;
            }

            Connections.Clear();
            foreach (ConnectionEntryView conn in updatedConnections)
            {
                Connections.Add(conn);
            }
            // NewConnections records entries created in this dialog session, separately from
            // Connections.
            NewConnections.Add(newConn);
            SelectedConnection = newConn;
        }

        /// <summary>
        /// Returns true only when an entry is selected and its name and URL pass their rules;
        /// mnemonic and enabled flag are not checked.
        /// </summary>
        internal override bool CheckMandatoryFields()
        {
            ConnectionEntryView selectedConnection = SelectedConnection;
            if (selectedConnection != null && selectedConnection.Name.IsValid && selectedConnection.Url.IsValid)
            {
                return true;
            }

            return false;
        }

        internal override void PersistConfiguration()
        {
            base.PersistConfiguration();

            // Runs after the base save so the speed bar's search provider UI is rebuilt after the
            // new definitions are stored.
            SpeedBar.ResetSearchProvidersUi();
        }
        #endregion
    }

    /// <summary>
    /// Declares no members of its own; all behaviour comes from ConnectionsPageViewModel.
    /// </summary>
    internal class SearchProviderViewModel : ConnectionsPageViewModel
    {

    }
    
    /// <summary>
    /// Adds nothing to ConnectionEntryView; side panel entries carry only name and URL.
    /// </summary>
    internal class SidePanelConnectionView : ConnectionEntryView
    {
             
    }

    /// <summary>
    /// This class is a view model for the side panel connections page. It has a list of connection model objects and supports changing the connection definitions.
    /// </summary>
    internal class SidePanelConnectionsViewModel : ConnectionsPageViewModel
    {
        #region Public methods

        /// <summary>
        /// Same read-only check as the search page; entries keep the order in which the landscape
        /// returns them, with no stored settings and no sorting.
        /// </summary>
        protected override void LoadConnections()
        {
            //Set read only flag
            IsReadOnly = Landscape.Instance.AreServicesReadOnly(LandscapeServiceType.SIDEPANEL);
            if (IsReadOnly)
            {
                VerifyConfigFileIsAccessible();
            }

            List<LandscapeServiceSidePanel> sidePanels = Landscape.Instance.GetServices<LandscapeServiceSidePanel>();
            foreach (LandscapeServiceSidePanel sidePanel in sidePanels)
            {
                SidePanelConnectionView connection = new SidePanelConnectionView();
                connection.LandscapeService = sidePanel;

                connection.Name = new ConfigurationPropertyDataModel(sidePanel.GetPropertyById(CfgEnums.SIDEPANEL_SERVICE_ACTION_NAME), new ConnectionNameRule(this));
                RegisterConfigModel(connection.Name);

                // Side panel URLs use CommonUrlRule, while search URLs use SearchUrlRule.
                connection.Url = new ConfigurationPropertyDataModel(sidePanel.GetPropertyById(CfgEnums.SIDEPANEL_SERVICE_ACTION_SERVICE), new CommonUrlRule());
                RegisterConfigModel(connection.Url);

                // The first side panel processed becomes the initial selection.
                if (_selectedConnection == null)
                {
                    _selectedConnection = connection;
                }

                Connections.Add(connection);
            }

        }

        protected override void AddNewConnection()
        {
            // Copies the current entries so the list can be extended and sorted before Connections
            // is replaced.
            List<ConnectionEntryView> updatedConnections = Connections.ToList().Cast<ConnectionEntryView>().ToList();

            SidePanelConnectionView newConn = new SidePanelConnectionView();
            
            newConn.IsNew = true;
            string newServiceName = CreateNewServiceName();
            // The generated service is marked to be saved and added to the landscape at once, so
            // the new entry's models bind to a real service.
            LandscapeServiceSidePanel newSidePanel = new LandscapeServiceSidePanel() { ToBeSaved = true, Name = newServiceName };
            Landscape.Instance.AddSidePanelService(newSidePanel);
            newConn.LandscapeService = newSidePanel;

            newConn.Name = new ConfigurationPropertyDataModel(newSidePanel.GetPropertyById(CfgEnums.SIDEPANEL_SERVICE_ACTION_NAME), new ConnectionNameRule(this), newServiceName);
            RegisterConfigModel(newConn.Name);
            newConn.AutomationId = newSidePanel.Name;

            // The URL of a new side panel binds to SIDEPANEL_SERVICE_ACTION_SERVICE, like loaded
            // side panels.
            newConn.Url = new ConfigurationPropertyDataModel(newSidePanel.GetPropertyById(CfgEnums.SIDEPANEL_SERVICE_ACTION_SERVICE), new CommonUrlRule());
            RegisterConfigModel(newConn.Url);

            updatedConnections.Add(newConn);

            // Unlike the search page, the list is sorted after adding, so the new entry takes its
            // place by ConnectionViewComparer instead of staying at the end.
            updatedConnections.Sort(new ConnectionViewComparer());

            // Deselects the old entry before the rebuild; the new entry is recorded in
            // NewConnections and selected afterwards.
            if (SelectedConnection != null)
            {
                SelectedConnection.IsSelected = false;
                SelectedConnection = null;
            }

            Connections.Clear();
            foreach (ConnectionEntryView connection in updatedConnections)
            {
                Connections.Add(connection);
            }
            NewConnections.Add(newConn);
            SelectedConnection = newConn;
        }

        /// <summary>
        /// Same rule as the search page: true only when an entry is selected and its name and URL
        /// are valid.
        /// </summary>
        internal override bool CheckMandatoryFields()
        {
            ConnectionEntryView selectedConnection = SelectedConnection;
            if (selectedConnection != null && selectedConnection.Name.IsValid && selectedConnection.Url.IsValid)
            {
                return true;
            }

            return false;
        }

        #endregion

    }

    /// <summary>
    /// Declares no members of its own; all behaviour comes from ConnectionsPageViewModel.
    /// </summary>
    internal class SidePanelViewModel : ConnectionsPageViewModel
    {

    }

    /**
     * Content of the OptionsDialog Tab Support
     */

    internal class SupportPageViewModel : OptionsDialogViewModel
    {
        /// <summary>
        /// Each model is built directly from a configuration key when the page object is created,
        /// before the constructor body runs.
        /// </summary>
        private ConfigurationPropertyDataModel _traceLevel = new ConfigurationPropertyDataModel(CfgEnums.TRACE_LEVEL);
        private ConfigurationPropertyDataModel _scriptWarning = new ConfigurationPropertyDataModel(CfgEnums.SAPGUI_SCRIPTING_ACTIVE_WARNING);
        private ConfigurationPropertyDataModel _sapGuiForWindowsCheck = new ConfigurationPropertyDataModel(CfgEnums.SAPGUI_FOR_WINDOWS_CHECK);

        /// <summary>
        /// Registers the three models, creates the three dialog commands with translated labels and
        /// checks that the configuration file can be written.
        /// </summary>
        internal SupportPageViewModel()
        {
            RegisterConfigModel(TraceLevel);
            RegisterConfigModel(SapGuiForWindowsCheck);
            RegisterConfigModel(ScriptWarning);


            _okCommand = new OkCommand(this, Translation.Get(NwbcTextID.SH_OK_BUTTON));
            _cancelCommand = new CancelCommand(this, Translation.Get(NwbcTextID.SH_CANCEL_BUTTON));
            _applyCommand = new ApplyCommand(this, Translation.Get(NwbcTextID.SH_APPLY_BUTTON));

            VerifyConfigFileIsAccessible();
        }

        public ConfigurationPropertyDataModel TraceLevel
        {
            get { return _traceLevel; }
            set { _traceLevel = value; }
        }

        public ConfigurationPropertyDataModel SapGuiForWindowsCheck
        {
            get { return _sapGuiForWindowsCheck; }
            set { _sapGuiForWindowsCheck = value; }
        }

        public ConfigurationPropertyDataModel ScriptWarning
        {
            get { return _scriptWarning; }
            set { _scriptWarning = value; }
        }

        /// <summary>
        /// The trace level saved here is the trace level of the shell, the running process agent and the open
        /// external browsers at once (and the shell's at the next start).
        /// </summary>
        internal override void PersistConfiguration()
        {
            // The base save runs first, so the shell's level is reloaded from the saved
            // configuration before the resulting LogInfrastructure.TraceLevel is passed on.
            base.PersistConfiguration();
            App.SetTraceLevelFromConfig();
            processagent.ProcAgentWrapper.Instance.SetTraceLevel(LogInfrastructure.TraceLevel);
            ExternalWebBrowserCtrl.UpdateTraceLevelForRunningInstances();
        }

        /// <summary>
        /// Activation and deactivation always cover all three commands together.
        /// </summary>
        internal override void ActivateCommands()
        {
            _okCommand.Activate();
            _cancelCommand.Activate();
            _applyCommand.Activate();
        }

        internal override void DeactivateCommands()
        {
            _okCommand.Deactivate();
            _cancelCommand.Deactivate();
            _applyCommand.Deactivate();
        }


        /// <summary>
        /// OK is always enabled; it saves and closes the dialog that contains the pressed control.
        /// </summary>
        private class OkCommand : CommandModel
        {
            private readonly OptionsDialogViewModel _viewModel;

            public OkCommand(OptionsDialogViewModel viewModel, string description) : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                // STFC-314 just always allow pressing the OK button; in case nothing did change nothing will happen on save and close will be executed; but in case the corresponding control does not provide the dirty state (like after pressing drop bottoms in combo boxes) no problem occurs
                e.CanExecute = true;
                e.Handled = true;
            }

            /// <summary>
            /// The save is queued on the UI thread with a delay, and the dialog is closed right
            /// away, so the save runs after closing has begun.
            /// </summary>
            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                // asynchronous to resolve LWS CoreDllHandle auf BKs (see ticket 1057)
                UI.Thread.BeginRun(new Task((state, args) => _viewModel.PersistConfiguration()), 10, "Delay set Focus on selected Item");

                // The dialog is found by walking up the visual tree from the sender; closing is
                // skipped if no CanvasWindow is found or it is already closed.
                CanvasWindow settingsDialog = UiUtil.VisualAncestor<CanvasWindow>(sender as FrameworkElement);
                if (settingsDialog != null && !settingsDialog.IsClosed)
                {
                    settingsDialog.JustClose(true);
                }
            }
        }


        /// <summary>
        /// Apply saves without closing the dialog.
        /// </summary>
        private class ApplyCommand : CommandModel
        {
            private readonly OptionsDialogViewModel _viewModel;

            public ApplyCommand(OptionsDialogViewModel viewModel, string description) : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                // Enabled only when the page has unsaved changes and all registered models are
                // valid.
                if (_viewModel.IsDirty && _viewModel.IsValid)
                {
                    e.CanExecute = true;
                }
                else
                {
                    e.CanExecute = false;
                }

                e.Handled = true;
            }
            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                _viewModel.PersistConfiguration();
            }
        }


        /// <summary>
        /// Cancel closes the dialog without calling PersistConfiguration, so nothing on this page
        /// is saved.
        /// </summary>
        private class CancelCommand : CommandModel
        {
            private OptionsDialogViewModel _viewModel;

            public CancelCommand(OptionsDialogViewModel viewModel, string description) : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                e.CanExecute = true;
                e.Handled = true;
            }

            /// <summary>
            /// Uses the same dialog lookup and closed-state guard as OkCommand, but without a save
            /// step.
            /// </summary>
            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                CanvasWindow settingsDialog = UiUtil.VisualAncestor<CanvasWindow>(sender as FrameworkElement);
                if (settingsDialog != null && !settingsDialog.IsClosed)
                {
                    settingsDialog.JustClose(true);
                }
            }
        }
    }
}
