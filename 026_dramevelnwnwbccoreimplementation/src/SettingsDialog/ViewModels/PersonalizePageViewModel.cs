/*
 * Holds the settings shown on one page of an options dialog, one ConfigurationPropertyDataModel
 * per configuration key, plus localized category captions, all exposed as properties for data
 * binding. The constructor builds the models, registers them with the OptionsDialogViewModel base,
 * hides models that stored configuration or the permitted connection types rule out, creates the
 * OK, Cancel and Apply commands and hooks a handler on the theme model. OK and Apply save through
 * the base's PersistConfiguration, while OK and Cancel close the enclosing CanvasWindow.
 * TranslateTexts re-reads every caption, command label and registered model's texts.
 */
using System.Collections.Generic;
using System.Linq;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules;
using dramevel.nw.nwbc.core.implementation.ui;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using System;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.model;
using System.Windows;
using System.Windows.Controls;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels
{
    internal partial class PersonalizePageViewModel : OptionsDialogViewModel
    {
        /// <summary>
        /// Caption backing fields, named in upper case but mutable: the public caption setters
        /// below replace them and raise change notifications, and both the initializer and the
        /// constructor fill them from Translation.
        /// </summary>
        private string APPEARANCE = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_PERSGLOBAL_APPEARANCE);
        private string ACCESSIBILTY = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_PERSGLOBAL_ACCESSIBILITY);
        private string LOGON = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_PERSGLOBAL_LOGON);
        private string SAPEASYACCESSMENU = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_PERSGLOBAL_SAPEASYACCESSMENU);
        private string OTHER = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_PERSGLOBAL_OTHER);
        private string SELECT_ADMIN_CONFIG_FILE_DESCRIPTION =
            Translation.Get(NwbcTextID.SH_SELECT_ADMIN_CONFIG_FILE_DESCRIPTION);
        private string SELECT_USER_CONFIG_FILE_DESCRIPTION =
            Translation.Get(NwbcTextID.SH_SELECT_USER_CONFIG_FILE_DESCRIPTION);

        /// <summary>
        /// Each model is bound to one CfgEnums key and has no validation rule. The theme uses the
        /// ThemeConfigurationPropertyDataModel subclass because ManipulateBelizeSetting casts the
        /// event sender to that type.
        /// </summary>
        private ConfigurationPropertyDataModel _theme = new ThemeConfigurationPropertyDataModel(CfgEnums.THEME, null);
        private ConfigurationPropertyDataModel _acceptBelize = new ConfigurationPropertyDataModel(CfgEnums.ENABLE_BELIZE_THEME, null, false);
        private ConfigurationPropertyDataModel _zoom = new ConfigurationPropertyDataModel(CfgEnums.ZOOM, null, false);
        private ConfigurationPropertyDataModel _canvasFontSize = new ConfigurationPropertyDataModel(CfgEnums.CANVASFONTSIZE, null, false);
        private ConfigurationPropertyDataModel _windowDecoration = new ConfigurationPropertyDataModel(CfgEnums.WINDOWDECORATION, null, false);
        private ConfigurationPropertyDataModel _entryPage = new ConfigurationPropertyDataModel(CfgEnums.ENTRY_PAGE, null, false);
        /// <summary>
        /// The client language model is the only one built here with true as its third argument.
        /// </summary>
        private ConfigurationPropertyDataModel _clientLanguage = new ConfigurationPropertyDataModel(CfgEnums.LOCALE, null, true);
        private ConfigurationPropertyDataModel _useClientLanguageOnLogonScreen = new ConfigurationPropertyDataModel(CfgEnums.USE_CLIENT_LANGUAGE_ON_LOGON_SCREEN, null, false);
        private ConfigurationPropertyDataModel _accMode = new ConfigurationPropertyDataModel(CfgEnums.ACC_MODE, null, false);
        private ConfigurationPropertyDataModel _animFocus = new ConfigurationPropertyDataModel(CfgEnums.ANIM_FOCUS, null, false);

        private ConfigurationPropertyDataModel _easyAccessFavInFavMenu = new ConfigurationPropertyDataModel(CfgEnums.EASYACCESS_FAVORITESINFAVORITES, null, false);
        private ConfigurationPropertyDataModel _easyAccessFavAsServiceMap = new ConfigurationPropertyDataModel(CfgEnums.EASYACCESS_FAVORITESASSERVICEMAP, null, false);
        private ConfigurationPropertyDataModel _useSapMenuInsteadOfUserMenu = new ConfigurationPropertyDataModel(CfgEnums.USESAPMENUINSTEADOFUSERMENU, null, false);
        private ConfigurationPropertyDataModel _showTechnicalNames = new ConfigurationPropertyDataModel(CfgEnums.SHOWTECHNAMESSERVICEINFO, null, false);
        private ConfigurationPropertyDataModel _startTrWithoutCheck = new ConfigurationPropertyDataModel(CfgEnums.STARTTASKWITHOUTCHECK, null, false);
        private ConfigurationPropertyDataModel _enableSapGuiOkCode = new ConfigurationPropertyDataModel(CfgEnums.ENABLE_SAPGUI_OKCODE, null, false);
        private ConfigurationPropertyDataModel _keepSapGuiTheme = new ConfigurationPropertyDataModel(CfgEnums.KEEPSAPGUITHEME, null, false);
        private ConfigurationPropertyDataModel _openSessionInNewWindow = new ConfigurationPropertyDataModel(CfgEnums.OPEN_SESSION_IN_NEW_WINDOW, null, false);
        private ConfigurationPropertyDataModel _mergeGuiToolbar = new ConfigurationPropertyDataModel(CfgEnums.MERGE_SAP_GUI_TOOLBAR, null, false);
        private ConfigurationPropertyDataModel _showGuiCaption = new ConfigurationPropertyDataModel(CfgEnums.SHOW_GUI_CAPTION, null, false);
        private ConfigurationPropertyDataModel _doNotCloseGuiTabs = new ConfigurationPropertyDataModel(CfgEnums.DONOTCLOSEGUITABS, null, false);
        private ConfigurationPropertyDataModel _enableWindowManager = new ConfigurationPropertyDataModel(CfgEnums.ENABLE_WINDOW_MANAGER, null, false);
        private ConfigurationPropertyDataModel _showTaskbarTabPreviews = new ConfigurationPropertyDataModel(CfgEnums.SHOW_TASKBAR_TAB_PREVIEWS, null, false);
        private ConfigurationPropertyDataModel _autoLogon = new ConfigurationPropertyDataModel(CfgEnums.AUTO_LOGON, null, false);
        private ConfigurationPropertyDataModel _announceDynamicSearchProviders = new ConfigurationPropertyDataModel(CfgEnums.ANNOUNCE_DYNAMIC_SEARCH_PROVIDERS, null, false);

        private ConfigurationPropertyDataModel _showSystemInfo = new ConfigurationPropertyDataModel(CfgEnums.SHOW_SYSTEM_INFO, null, false);
        private ConfigurationPropertyDataModel _showSystemInfoOnTabs = new ConfigurationPropertyDataModel(CfgEnums.SHOW_SYSTEM_INFO_ON_TABS, null, false);
        private ConfigurationPropertyDataModel _showTabsOnSeparateRow = new ConfigurationPropertyDataModel(CfgEnums.SHOW_TABS_ON_SEPARATE_ROW, null, false);
        private ConfigurationPropertyDataModel _enableTabAnimation = new ConfigurationPropertyDataModel(CfgEnums.ENABLE_TAB_ANIMATION, null, false);

        /// <summary>
        /// These two models are built in the constructor rather than here, because the admin path
        /// rule needs this view model and a field initializer cannot use this.
        /// </summary>
        private ConfigurationPropertyDataModel _userConfigFilePath;
        private ConfigurationPropertyDataModel _adminConfigFilePath;

        private ConfigurationPropertyDataModel _openSidepanelWithNewTab = new ConfigurationPropertyDataModel(CfgEnums.OPEN_NEWTASK_WITH_SIDEPANEL, null, false);
        private ConfigurationPropertyDataModel _enableWcQuicklinksOnIndexPage = new ConfigurationPropertyDataModel(CfgEnums.ENABLE_WC_QUICKLINKS_INDEX_PAGE, null, false);

        /// <summary>
        /// The admin config file path as read when the page is built, before any edit. The "as
        /// string" cast gives null when the stored value is not a string.
        /// </summary>
        internal string InitialAdminConfigFilePath { get; set; }

        internal PersonalizePageViewModel()
        {
            APPEARANCE = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_PERSGLOBAL_APPEARANCE);
            ACCESSIBILTY = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_PERSGLOBAL_ACCESSIBILITY);
            LOGON = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_PERSGLOBAL_LOGON);
            SAPEASYACCESSMENU = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_PERSGLOBAL_SAPEASYACCESSMENU);
            OTHER = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_PERSGLOBAL_OTHER);
            SELECT_ADMIN_CONFIG_FILE_DESCRIPTION =
                Translation.Get(NwbcTextID.SH_SELECT_ADMIN_CONFIG_FILE_DESCRIPTION);
            SELECT_USER_CONFIG_FILE_DESCRIPTION =
                Translation.Get(NwbcTextID.SH_SELECT_USER_CONFIG_FILE_DESCRIPTION);

            // AdminConfigFileLocationRule gets the view model, which lets it read other state such
            // as InitialAdminConfigFilePath. UserConfigPathLocationRule needs no context.
            _adminConfigFilePath = new ConfigurationPropertyDataModel(CfgEnums.ADMIN_CONFIG_FILE_PATH, new AdminConfigFileLocationRule(this), false);
            _userConfigFilePath = new ConfigurationPropertyDataModel(CfgEnums.USER_CONFIG_FILE_PATH, new UserConfigPathLocationRule(), false);

            // This must run after _adminConfigFilePath is created and before the user can edit it,
            // so it records the starting value.
            this.InitialAdminConfigFilePath = this._adminConfigFilePath.ValueWrapper.Value as string;

            // Registration hands each model to the base class, which supplies _configModels,
            // IsDirty, IsValid and PersistConfiguration. A model that is never registered is still
            // reachable through its property but is not passed to the base.
            RegisterConfigModel(_theme);
            RegisterConfigModel(_zoom);
            RegisterConfigModel(_canvasFontSize);
            RegisterConfigModel(_windowDecoration);
            RegisterConfigModel(_accMode);
            RegisterConfigModel(_animFocus);
            RegisterConfigModel(_entryPage);
            RegisterConfigModel(_clientLanguage);
            RegisterConfigModel(_useClientLanguageOnLogonScreen);
            RegisterConfigModel(_userConfigFilePath);
            RegisterConfigModel(_adminConfigFilePath);
            RegisterConfigModel(_easyAccessFavInFavMenu);
            RegisterConfigModel(_easyAccessFavAsServiceMap);
            RegisterConfigModel(_useSapMenuInsteadOfUserMenu);
            RegisterConfigModel(_enableSapGuiOkCode);
            RegisterConfigModel(_keepSapGuiTheme);
            RegisterConfigModel(_startTrWithoutCheck);
            RegisterConfigModel(_showTechnicalNames);
            RegisterConfigModel(_enableWindowManager);
            RegisterConfigModel(_showTaskbarTabPreviews);
            RegisterConfigModel(_autoLogon);
            RegisterConfigModel(_announceDynamicSearchProviders);
            RegisterConfigModel(_showSystemInfo);
            RegisterConfigModel(_showSystemInfoOnTabs);

            // The tab row and tab animation models are hidden, not left out, when their enabling
            // configuration flags are false. They are registered either way. Both casts assume the
            // stored values are booleans.
            if (!(Boolean)NwbcConfiguration.Instance.GetSinglePropertyValue(CfgEnums.USE_TABS_ON_SEPARATE_ROW))
            {
                _showTabsOnSeparateRow.ValueWrapper.IsVisible = false;
            }

            if (!(Boolean)NwbcConfiguration.Instance.GetSinglePropertyValue(CfgEnums.TAB_ANIMATION))
            {
                _enableTabAnimation.ValueWrapper.IsVisible = false;
            }

            RegisterConfigModel(_showTabsOnSeparateRow);
            RegisterConfigModel(_enableTabAnimation);
            RegisterConfigModel(_openSessionInNewWindow);
            RegisterConfigModel(_mergeGuiToolbar);
            RegisterConfigModel(_showGuiCaption);
            RegisterConfigModel(_doNotCloseGuiTabs);
            RegisterConfigModel(_openSidepanelWithNewTab);
            RegisterConfigModel(_enableWcQuicklinksOnIndexPage);
            RegisterConfigModel(_acceptBelize);

            // The commands are created after all models are registered, and their labels come from
            // Translation. TranslateTexts later updates the same command instances through
            // Description.
            _okCommand = new OkCommand(this, Translation.Get(NwbcTextID.SH_OK_BUTTON));
            _cancelCommand = new CancelCommand(this, Translation.Get(NwbcTextID.SH_CANCEL_BUTTON));
            _applyCommand = new ApplyCommand(this, Translation.Get(NwbcTextID.SH_APPLY_BUTTON));

            // ManipulateBelizeSetting only subscribes a handler, so it has no effect until the
            // theme model raises a change.
            ManipulateBelizeSetting();

            VerifyConfigFileIsAccessible();

            // This runs last and reads PermittedConnectionTypes, which fills its cache on first
            // use.
            SetVisibilityForPermittedType();
        }

        /// <summary>
        /// Hides models whose features depend on connection types that are not permitted. For
        /// example, with only SAPGUI permitted, the six EASYACCESS models and the web client
        /// quicklinks model are hidden, but DoNotCloseGuiTabs stays visible. With only ADT
        /// permitted, WEBCLIENT is added implicitly, so the quicklinks model stays visible.
        /// </summary>
        private void SetVisibilityForPermittedType()
        {

            if (!PermittedConnectionTypes.Contains(LandscapeServiceType.EASYACCESS))
            {
                this.EasyAccessFavAsServiceMap.ValueWrapper.IsVisible = false;
                this.EasyAccessFavInFavMenu.ValueWrapper.IsVisible = false;
                this.UseSapMenuInsteadOfUserMenu.ValueWrapper.IsVisible = false;
                this.StartTrWithoutCheck.ValueWrapper.IsVisible = false;
                this.ShowTechnicalNames.ValueWrapper.IsVisible = false;
                this.OpenSidepanelWithNewTab.ValueWrapper.IsVisible = false;
            }

            if (!PermittedConnectionTypes.Contains(LandscapeServiceType.WEBCLIENT))
            {
                this.EnableWcQuicklinksOnIndexPage.ValueWrapper.IsVisible = false;
            }

            // DoNotCloseGuiTabs is hidden only when neither EASYACCESS nor SAPGUI is permitted. If
            // either one is present, it stays visible.
            if (!PermittedConnectionTypes.Contains(LandscapeServiceType.EASYACCESS) &&
                !PermittedConnectionTypes.Contains(LandscapeServiceType.SAPGUI))
            {
                this.DoNotCloseGuiTabs.ValueWrapper.IsVisible = false;
            }
        }

        /// <summary>
        /// Refreshes every localized string after a language switch. The captions are set through
        /// their properties rather than their fields so that each one raises PropertyChanged and
        /// bound labels update.
        /// </summary>
        internal override void TranslateTexts()
        {
            base.TranslateTexts();

            Appearance = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_PERSGLOBAL_APPEARANCE);
            Accessibilty = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_PERSGLOBAL_ACCESSIBILITY);
            Logon = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_PERSGLOBAL_LOGON);
            Sapeasyaccessmenu = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_PERSGLOBAL_SAPEASYACCESSMENU);
            Other = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_PERSGLOBAL_OTHER);
            SelectAdminConfigFileDescription =
                Translation.Get(NwbcTextID.SH_SELECT_ADMIN_CONFIG_FILE_DESCRIPTION);
            SelectUserConfigFileDescription =
                Translation.Get(NwbcTextID.SH_SELECT_USER_CONFIG_FILE_DESCRIPTION);

            _okCommand.Description = Translation.Get(NwbcTextID.SH_OK_BUTTON);
            _cancelCommand.Description = Translation.Get(NwbcTextID.SH_CANCEL_BUTTON);
            _applyCommand.Description = Translation.Get(NwbcTextID.SH_APPLY_BUTTON);

            // Only models registered in the constructor, and so present in _configModels, get
            // their own texts re-translated.
            foreach (ConfigurationPropertyDataModel model in this._configModels)
            {
                model.TranslateTexts();
            }
        }

        /// <summary>
        /// The model properties read and replace the backing field without raising PropertyChanged.
        /// Replacing a model after construction does not re-register it with the base class or
        /// update bindings.
        /// </summary>
        public ConfigurationPropertyDataModel AcceptBelize
        {
            get { return _acceptBelize; }
            set { _acceptBelize = value; }
        }

        public ConfigurationPropertyDataModel Theme
        {
            get { return _theme; }
            set { _theme = value; }
        }

        public ConfigurationPropertyDataModel AccMode
        {
            get { return _accMode; }
            set { _accMode = value; }
        }

        public ConfigurationPropertyDataModel Zoom
        {
            get { return _zoom; }
            set { _zoom = value; }
        }

        public ConfigurationPropertyDataModel CanvasFontSize
        {
            get { return _canvasFontSize; }
            set { _canvasFontSize = value; }
        }

        public ConfigurationPropertyDataModel WindowDecoration
        {
            get { return _windowDecoration; }
            set { _windowDecoration = value; }
        }

        public ConfigurationPropertyDataModel AnimFocus
        {
            get { return _animFocus; }
            set { _animFocus = value; }
        }

        public ConfigurationPropertyDataModel EntryPage
        {
            get { return _entryPage; }
            set { _entryPage = value; }
        }

        public ConfigurationPropertyDataModel ClientLanguage
        {
            get { return _clientLanguage; }
            set { _clientLanguage = value; }
        }

        public ConfigurationPropertyDataModel UseClientLanguageOnLogonScreen
        {
            get { return _useClientLanguageOnLogonScreen; }
            set { _useClientLanguageOnLogonScreen = value; }
        }

        public ConfigurationPropertyDataModel UserConfigFilePath
        {
            get { return _userConfigFilePath; }
            set { _userConfigFilePath = value; }
        }

        public ConfigurationPropertyDataModel AdminConfigFilePath
        {
            get { return _adminConfigFilePath; }
            set { _adminConfigFilePath = value; }
        }

        public ConfigurationPropertyDataModel UseSapMenuInsteadOfUserMenu
        {
            get { return _useSapMenuInsteadOfUserMenu; }
            set { _useSapMenuInsteadOfUserMenu = value; }
        }

        public ConfigurationPropertyDataModel ShowTechnicalNames
        {
            get { return _showTechnicalNames; }
            set { _showTechnicalNames = value; }
        }

        public ConfigurationPropertyDataModel StartTrWithoutCheck
        {
            get { return _startTrWithoutCheck; }
            set { _startTrWithoutCheck = value; }
        }

        public ConfigurationPropertyDataModel EnableSapGuiOkCode
        {
            get { return _enableSapGuiOkCode; }
            set { _enableSapGuiOkCode = value; }
        }

        public ConfigurationPropertyDataModel KeepSapGuiTheme
        {
            get { return _keepSapGuiTheme; }
            set { _keepSapGuiTheme = value; }
        }

        public ConfigurationPropertyDataModel EnableWindowManager
        {
            get { return _enableWindowManager; }
            set { _enableWindowManager = value; }
        }

        public ConfigurationPropertyDataModel ShowTaskbarTabPreviews
        {
            get { return _showTaskbarTabPreviews; }
            set { _showTaskbarTabPreviews = value; }
        }

        public ConfigurationPropertyDataModel EasyAccessFavAsServiceMap
        {
            get { return _easyAccessFavAsServiceMap; }
            set { _easyAccessFavAsServiceMap = value; }
        }

        public ConfigurationPropertyDataModel EasyAccessFavInFavMenu
        {
            get { return _easyAccessFavInFavMenu; }
            set { _easyAccessFavInFavMenu = value; }
        }

        public ConfigurationPropertyDataModel AutoLogon
        {
            get { return _autoLogon; }
            set { _autoLogon = value; }
        }

        public ConfigurationPropertyDataModel AnnounceDynamicSearchProviders
        {
            get { return _announceDynamicSearchProviders; }
            set { _announceDynamicSearchProviders = value; }
        }

        public ConfigurationPropertyDataModel ShowSystemInfo
        {
            get { return _showSystemInfo; }
            set { _showSystemInfo = value; }
        }

        public ConfigurationPropertyDataModel ShowSystemInfoOnTabs
        {
            get { return _showSystemInfoOnTabs; }
            set { _showSystemInfoOnTabs = value; }
        }

        public ConfigurationPropertyDataModel ShowTabsOnSeparateRow
        {
            get { return _showTabsOnSeparateRow; }
            set { _showTabsOnSeparateRow = value; }
        }

        public ConfigurationPropertyDataModel EnableTabAnimation
        {
            get { return _enableTabAnimation; }
            set { _enableTabAnimation = value; }
        }

        public ConfigurationPropertyDataModel OpenSessionInNewWindow
        {
            get { return _openSessionInNewWindow; }
            set { _openSessionInNewWindow = value; }
        }

        public ConfigurationPropertyDataModel MergeGuiToolbar
        {
            get { return _mergeGuiToolbar; }
            set { _mergeGuiToolbar = value; }
        }

        public ConfigurationPropertyDataModel ShowGuiCaption
        {
            get { return _showGuiCaption; }
            set { _showGuiCaption = value; }
        }

        public ConfigurationPropertyDataModel DoNotCloseGuiTabs
        {
            get { return _doNotCloseGuiTabs; }
            set { _doNotCloseGuiTabs = value; }
        }

        public ConfigurationPropertyDataModel OpenSidepanelWithNewTab
        {
            get { return _openSidepanelWithNewTab; }
            set { _openSidepanelWithNewTab = value; }
        }

        public ConfigurationPropertyDataModel EnableWcQuicklinksOnIndexPage
        {
            get { return _enableWcQuicklinksOnIndexPage; }
            set { _enableWcQuicklinksOnIndexPage = value; }
        }

        /// <summary>
        /// In each caption property, the name passed to SendPropertyChanged must match the property
        /// name exactly, spelling included, or bindings will not refresh.
        /// </summary>
        public string Appearance
        {
            get { return APPEARANCE; }
            set
            {
                APPEARANCE = value;
                SendPropertyChanged("Appearance");
            }
        }

        public string Accessibilty
        {
            get { return ACCESSIBILTY; }
            set
            {
                ACCESSIBILTY = value;
                SendPropertyChanged("Accessibilty");
            }
        }

        public string Logon
        {
            get { return LOGON; }
            set
            {
                LOGON = value;
                SendPropertyChanged("Logon");
            }
        }

        public string Sapeasyaccessmenu
        {
            get { return SAPEASYACCESSMENU; }
            set
            {
                SAPEASYACCESSMENU = value;
                SendPropertyChanged("Sapeasyaccessmenu");
            }
        }

        public string Other
        {
            get { return OTHER; }
            set
            {
                OTHER = value;
                SendPropertyChanged("Other");
            }
        }

        public string SelectAdminConfigFileDescription
        {
            get { return SELECT_ADMIN_CONFIG_FILE_DESCRIPTION; }
            set
            {
                SELECT_ADMIN_CONFIG_FILE_DESCRIPTION = value;
                SendPropertyChanged("SelectAdminConfigFileDescription");
            }
        }

        public string SelectUserConfigFileDescription
        {
            get { return SELECT_USER_CONFIG_FILE_DESCRIPTION; }
            set
            {
                SELECT_USER_CONFIG_FILE_DESCRIPTION = value;
                SendPropertyChanged("SelectUserConfigFileDescription");
            }
        }

        /// <summary>
        /// Handles the OK button: it saves pending edits if there are any and closes the dialog
        /// window.
        /// </summary>
        private class OkCommand : CommandModel
        {
            private PersonalizePageViewModel _viewModel;

            public OkCommand(PersonalizePageViewModel viewModel, string description) : base(description)
            {
                _viewModel = viewModel;
            }

            /// <summary>
            /// OK can always be executed, even when nothing has changed. Setting Handled stops the
            /// query from reaching other handlers.
            /// </summary>
            public override void OnQueryEnabled(System.Object sender, System.Windows.Input.CanExecuteRoutedEventArgs e)
            {
                e.CanExecute = true;
                e.Handled = true;
            }

            public override void OnExecute(System.Object sender, System.Windows.Input.ExecutedRoutedEventArgs e)
            {
                // With no pending edits, execution skips straight to closing the window.
                if (_viewModel.IsDirty)
                {
                    if (!_viewModel.IsValid)
                    {
                        // The warning offers Ok and Cancel and returns the caption of the chosen
                        // button. Choosing Cancel leaves the dialog open with edits intact, and
                        // choosing Ok saves the invalid input anyway.
                        string lastResult = _viewModel.ShowWarning(NwbcTextID.SH_INPUT_INVALID_TITLE, _viewModel.Cancel, _viewModel.Ok, _viewModel.Cancel);
                        if (lastResult.Equals(_viewModel.Cancel))
                        {
                            return;
                        }
                    }

                    // The save is handed to UI.Thread.BeginRun with a value of 10 and a label,
                    // rather than called inline as ApplyCommand does. Closing the window below
                    // does not wait on that call here.
                    UI.Thread.BeginRun(
                        delegate(TaskState taskState, object[] taskArguments) { _viewModel.PersistConfiguration(); },
                       10, "Delay set Focus on selected Item");

                }

                // The window is found by walking up from the command sender. A sender that is not
                // a FrameworkElement yields null, and then nothing is closed.
                CanvasWindow canvasWindow = sender as FrameworkElement != null
                    ? UiUtil.VisualAncestor<CanvasWindow>((FrameworkElement)sender) : null;

                if (canvasWindow != null && !canvasWindow.IsClosed)
                {
                    canvasWindow.JustClose(true);
                }
            }
        }

        /// <summary>
        /// Handles the Apply button: it saves edits and keeps the dialog open.
        /// </summary>
        private class ApplyCommand : CommandModel
        {
            private PersonalizePageViewModel _viewModel;

            public ApplyCommand(PersonalizePageViewModel viewModel, string description) : base(description)
            {
                _viewModel = viewModel;
            }

            /// <summary>
            /// Apply is enabled only while the page has unsaved edits, so it turns grey again once
            /// a save clears the dirty state.
            /// </summary>
            public override void OnQueryEnabled(System.Object sender, System.Windows.Input.CanExecuteRoutedEventArgs e)
            {
                if (_viewModel.IsDirty)
                {
                    e.CanExecute = true;
                }
                else
                {
                    e.CanExecute = false;
                }

                e.Handled = true;
            }

            public override void OnExecute(System.Object sender, System.Windows.Input.ExecutedRoutedEventArgs e)
            {
                // Invalid input only produces a warning with a single OK button. The result is
                // ignored, and PersistConfiguration runs next whether the input is valid or not.
                if (!_viewModel.IsValid)
                {
                    string okTranslation = Translation.Get(NwbcTextID.SH_OK_BUTTON);
                    _viewModel.ShowWarning(NwbcTextID.SH_INPUT_INVALID_TITLE, okTranslation, okTranslation);
                }

                _viewModel.PersistConfiguration();
            }
        }

        /// <summary>
        /// Handles the Cancel button: it closes the enclosing window without persisting. Edits are
        /// not reverted here.
        /// </summary>
        private class CancelCommand : CommandModel
        {
            private PersonalizePageViewModel _viewModel;

            public CancelCommand(PersonalizePageViewModel viewModel, string description) : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(System.Object sender, System.Windows.Input.CanExecuteRoutedEventArgs e)
            {
                e.CanExecute = true;
                e.Handled = true;
            }

            public override void OnExecute(System.Object sender, System.Windows.Input.ExecutedRoutedEventArgs e)
            {
                CanvasWindow canvasWindow = sender as FrameworkElement != null
                    ? UiUtil.VisualAncestor<CanvasWindow>((FrameworkElement)sender) : null;

                if (canvasWindow != null && !canvasWindow.IsClosed)
                {
                    canvasWindow.JustClose(true);
                }
            }
        }

        /// <summary>
        /// Subscribes to the theme model so that picking a theme updates ENABLE_BELIZE_THEME in
        /// stored configuration and saves it immediately. This happens outside the OK and Apply
        /// path, so Cancel does not undo it.
        /// </summary>
        private void ManipulateBelizeSetting()
        {
            Theme.PropertyChanged += (o, args) =>
            {
                // Only changes to ValueWrapper react; other property notifications from the model
                // are ignored.
                if (args.PropertyName.Equals("ValueWrapper"))
                {
                    // The flag is true only when the selected theme value equals that exact
                    // string. Any other theme writes false.
                    bool onButtonPressed = ((ThemeConfigurationPropertyDataModel)o).ValueWrapper.Value.Equals("SAP Belize");

                    // This reads the stored KEEPSAPGUITHEME value, not the unsaved state of the
                    // KeepSapGuiTheme model on this page. When that stored value is true,
                    // selecting a theme leaves ENABLE_BELIZE_THEME untouched.
                    bool keepSapGuiTheme = (bool)NwbcConfiguration.Instance.GetSinglePropertyValue(CfgEnums.KEEPSAPGUITHEME);
                    if (!keepSapGuiTheme)
                    {
                        NwbcConfiguration.Instance.SetSinglePropertyValue(CfgEnums.ENABLE_BELIZE_THEME, onButtonPressed, true);
                        NwbcConfiguration.Instance.Save();
                    }
                }
            };
        }

        /// <summary>
        /// The connection types the dialog treats as allowed, read from configuration once per view
        /// model and cached. Configuration changes after the first read are not picked up.
        /// </summary>
        public List<LandscapeServiceType> PermittedConnectionTypes
        {
            get
            {
                if (_permittedConnectionTypes == null)
                {
                    // If the property is not a LandscapeServiceType array, the cast throws. Without
                    // an admin setting it holds every type (its default).
                    LandscapeServiceType[] serviceConnections =
                        (LandscapeServiceType[]) NwbcConfig.INSTANCE.GetSinglePropertyValue(
                            CfgEnums.PERMITTED_CONNECTION_TYPES);
                    _permittedConnectionTypes = new List<LandscapeServiceType>(serviceConnections);
                    // ADT implies WEBCLIENT. For example, [ADT] becomes [ADT, WEBCLIENT], while
                    // [ADT, WEBCLIENT] stays unchanged, so no duplicate is added.
                    if (_permittedConnectionTypes.Contains(LandscapeServiceType.ADT) &&
                        !_permittedConnectionTypes.Contains(LandscapeServiceType.WEBCLIENT))
                    {
                        _permittedConnectionTypes.Add(LandscapeServiceType.WEBCLIENT);
                    }
                }

                return _permittedConnectionTypes;
            }
        }

        /// <summary>
        /// Reads configuration on every access. Both the READONLY and the VISIBLE modes count as
        /// visible, and only HIDDEN hides the field.
        /// </summary>
        public bool IsAdminConfigFilePathVisible
        {
            get
            {
                NwbcDialogFieldsVisibilityMode isVisible =
                    (NwbcDialogFieldsVisibilityMode)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.ADMIN_CONFIG_FILE_VISIBILITY);

                return isVisible != NwbcDialogFieldsVisibilityMode.HIDDEN;
            }
        }

        /// <summary>
        /// The field is read-only when either configuration sets READONLY or the admin path model
        /// itself reports IsReadOnly. It is editable only when neither does.
        /// </summary>
        public bool IsAdminConfigFilePathReadOnly
        {
            get
            {
                NwbcDialogFieldsVisibilityMode isReadOnly =
                    (NwbcDialogFieldsVisibilityMode)NwbcConfig.INSTANCE.GetSinglePropertyValue(
                        CfgEnums.ADMIN_CONFIG_FILE_VISIBILITY);

                return isReadOnly == NwbcDialogFieldsVisibilityMode.READONLY || AdminConfigFilePath.IsReadOnly;
            }
        }

        /// <summary>
        /// Uses the same rule as the admin path, but applied to USER_CONFIG_FILE_VISIBILITY and the
        /// user path model.
        /// </summary>
        public bool IsUserConfigFilePathReadOnly
        {
            get
            {
                NwbcDialogFieldsVisibilityMode isReadOnly =
                    (NwbcDialogFieldsVisibilityMode)NwbcConfig.INSTANCE.GetSinglePropertyValue(
                        CfgEnums.USER_CONFIG_FILE_VISIBILITY);

                return isReadOnly == NwbcDialogFieldsVisibilityMode.READONLY || UserConfigFilePath.IsReadOnly;
            }
        }

        public bool IsUserConfigFilePathVisible
        {
            get
            {
                NwbcDialogFieldsVisibilityMode isVisible =
                    (NwbcDialogFieldsVisibilityMode)NwbcConfig.INSTANCE.GetSinglePropertyValue(
                        CfgEnums.USER_CONFIG_FILE_VISIBILITY);

                return isVisible != NwbcDialogFieldsVisibilityMode.HIDDEN;
            }
        }

        /// <summary>
        /// Cache for PermittedConnectionTypes. It stays null until the getter first runs, which is
        /// during SetVisibilityForPermittedType in the constructor.
        /// </summary>
        private List<LandscapeServiceType> _permittedConnectionTypes;

        /// <summary>
        /// The base class calls these to turn all three commands on and off together, presumably as
        /// the page is shown and hidden. A command that is not activated does not respond.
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
    }
}
