using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.core.implementation.LogonPad.ViewModels;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels
{
    /// <summary>
    /// The form of one web (HTTP or Fiori) connection, new or edited, shown by the add-system
    /// wizard and the logon pad: its fields (<see cref="Connection"/>), the choices derived from the
    /// chosen system (application servers, URLs, GUI logon entries of the same system), and Finish,
    /// Back and Cancel. A subclass builds the fields for its kind of service.
    /// </summary>
    internal abstract class NwbcConnectionViewModel : OptionsDialogViewModel
    {
        protected SystemConnectionView _connection;
        protected LandscapeService _service;
        protected readonly LandscapeService _sourceService;
        protected bool _connectionIsNew;
        protected bool _isSaving;
        protected string SYSTEM_ID_LABEL;
        protected string MESSAGE_SERVER_LABEL;

        private readonly WorkspaceNode _contextNode;
        private readonly SystemselectionScreenViewModel _systemSelection;
        private CancellationTokenSource _tasks = new CancellationTokenSource();
        private bool _serverSetByModel;
        private bool _urlSetByModel;

        protected NwbcConnectionViewModel(WorkspaceNode contextNode, string serviceId, string sourceServiceId = null, SystemselectionScreenViewModel systemselectionScreenViewModel = null)
        {
            _contextNode = contextNode;
            _systemSelection = systemselectionScreenViewModel;
            _sourceService = sourceServiceId == null ? null : Landscape.Instance.GetServiceById(sourceServiceId);
            _okCommand = new FinishCommand(this, Translation.Get(NwbcTextID.SH_OK_BUTTON));
            _cancelCommand = new CancelCommand(this, Translation.Get(NwbcTextID.SH_CANCEL_BUTTON));
            BackCommandModel = new BackCommand(this, Translation.Get(NwbcTextID.SH_BACK_BUTTON));
            InitConnection(serviceId);
        }

        /// <summary>Builds <see cref="Connection"/> for a new service (null) or the one with the id.</summary>
        protected abstract void InitConnection(string serviceId);

        /// <summary>The base URLs offered for the connection URL ("{0}" stands for the server).</summary>
        protected abstract string[] DefaultConnectionBaseUrls { get; }

        /// <summary>Called after the application servers were read again.</summary>
        protected virtual void OnAppServersRefreshed()
        {
        }

        public SystemConnectionView Connection => _connection;

        /// <summary>Raised by Back: the wizard shows its first page again.</summary>
        public event EventHandler BackAction;

        public CommandModel BackCommandModel { get; }

        public new CancelCommand CancelCommandModel => (CancelCommand)_cancelCommand;

        /// <summary>The system chosen on the wizard's first page.</summary>
        public string SystemId
        {
            set
            {
                if (Connection?.MessageServerUid != null)
                {
                    Connection.MessageServerUid.ValueWrapper.Value = value ?? "";
                }
            }
        }

        /// <summary>The message server of the chosen system, if the landscape has it.</summary>
        protected MessageServer MessageServer
        {
            get
            {
                string id = Connection?.MessageServerUid?.ValueWrapper.Value as string;
                return id.IsSet() ? Landscape.Instance.GetMessageServerByName(id) ?? Landscape.Instance.GetMessageServerByUuid(id) : null;
            }
        }

        internal override void ActivateCommands()
        {
            _okCommand.Activate();
            _cancelCommand.Activate();
            BackCommandModel.Activate();
        }

        internal override void DeactivateCommands()
        {
            _okCommand.Deactivate();
            _cancelCommand.Deactivate();
            BackCommandModel.Deactivate();
        }

        /// <summary>A name no service has yet: the given one (or "untitled") with the first free counter.</summary>
        protected static string CreateNewServiceName(string baseName = null)
        {
            string name = baseName.IsSet() ? baseName : Translation.Get(NwbcTextID.SH_UNTITLED_SERVICE);
            string result = name;
            for (int i = 2; ConnectionsPageViewModel.ServiceExists(result); i++)
            {
                result = name + " (" + i + ")";
            }

            return result;
        }

        /// <summary>Registers a field for the dirty and valid state of the form.</summary>
        protected void FinishConfigModel(ConfigurationPropertyDataModel model)
        {
            if (model != null)
            {
                RegisterConfigModel(model);
            }
        }

        protected void CancelRunningTasks()
        {
            _tasks.Cancel();
            _tasks = new CancellationTokenSource();
            Connection.BusyMessage = null;
        }

        protected bool WasServerSetByModel() => _serverSetByModel;

        protected bool WasUrlSetByModel() => _urlSetByModel;

        /// <summary>The application servers of the chosen system: the host of its message server.</summary>
        protected void RefreshAppServers()
        {
            Connection.AvailableServers = new ObservableCollection<string>(new[] { MessageServer?.Host }.Where(h => h.IsSet()));
            if (!(Connection.Server.ValueWrapper.Value as string).IsSet() && Connection.AvailableServers.Count == 1)
            {
                _serverSetByModel = true;
                Connection.Server.ValueWrapper.Value = Connection.AvailableServers[0];
                _serverSetByModel = false;
            }

            OnAppServersRefreshed();
            RefreshUrls(false);
        }

        /// <summary>The URLs offered for the chosen server; with <paramref name="selectFirst"/> (or an empty URL) the first is taken.</summary>
        protected void RefreshUrls(bool selectFirst)
        {
            string server = Connection.Server.ValueWrapper.Value as string;
            var urls = (DefaultConnectionBaseUrls ?? new string[0])
                .Select(prefix => prefix.Contains("{0}") ? (server.IsSet() ? string.Format(prefix, server) : null) : prefix)
                .Where(url => url.IsSet())
                .Distinct();
            Connection.AvailableUrls = new ObservableCollection<string>(urls);
            if (Connection.AvailableUrls.Count > 0 && (selectFirst || !(Connection.Url.ValueWrapper.Value as string).IsSet()))
            {
                _urlSetByModel = true;
                Connection.Url.ValueWrapper.Value = Connection.AvailableUrls[0];
                _urlSetByModel = false;
            }
        }

        /// <summary>The GUI logon entries of the chosen system.</summary>
        protected void RefreshSapGuiLogonDescriptions()
        {
            string systemId = Connection.MessageServerUid.ValueWrapper.Value as string;
            var entries = Landscape.Instance.GetServices<LandscapeServiceSapGui>()
                .Where(s => systemId.IsSet() && string.Equals(s.SystemID, systemId, StringComparison.OrdinalIgnoreCase))
                .Select(s => new ComboBoxItem { Content = s.Name });
            Connection.AvailableSapGuiLogonDescriptions = new ObservableCollection<ComboBoxItem>(entries);
        }

        /// <summary>Takes the only GUI logon entry of the system when none is chosen.</summary>
        protected void SuggestSapGuiLogonDescription()
        {
            if (!(Connection.SapGuiLogonDescription.ValueWrapper.Value as string).IsSet() && Connection.AvailableSapGuiLogonDescriptions.Count == 1)
            {
                Connection.SapGuiLogonDescription.ValueWrapper.Value = Connection.AvailableSapGuiLogonDescriptions[0].Content;
            }
        }

        /// <summary>Clears a GUI logon entry the landscape no longer has.</summary>
        protected void EraseInvalidSapGuiLogonDescription()
        {
            string entry = Connection.SapGuiLogonDescription.ValueWrapper.Value as string;
            if (entry.IsSet() && !(Landscape.Instance.GetServiceByName(entry) is LandscapeServiceSapGui))
            {
                Connection.SapGuiLogonDescription.ValueWrapper.Value = "";
            }
        }

        /// <summary>Reads servers and URLs of an edited connection in the background.</summary>
        protected void AsyncLoadAlternativeAppServersAndUrls()
        {
            CancellationToken token = _tasks.Token;
            Connection.BusyMessage = Translation.Get(NwbcTextID.SH_TX_PINGING_URLS_TEXT);
            System.Threading.Tasks.Task.Run(() => UI.Thread.BeginRun((state, args) =>
            {
                if (!token.IsCancellationRequested)
                {
                    RefreshAppServers();
                    Connection.BusyMessage = null;
                }
            }));
        }

        /// <summary>Saves the fields to the service; a new service goes into the folder of the wizard.</summary>
        internal override void PersistConfiguration()
        {
            _isSaving = true;
            try
            {
                CancelRunningTasks();
                foreach (ConfigurationPropertyDataModel model in Connection.GetMyModels().Where(m => m != null && m.IsDirty))
                {
                    model.Persist();
                }

                if (_connectionIsNew)
                {
                    SystemselectionScreenViewModel.SaveLandscapeService(_service, false, _contextNode);
                    _connectionIsNew = false;
                }
                else
                {
                    Landscape.Instance.Save();
                }
            }
            finally
            {
                _isSaving = false;
            }

            _systemSelection?.RefreshAndSelectActiveConnection();
        }

        private static void CloseWindowOf(object sender)
        {
            CanvasWindow window = (sender as DependencyObject)?.VisualAncestor<CanvasWindow>() ?? CanvasWindow.LastUsedCanvasWindow;
            if (window != null && !window.IsClosed)
            {
                window.JustClose(true);
            }
        }

        private class FinishCommand : ViewCommandModel
        {
            public FinishCommand(NwbcConnectionViewModel viewModel, string description) : base(viewModel, description)
            {
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                var viewModel = (NwbcConnectionViewModel)_viewModel;
                e.CanExecute = IsActive && viewModel.Connection != null && viewModel.Connection.IsValid;
                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                ((NwbcConnectionViewModel)_viewModel).PersistConfiguration();
                CloseWindowOf(sender);
            }
        }

        /// <summary>Drops the form (a new service is only added to the landscape on Finish); the window closes.</summary>
        public class CancelCommand : ViewCommandModel
        {
            internal CancelCommand(NwbcConnectionViewModel viewModel, string description) : base(viewModel, description)
            {
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e) => ExecuteWithoutUiElement(sender);

            /// <summary>Cancels when the window closes by other means than the button.</summary>
            public override void ExecuteWithoutUiElement(object sender)
            {
                var viewModel = (NwbcConnectionViewModel)_viewModel;
                viewModel.CancelRunningTasks();
                CloseWindowOf(sender);
            }
        }

        private class BackCommand : ViewCommandModel
        {
            public BackCommand(NwbcConnectionViewModel viewModel, string description) : base(viewModel, description)
            {
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                var viewModel = (NwbcConnectionViewModel)_viewModel;
                viewModel.CancelRunningTasks();
                viewModel.BackAction?.Invoke(viewModel, EventArgs.Empty);
            }
        }
    }
}
