/*
 * Builds the editable model of a connection backed by a LandscapeServiceFiori. InitConnection
 * either creates a new service with a generated name or loads an existing one by id. It then wraps
 * each service property in a ConfigurationPropertyDataModel on the shared Connection view, and
 * only Name and Url get validation rules. After every model is built and passed to
 * FinishConfigModel, change handlers link the fields: a new message-server id resets the
 * description and triggers refreshes, while user edits to server or URL cancel background tasks.
 * Saved or copied connections then start loading alternative app servers and URLs.
 */
using System.ComponentModel;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.core.implementation.LogonPad.ViewModels;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels
{
    internal class FioriConnectionViewModel : NwbcConnectionViewModel
    {
        public FioriConnectionViewModel(WorkspaceNode contextNode, string serviceId, string sourceServiceId = null, SystemselectionScreenViewModel systemselectionScreenViewModel = null)
            : base(contextNode, serviceId, sourceServiceId, systemselectionScreenViewModel)
        {
        }

        protected override void InitConnection(string serviceId)
        {
            _connection = new SystemConnectionView(this);

            LandscapeService landscapeService;
            // A null id covers both a brand-new connection and a copy of _sourceService; IsNew is
            // true only for the former, while _connectionIsNew is set for both.
            if (null == serviceId)
            {
                // new service creation
                Connection.IsNew = _sourceService is null;
                _connectionIsNew = true;

                // create a new service and its properties
                string serviceName = CreateNewServiceName();

                landscapeService = _service = Connection.LandscapeService = new LandscapeServiceFiori()
                {
                    Name = serviceName, // must not be empty
                    ToBeSaved = true,   // serivce is to be saved
                };
                // Unlike the loaded branch, this one passes a third argument: the generated name
                // here and an empty string for the URL. NwbcConnectionNameRule receives this view
                // model to tell the edited service from others.
                Connection.Name = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.SYSTEM_NAME), new NwbcConnectionNameRule(this), serviceName);

                Connection.Url = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.FIORI_HOST), new FioriConnectionUrlRule(), "");
            }
            else
            {
                // Loads the existing service, whose stored properties back the models built next.
                landscapeService = _service = Connection.LandscapeService = Landscape.Instance.GetServiceById(serviceId);
                Connection.Name = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.SYSTEM_NAME), new NwbcConnectionNameRule(this));
                Connection.Url = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.FIORI_HOST), new FioriConnectionUrlRule());
            }
            Connection.MessageServerUid = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.SYSTEM_ID), null);
            Connection.Server = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.APPLICATION_SERVER), null);
            Connection.AutomationId = landscapeService.Name;
            Connection.Client = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.CLIENT), null);
            Connection.Lang = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.LANG), null);
            Connection.Description = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.SYSTEM_DESCRIPTION), null);
            Connection.SapGuiLogonDescription = new ConfigurationPropertyDataModel(landscapeService.GetPropertyById(CfgEnums.SAPGUI_LOGON_DESCRIPTION), null);
            SYSTEM_ID_LABEL = landscapeService.GetPropertyById(CfgEnums.SYSTEM_ID).DisplayName;
            MESSAGE_SERVER_LABEL = landscapeService.GetPropertyById(CfgEnums.MESSAGE_SERVER).DisplayName;

            FinishConfigModel(Connection.Name);
            FinishConfigModel(Connection.Url);
            FinishConfigModel(Connection.Client);
            FinishConfigModel(Connection.Lang);
            FinishConfigModel(Connection.MessageServerUid);
            FinishConfigModel(Connection.Description);
            FinishConfigModel(Connection.Server);
            FinishConfigModel(Connection.SapGuiLogonDescription);

            if (_sourceService != null)
            {
                // For a copy, the name taken from the source is replaced by CreateNewServiceName's
                // result for that name.
                Connection.Name.ValueWrapper.Value = CreateNewServiceName((string)Connection.Name.ValueWrapper.Value);
            }

            // Handlers are attached only after every model exists, because they read Description,
            // Server and other models. A message-server change clears the warning and cancels
            // running tasks even during a save. Only outside a save does it rewrite Description
            // (empty when MessageServer is null) and refresh logon descriptions and app servers.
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
                    // Only changes not made by the model itself cancel running tasks; URLs are
                    // refreshed for any change outside a save.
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
            Connection.Url.ValueWrapper.PropertyChanged += delegate (object sender, PropertyChangedEventArgs e)
            {
                if (e.PropertyName.Equals("Value"))
                {
                    // As with the server, a URL set by the model leaves running tasks alone.
                    if (!WasUrlSetByModel())
                    {
                        CancelRunningTasks();
                    }
                }
            };

            // True for saved connections and for copies, which carry a source service's data; new
            // blank connections skip the background load.
            if (!Connection.IsNew)
            {
                AsyncLoadAlternativeAppServersAndUrls();
                EraseInvalidSapGuiLogonDescription();
                RefreshSapGuiLogonDescriptions();
            }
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
                // Reads FIORI_HOST_PREFIX from the global configuration. A null value comes back
                // as null, while a value of another type makes the cast throw.
                return (string[])NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.FIORI_HOST_PREFIX, false);
            }
        }
    }
}
