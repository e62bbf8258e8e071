/*
 * Builds the editable model of a connection backed by a LandscapeServiceNwbc. Its URL is validated
 * by ConnectionUrlRule, and it has extra fields for type, user, proxy credentials, secure login,
 * portal filter and display rules. InitConnection creates or loads the service, wraps each
 * property in a ConfigurationPropertyDataModel on the shared Connection view, and hands each one
 * to FinishConfigModel. Two extra links join URL and type: once the URL passes validation, the
 * type the rule detected is selected in the Type list, and any change of the selected type clears
 * the values that depend on it. Other handlers cancel background tasks on user edits and refresh
 * descriptions, app servers and URLs when not saving.
 */
using System;
using System.ComponentModel;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.core.implementation.LogonPad.ViewModels;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels
{
    /* >>>Code_Only_NWBC<<< */
    internal class HttpConnectionViewModel : NwbcConnectionViewModel
    {
        public HttpConnectionViewModel(WorkspaceNode contextNode, string serviceId, string sourceServiceId = null, SystemselectionScreenViewModel systemselectionScreenViewModel = null)
            : base(contextNode, serviceId, sourceServiceId, systemselectionScreenViewModel)
        {
        }

        protected override void InitConnection(string serviceId)
        {
            _connection = new SystemConnectionView(this);

            LandscapeService landscapeService;

            if (null == serviceId)
            {
                // A null id means a new or copied connection; IsNew stays false for a copy, so the
                // loading block at the end still runs.
                Connection.IsNew = _sourceService is null;
                _connectionIsNew = true;

                string serviceName = CreateNewServiceName();

                landscapeService = _service = Connection.LandscapeService = new LandscapeServiceNwbc()
                {
                    Name = serviceName,
                    ToBeSaved = true
                };
                Connection.Name = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.SYSTEM_NAME), new NwbcConnectionNameRule(this), serviceName);
                // ConnectionUrlRule is required here, because the Validated handler added below
                // casts the URL rule to it to read the detected type.
                Connection.Url = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.URL), new ConnectionUrlRule(), "");
            }
            else
            {
                landscapeService = _service = Connection.LandscapeService = Landscape.Instance.GetServiceById(serviceId);
                Connection.Name = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.SYSTEM_NAME), new NwbcConnectionNameRule(this));
                Connection.Url = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.URL), new ConnectionUrlRule());
            }
            Connection.MessageServerUid = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.SYSTEM_ID), null);
            Connection.Server = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.APPLICATION_SERVER), null);
            Connection.AutomationId = landscapeService.Name;
            Connection.Client = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.CLIENT), null);
            // Type holds selectable items whose AutomationId is parsed as an NwbcConnectionTypeID
            // name in AddPathToConnectionTypeValidator.
            Connection.Type = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.TYPE), null);
            Connection.Lang = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.LANG), null);
            Connection.User = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.USER), null);
            Connection.Description = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.SYSTEM_DESCRIPTION), null);
            Connection.ProxyUser = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.HTTP_PROXY_USER), null);
            Connection.ProxyPw = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.HTTP_PROXY_PW), null);
            Connection.SapGuiLogonDescription = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.SAPGUI_LOGON_DESCRIPTION), null);
            Connection.UseSecureLoginClient = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.USE_SECURE_LOGIN_CLIENT), null);
            Connection.PortalFilterId = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.PORTAL_FILTER_ID), null);
            Connection.UseDisplayRules = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.USE_DISPLAY_RULES), null);
            SYSTEM_ID_LABEL = landscapeService.GetPropertyById(CfgEnums.SYSTEM_ID).DisplayName;
            MESSAGE_SERVER_LABEL = landscapeService.GetPropertyById(CfgEnums.MESSAGE_SERVER).DisplayName;

            FinishConfigModel(Connection.Name);
            FinishConfigModel(Connection.Url);
            FinishConfigModel(Connection.Client);
            FinishConfigModel(Connection.Type);
            FinishConfigModel(Connection.Lang);
            FinishConfigModel(Connection.User);
            FinishConfigModel(Connection.ProxyUser);
            FinishConfigModel(Connection.ProxyPw);
            FinishConfigModel(Connection.SapGuiLogonDescription);
            FinishConfigModel(Connection.UseSecureLoginClient);
            FinishConfigModel(Connection.MessageServerUid);
            FinishConfigModel(Connection.Description);
            FinishConfigModel(Connection.Server);
            FinishConfigModel(Connection.PortalFilterId);
            FinishConfigModel(Connection.UseDisplayRules);

            if (_sourceService != null)
            {
                // A copy takes the name that CreateNewServiceName returns for the name read from
                // the source.
                Connection.Name.ValueWrapper.Value = CreateNewServiceName((string)Connection.Name.ValueWrapper.Value);
            }

            // Registered after the URL model is finished, since the handler hooks
            // Connection.Url.ValueWrapper.
            AddPathToConnectionTypeValidator();

            // A new message-server id clears the warning and cancels running tasks even while
            // saving. Outside a save it also resets Description (empty when MessageServer is null)
            // and refreshes logon descriptions and app servers.
            Connection.MessageServerUid.ValueWrapper.PropertyChanged += delegate (object sender, PropertyChangedEventArgs e)
            {
                if (e.PropertyName.Equals("Value"))
                {
                    Connection.WarningMessage = null;
                    CancelRunningTasks();
                    if (!_isSaving)
                    {
                        Connection.Description.ValueWrapper.Value = null != MessageServer ? MessageServer.Description : "";
                        RefreshSapGuiLogonDescriptions();
                        RefreshAppServers();
                    }
                }
            };
            Connection.Server.ValueWrapper.PropertyChanged += delegate (object sender, PropertyChangedEventArgs e)
            {
                if (e.PropertyName.Equals("Value"))
                {
                    // Only server changes not made by the model cancel tasks; URLs are refreshed
                    // for any change outside a save.
                    if (!WasServerSetByModel())
                    {
                        CancelRunningTasks();
                    }

                    if (!_isSaving)
                    {
                        RefreshUrls(false);
                    }
                }
            };
            // Listens on the Type model itself rather than its wrapper, because choosing another
            // item replaces ValueWrapper. The handler is skipped during a save so stored values
            // survive.
            Connection.Type.PropertyChanged += delegate (object sender, PropertyChangedEventArgs e)
            {
                if (e.PropertyName.Equals("ValueWrapper") && !_isSaving)
                {
                    CleanUpTypeRelatedValues();
                }
            };
            Connection.Url.ValueWrapper.PropertyChanged += delegate (object sender, PropertyChangedEventArgs e)
            {
                if (e.PropertyName.Equals("Value"))
                {
                    if (!WasUrlSetByModel())
                    {
                        CancelRunningTasks();
                    }
                }
            };

            // Runs for saved connections and copies: starts the background load of alternative app
            // servers and URLs and tidies the logon description.
            if (!Connection.IsNew)
            {
                AsyncLoadAlternativeAppServersAndUrls();
                EraseInvalidSapGuiLogonDescription();
                RefreshSapGuiLogonDescriptions();
            }
        }

        /// <summary>
        /// Resets the fields whose meaning depends on the connection type. Setting MessageServerUid
        /// to empty also fires its change handler, which cancels running tasks and, outside a save,
        /// recomputes Description and refreshes app servers.
        /// </summary>
        private void CleanUpTypeRelatedValues()
        {
            Connection.MessageServerUid.ValueWrapper.Value = "";
            Connection.Client.ValueWrapper.Value = "";
            Connection.Lang.ValueWrapper.Value = "";
            Connection.SapGuiLogonDescription.ValueWrapper.Value = "";
            Connection.PortalFilterId.ValueWrapper.Value = "";
            Connection.UseDisplayRules.ValueWrapper.Value = false;
        }

        /// <summary>
        /// After each validation of the URL, reads the connection type the ConnectionUrlRule
        /// detected and selects the Type item whose AutomationId parses to that value. For example,
        /// if the rule reports type T, the item whose AutomationId is T's name becomes the
        /// selection, and if several items match, the last one wins. An AutomationId that is not a
        /// member name makes Enum.Parse throw; that is logged and the loop moves on to the next
        /// item.
        /// </summary>
        private void AddPathToConnectionTypeValidator()
        {
            Connection.Url.ValueWrapper.Validated += delegate
            {
                NwbcConnectionTypeID validatedType = ((ConnectionUrlRule)Connection.Url.ValueWrapper.ValidationRule).ValidatedConnectionType;
                var items = Connection.Type.SelectableItems;
                foreach (ConfigurationPropertyWrapper item in items)
                {
                    try
                    {
                        if ((NwbcConnectionTypeID)Enum.Parse(typeof(NwbcConnectionTypeID), item.AutomationId) == validatedType)
                        {
                            // A type change made here reaches the Type handler in InitConnection,
                            // which calls CleanUpTypeRelatedValues unless a save is running.
                            Connection.Type.ValueWrapper = item;
                        }
                    }
                    catch (Exception e)
                    {
                        Log.LogException(e, "Failed to compare ConnectionType ");
                    }
                }
            };
        }

        protected override void OnAppServersRefreshed()
        {
            // Hook for refreshed app servers; here it only calls SuggestSapGuiLogonDescription.
            SuggestSapGuiLogonDescription();
        }

        protected override string[] DefaultConnectionBaseUrls
        {
            get
            {
                // Reads URL_PREFIX from the global configuration. Null passes through, while a
                // value of another type makes the cast throw.
                return (string[])NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.URL_PREFIX, false);
            }
        }
    }
}
