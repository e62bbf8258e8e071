/*
 * Backs one Edge extension entry in an extension-management list by wrapping an EdgeExtensionData
 * record and exposing its text, icon and installed, enabled and toolbar state for binding. Four
 * nested commands install or update, remove, open the settings page and compute a hash. Changes go
 * through BrowserFactory.Instance, and install, update and remove then call the parent
 * ManageEdgeExtensionsViewModel's OnInstalledExtensionsChanged. TranslateTexts loads the labels
 * and command descriptions once in the constructor and again on each "Refilled2" event of
 * Translation. ActivateCommands chooses which commands to activate from the installed state.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media.Imaging;
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.core.implementation.canvas.browser;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util;
using Microsoft.Win32;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
{
    public class EdgeExtensionViewModel : ViewModel
    {
        //
        // Public
        //

        public string Name
        {
            get => _extension.Name;
        }

        public string Description
        {
            get => _extension.Description;
        }

        public string Version
        {
            // Joins the translated prefix and the record's version with a space, e.g. "Version"
            // and "1.2.0" give "Version 1.2.0"; a null prefix is treated as empty by C#
            // concatenation, giving " 1.2.0".
            get => _versionLabel + " " + _extension.Version;
        }

        public bool Installed
        {
            get => _extension.Installed;
        }

        public bool Enabled
        {
            // Only InstalledEdgeExtensionData carries the flag; for any other record the as-cast
            // yields null and the ?? makes the result false.
            get => ((_extension as InstalledEdgeExtensionData)?.IsEnabled) ?? false;
            set
            {
                // Only installed extensions can be enabled/disabled
                if (_extension is InstalledEdgeExtensionData)
                {
                    (_extension as InstalledEdgeExtensionData).IsEnabled = value;

                    // The flag is written to the record before the record is passed on, so the
                    // browser side receives the new value; for records that are not installed the
                    // assigned value is dropped.
                    BrowserFactory.Instance.EnableEdgeExtension(_extension as InstalledEdgeExtensionData);
                }
            }
        }

        public bool InToolbar
        {
            get => ((_extension as InstalledEdgeExtensionData)?.IsInToolbar) ?? false;
            set
            {
                // Only installed extensions can be added/removed from toolbar
                if (_extension is InstalledEdgeExtensionData)
                {
                    (_extension as InstalledEdgeExtensionData).IsInToolbar = value;

                    // Same order as in Enabled: the record is updated first and then handed over
                    // whole.
                    BrowserFactory.Instance.MoveEdgeExtensionToToolbar(_extension as InstalledEdgeExtensionData);
                }
            }
        }

        public BitmapImage Icon
        {
            get => _icon;
        }


        public bool HasSettingsPage
        {
            get => _extension.OptionsPage.IsSet();
        }

        public bool CanBeAddedToToolbar
        {
            // Toolbar placement is offered when the extension has a popup page or an action.
            get => _extension.PopupPage.IsSet() || _extension.HasAction;
        }

        public CommandModel InstallCommand
        {
            get => _installCommand;
        }

        public CommandModel RemoveCommand
        {
            get => _removeCommand;
        }

        public CommandModel OpenSettingsCommand
        {
            get => _openSettingsCommand;
        }

        public CommandModel ComputeHashCommand
        {
            get => _computeHashCommand;
        }

        public string InToolbarLabel
        {
            get => _inToolbarLabel;
        }

        public string EnabledLabel
        {
            get => _enabledLabel;
        }

        /// <summary>
        /// Its signature fits the "Refilled2" event handler, and its arguments are unused. All
        /// label loading and description writes run through UI.Thread.RunOrBeginRun.
        /// </summary>
        public void TranslateTexts(object sender, EventArgs eventArgs)
        {
            // NWBC command descriptions could be changed from different threads
            UI.Thread.RunOrBeginRun((TaskState state, object[] args) =>
            {
                _versionLabel = Translation.Get(NwbcTextID.SH_MANAGE_EDGE_EXTENSIONS_VERSION);
                _inToolbarLabel = Translation.Get(NwbcTextID.SH_MANAGE_EDGE_EXTENSIONS_IN_TOOLBAR);
                _enabledLabel = Translation.Get(NwbcTextID.SH_MANAGE_EDGE_EXTENSIONS_ENABLED);

                // The install command doubles as update: when an updatable version exists it is
                // labelled as an update, matching the choice made in
                // InstallExtensionCommand.OnExecute.
                _installLabel = (_extension?.UpdatableExtension != null) ? Translation.Get(NwbcTextID.SH_MANAGE_EDGE_EXTENSIONS_UPDATE) : Translation.Get(NwbcTextID.SH_MANAGE_EDGE_EXTENSIONS_INSTALL);
                _removeLabel = Translation.Get(NwbcTextID.SH_MANAGE_EDGE_EXTENSIONS_REMOVE);
                _settingsLabel = Translation.Get(NwbcTextID.SH_MANAGE_EDGE_EXTENSIONS_SETTINGS);
                _computeHashLabel = Translation.Get(NwbcTextID.SH_MANAGE_EDGE_EXTENSIONS_COMPUTE_HASH);
                // These writes need the command objects, so the constructor must create them
                // before its first call here.
                _installCommand.Description = _installLabel;
                _removeCommand.Description = _removeLabel;
                _openSettingsCommand.Description = _settingsLabel;
                _computeHashCommand.Description = _computeHashLabel;
            });
        }

        public EdgeExtensionViewModel(ManageEdgeExtensionsViewModel parent, EdgeExtensionData extension)
        {
            _parent = parent;
            _extension = extension;

            // The icon is loaded only when a path is set and the file exists; otherwise _icon
            // stays null. The bytes are read fully into memory, so the bitmap decodes from a
            // MemoryStream rather than from the file.
            if (_extension.IconPath.IsSet() && File.Exists(_extension.IconPath))
            {
                MemoryStream stream = new MemoryStream(File.ReadAllBytes(_extension.IconPath));
                _icon = new BitmapImage();

                _icon.BeginInit();
                _icon.StreamSource = stream;
                _icon.EndInit();
            }

            // Commands start with empty descriptions; TranslateTexts fills them in just below.
            _installCommand = new InstallExtensionCommand(this, "");
            _removeCommand = new RemoveExtensionCommand(this, "");
            _openSettingsCommand = new OpenExtensionSettingsPageCommand(this, "");
            _computeHashCommand = new ComputeExtensionHashCommand(this, "");
            // A null source subscribes to the static "Refilled2" event of Translation. The weak
            // subscription lets this view model be collected even though the static event outlives
            // it.
            WeakEventManager<Translation, EventArgs>.AddHandler(null, "Refilled2", TranslateTexts);
            TranslateTexts(null, null);
        }

        public override string ToString()
        {
            return Name + " - " + Description + " - " + Version;
        }

        //
        // Internal
        //

        internal override void DeactivateCommands()
        {
            // Deactivation covers all four commands unconditionally, unlike ActivateCommands.
            _installCommand.Deactivate();

            _removeCommand.Deactivate();

            _openSettingsCommand.Deactivate();

            _computeHashCommand.Deactivate();

        }

        internal override void ActivateCommands()
        {
            // An installed extension gets Remove, plus Settings when it has an options page and
            // Compute Hash when administration is allowed. A non-installed one gets only Install.
            // Remove's enabled state still checks IsEdgeExtensionAdministrationAllowed in its
            // OnQueryEnabled.
            if (Installed)
            {
                _removeCommand.Activate();

                if (HasSettingsPage)
                {
                    _openSettingsCommand.Activate();
                }

                if (BrowserFactory.Instance.IsEdgeExtensionAdministrationAllowed)
                {
                    _computeHashCommand.Activate();
                }
            }
            else
            {
                _installCommand.Activate();
            }
        }

        //
        // Protected
        //

        protected ManageEdgeExtensionsViewModel _parent;
        /// <summary>
        /// The wrapped record; its InstalledEdgeExtensionData subtype is what enables the enable,
        /// toolbar, uninstall, settings and hash paths.
        /// </summary>
        protected EdgeExtensionData _extension;
        protected BitmapImage _icon;
        protected CommandModel _installCommand;
        protected CommandModel _removeCommand;
        protected CommandModel _openSettingsCommand;
        protected CommandModel _computeHashCommand;
        /// <summary>
        /// The label fields below are all filled by TranslateTexts.
        /// </summary>
        protected string _versionLabel;
        protected string _inToolbarLabel;
        protected string _enabledLabel;
        protected string _installLabel;
        protected string _removeLabel;
        protected string _settingsLabel;
        protected string _computeHashLabel;

        protected void Install()
        {
            BrowserFactory.Instance.InstallEdgeExtension(_extension);
            // Notifies the parent so it can rebuild its list after the browser-side install.
            _parent.OnInstalledExtensionsChanged();
        }

        protected void Update()
        {
            // Without an updatable version nothing happens and the parent is not notified.
            if (_extension.UpdatableExtension != null)
            {
                BrowserFactory.Instance.UpdateEdgeExtension(_extension);
                _parent.OnInstalledExtensionsChanged();
            }
        }

        protected void UnInstall()
        {
            if (_extension is InstalledEdgeExtensionData)
            {
                BrowserFactory.Instance.UnInstallEdgeExtension((_extension as InstalledEdgeExtensionData));
            }
            // The parent is notified even when the record was not an installed one and nothing was
            // uninstalled.
            _parent.OnInstalledExtensionsChanged();
        }

        //
        // Private
        //

        abstract private class ExtensionCommand : CommandModel
        {
            /// <summary>
            /// Holds a back-reference so each nested command can reach the view model's protected
            /// members and fields.
            /// </summary>
            public ExtensionCommand(EdgeExtensionViewModel viewModel, string description) : base(description)
            {
                _viewModel = viewModel;
            }

            protected EdgeExtensionViewModel _viewModel;
        }

        private class InstallExtensionCommand : ExtensionCommand
        {
            public InstallExtensionCommand(EdgeExtensionViewModel viewModel, string description) : base(viewModel, description) { }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                // Enabled only while not installed; Handled stops further routing of the query.
                e.CanExecute = !_viewModel.Installed;
                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                // Uses the same UpdatableExtension test as the label in TranslateTexts, so the
                // executed action matches the shown text.
                if (_viewModel._extension.UpdatableExtension != null)
                {
                    _viewModel.Update();
                }
                else
                {
                    _viewModel.Install();
                }
            }
        }

        private class RemoveExtensionCommand : ExtensionCommand
        {
            public RemoveExtensionCommand(EdgeExtensionViewModel viewModel, string description) : base(viewModel, description) { }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                e.CanExecute = _viewModel.Installed && BrowserFactory.Instance.IsEdgeExtensionAdministrationAllowed;
                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                _viewModel.UnInstall();
            }
        }

        private class OpenExtensionSettingsPageCommand : ExtensionCommand
        {
            public OpenExtensionSettingsPageCommand(EdgeExtensionViewModel viewModel, string description) : base(viewModel, description) { }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                // Enabled is false for non-installed records, so this also requires an installed
                // extension.
                e.CanExecute = _viewModel.HasSettingsPage && _viewModel.Enabled;
                e.Handled = true;
            }

            public async override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                // Dispatcher.Invoke with an async lambda returns the lambda's Task, which is
                // awaited here. The popup opens in the last-used shell window, and the
                // null-conditional chain does nothing if any link is missing.
                await App.Current.Dispatcher.Invoke(async () =>
                {
                    if (_viewModel._extension is InstalledEdgeExtensionData v)
                    {
                        ShellWindow shell = ShellWindow.LastUsedShellWindow;
                        shell?.TabbedContainer?.ViewModel?.OpenEdgeExtensionPopup(v, true);
                    }
                });

            }
        }

        private class ComputeExtensionHashCommand : ExtensionCommand
        {
            public ComputeExtensionHashCommand(EdgeExtensionViewModel viewModel, string description) : base(viewModel, description) { }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                e.CanExecute = _viewModel.Installed && BrowserFactory.Instance.IsEdgeExtensionAdministrationAllowed;
                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                if (_viewModel._extension is InstalledEdgeExtensionData v)
                {
                    // The hash is placed on the clipboard, and then an information dialog with a
                    // single OK button is shown.
                    string hash = v.ComputeHash();

                    Clipboard.SetText(hash);

                    string okLabel = Translation.Get(NwbcTextID.SH_OK_BUTTON);
                    string title = Translation.Get(NwbcTextID.SH_MANAGE_EDGE_EXTENSIONS_COMPUTE_HASH_TITLE);
                    string message = Translation.Get(NwbcTextID.SH_MANAGE_EDGE_EXTENSIONS_COMPUTE_HASH_MESSAGE);
                    MessageDialog.Show(new MessageDialog.Form(title, message, MessageDialogCanvas.Icon.Information, okLabel, new String[] { okLabel }));
                }
            }
        }

    }
}
