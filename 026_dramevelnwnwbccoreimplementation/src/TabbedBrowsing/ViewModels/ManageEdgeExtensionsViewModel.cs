/*
 * Drives a window for managing browser extensions. The view model fills two observable lists from
 * the browser factory: installed extensions, minus those whose names appear in the factory's
 * internal name list, and extensions available for import. It rebuilds both when
 * OnInstalledExtensionsChanged is called. Labels and the refresh command's description come from
 * translations applied on the UI thread and redone on each Translation.Refilled. The nested
 * refresh command is always enabled and reloads only the import list.
 */
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.core.implementation.canvas.browser;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using System.Collections.ObjectModel;
using static dramevel.nw.nwbc.uiutil.api.UI;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
{


    public class ManageEdgeExtensionsViewModel : CanvasViewModel
    {
        protected CommandModel _refreshImportableExtensionsCommand;
        protected ObservableCollection<EdgeExtensionViewModel> _installedExtensions = new ObservableCollection<EdgeExtensionViewModel>();
        protected ObservableCollection<EdgeExtensionViewModel> _importableExtensions = new ObservableCollection<EdgeExtensionViewModel>();
        protected string _manageEdgeExtensionsLabel;
        protected string _installedLabel;
        protected string _importLabel;
        protected string _importInstructionsLabel;
        protected string _refreshListLabel; 

        public ObservableCollection<EdgeExtensionViewModel> InstalledExtensions { get => _installedExtensions; }
        public ObservableCollection<EdgeExtensionViewModel> ImportableExtensions { get => _importableExtensions; }
        
        public CommandModel RefreshImportableExtensionsCommand { get => _refreshImportableExtensionsCommand; }

        internal override void ActivateCommands()
        {
            RefreshImportableExtensionsCommand.Activate();
        }

        internal override void DeactivateCommands()
        {
            RefreshImportableExtensionsCommand.Deactivate();
        }

        /// <summary>
        /// Deactivates the commands and detaches the Refilled handler that the constructor
        /// attached.
        /// </summary>
        internal override void UnloadViewModel()
        {
            base.UnloadViewModel();
            Deactivate();
            Translation.Refilled -= TranslateTexts;
        }

        /// <summary>
        /// Commands change state only on a real change of IsActive, so repeated Deactivate or
        /// Activate calls have no effect.
        /// </summary>
        internal override void Deactivate()
        {
            if (IsActive)
            {
                DeactivateCommands();
                IsActive = false;
            }
        }

        internal override void Activate()
        {
            if (!IsActive)
            {
                ActivateCommands();
                IsActive = true;
            }
        }

        /// <summary>
        /// Returns the label to display on the "Installed" tab.
        /// </summary>
        public string InstalledLabel { get => _installedLabel; }
        /// <summary>
        /// Returns the label to display on the "Import" tab.
        /// </summary>
        public string ImportLabel { get => _importLabel; }
        /// <summary>
        /// Returns the instructions to display when the "Import" tab is selected.
        /// </summary>
        public string ImportInstructionsLabel { get => _importInstructionsLabel; }
        /// <summary>
        /// Returns the title to be displayed for the window.
        /// </summary>
        public string ManageEdgeExtensionsLabel { get => _manageEdgeExtensionsLabel; }

        /// <summary>
        /// Returns a flag that indicates extension management is allowed.
        /// </summary>
        public bool IsExtensionManagementEnabled { get => BrowserFactory.Instance.IsEdgeExtensionAdministrationAllowed; }

        /// <summary>
        /// Sets the backing fields rather than properties, then raises change events for the four
        /// bound labels. The refresh label goes only to the command's Description.
        /// </summary>
        private void TranslateTexts()
        {
            UI.Thread.RunOrBeginRun(delegate (TaskState state, object[] args) {

                _manageEdgeExtensionsLabel = Translation.Get(NwbcTextID.SH_MANAGE_EDGE_EXTENSIONS_TITLE);
                _installedLabel = Translation.Get(NwbcTextID.SH_MANAGE_EDGE_EXTENSIONS_INSTALLED_TAB_TITLE);
                _importLabel = Translation.Get(NwbcTextID.SH_MANAGE_EDGE_EXTENSIONS_IMPORT_TAB_TITLE);
                _importInstructionsLabel = Translation.Get(NwbcTextID.SH_MANAGE_EDGE_EXTENSIONS_IMPORT_INSTRUCTIONS);
                _refreshListLabel = Translation.Get(NwbcTextID.SH_MANAGE_EDGE_EXTENSIONS_REFRESH_IMPORTABLE_LIST);
                RefreshImportableExtensionsCommand.Description = _refreshListLabel;

                SendPropertyChanged("ManageEdgeExtensionsLabel");
                SendPropertyChanged("InstalledLabel");
                SendPropertyChanged("ImportLabel");
                SendPropertyChanged("ImportInstructionsLabel");
            });
        }

        private class RefreshImportableExtensionsCommandModel : CommandModel
        {
            protected ManageEdgeExtensionsViewModel _viewModel;
            public RefreshImportableExtensionsCommandModel(ManageEdgeExtensionsViewModel viewModel, string description) : base(description)
            {
                _viewModel = viewModel;
            }


            public override void OnQueryEnabled(object sender, System.Windows.Input.CanExecuteRoutedEventArgs e)
            {
                // No condition applies: the command is enabled whether or not the view model is
                // active.
                e.CanExecute = true;
                e.Handled = true;
            }


            public override void OnExecute(object sender, System.Windows.Input.ExecutedRoutedEventArgs e)
            {
                _viewModel.RefreshImportableExtensions();
            }
        }

        public ManageEdgeExtensionsViewModel() : base()
        {
            // The command must exist before TranslateTexts runs, because that call writes its
            // Description over the empty one given here.
            _refreshImportableExtensionsCommand = new RefreshImportableExtensionsCommandModel(this, "");
            TranslateTexts();
            Translation.Refilled += TranslateTexts;
            RefreshInstalledExtensions();
            RefreshImportableExtensions();
        }
        /// <summary>
        /// Clears and rebuilds the list from the factory on each call, wrapping every entry in a
        /// new EdgeExtensionViewModel, so earlier instances are dropped.
        /// </summary>
        private void RefreshImportableExtensions()
        {
            ImportableExtensions.Clear();
            EdgeExtensionData[] items = BrowserFactory.Instance.GetImportableEdgeExtensions();
            foreach (EdgeExtensionData extension in items )
            {
                ImportableExtensions.Add(new EdgeExtensionViewModel(this, extension));
            }
        }
        /// <summary>
        /// Scans InternalExtensionNames for every installed extension using ordinal, case-sensitive
        /// equality. An extension whose Name matches an internal name exactly is hidden; one that
        /// differs only in case is shown.
        /// </summary>
        private void RefreshInstalledExtensions()
        {
            InstalledExtensions.Clear();
            InstalledEdgeExtensionData[] items = BrowserFactory.Instance.GetInstalledEdgeExtensions();
            foreach (InstalledEdgeExtensionData extension in items)
            {
                // Extensions with internal names cannot be managed by the user.
                bool isInternalExtensionName = false;
                foreach(string internalExtensionName in BrowserFactory.Instance.InternalExtensionNames)
                {
                    if (internalExtensionName == extension.Name)
                    {
                        isInternalExtensionName = true;
                        break;
                    }
                }
                if (!isInternalExtensionName)
                {
                    InstalledExtensions.Add(new EdgeExtensionViewModel(this, extension));
                }
            }
        }
        /// <summary>
        /// Rebuilds both lists, installed first, then importable.
        /// </summary>
        public void OnInstalledExtensionsChanged()
        {
            RefreshInstalledExtensions();
            RefreshImportableExtensions();
        }
    }


}
