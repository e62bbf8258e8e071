/*
 * Backs a test page that inspects the launchpad session in the current shell tab and runs API
 * probes against it. On construction, and on each tab switch, DoRefresh queues InitUI on the UI
 * thread with a delay. InitUI finds the tab's FioriEpcmApi and picks a startup path for either a
 * Workzone site or a launchpad. It then fills the function combo box, loads the application list
 * asynchronously and runs four probe scripts. Scripts run in the tab's canvas, or as awaited
 * FioriEpcmApi calls when prefixed "function:", and every result is appended to ConsoleOutput. The
 * command classes forward to view model methods and are enabled only between ActivateCommands and
 * DeactivateCommands.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.fioriruntime.session;
using dramevel.nw.nwbc.fioriruntime.windowexternal;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.runtime;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using Canvas = dramevel.nw.nwbc.core.implementation.canvas.Canvas;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
{
    #region FioriApiTestViewModel

    /// <summary>
    /// The tabbed browsing viewmodel for the Fiori API Testpage
    /// </summary>
    public class FioriApiTestViewModel : CanvasViewModel
    {
        #region Constants

        /// <summary>
        /// Fiori Client LaunchpPad StartUp Path
        /// </summary>
        private const string FLP_STARTUP_PATH = "/sap/bc/ui2/start_up";

        /// <summary>
        /// Workzone LaunchPage REST Service Path
        /// </summary>
        private const string WORKZONE_STARTUP_PATH = "/cp.portal/portal/rest/v1/site?siteId=";

        /// <summary>
        /// Identifier of Workzone URL
        /// </summary>
        private const string WORKZONE_URL_IDENT = "siteId";
        #endregion Constants

        #region Variables

        /// <summary>
        /// The result label value.
        /// </summary>
        private string                _flpApiResultValue;

        /// <summary>
        /// The Fiori Testpage label value.
        /// </summary>
        private string                _flpTestPage;

        /// <summary>
        /// The Fiori Testpage description value.
        /// </summary>
        private string                _flpTestpageDescription;

        /// <summary>
        /// The Fiori API script text.
        /// </summary>
        private string                _flpApiScriptText;
        /// <summary>
        /// Backing stores for ResultLabel and ExecLabel; InitViewModel assigns only the execute
        /// label.
        /// </summary>
        private string                _resultLabel;
        private string                _executeLabel;
        /// <summary>
        /// Set at the end of InitUI from the detected page kind. DoUserDataRequest reads it to skip
        /// Workzone pages. InitCatalogueList reads it only after its awaited HTTP request returns,
        /// to choose which JSON parser to apply.
        /// </summary>
        private bool                  _isWorkzone;
        /// <summary>
        /// Backing store of EnableApplicationsRequest; true for both Workzone and launchpad pages.
        /// </summary>
        private bool                  _enableAppRequest;
        /// <summary>
        /// Backing store of EnableUserRequest; true only when a launchpad start path was built.
        /// </summary>
        private bool                  _enableUserRequest;

        /// <summary>
        /// The execute script command.
        /// </summary>
        private ExecuteScriptCommand  _execScriptCommand;

        /// <summary>
        /// The clear script command.
        /// </summary>
        private ClearScriptCommand    _clearScriptCommand;

        /// <summary>
        /// The apply parameter command.
        /// </summary>
        private ApplyParamCommand     _applyParamCommand;

        /// <summary>
        /// The user data request command.
        /// </summary>
        private UserDataRequestCommand _userDataCommand;

        /// <summary>
        /// The applications request command.
        /// </summary>
        private ApplicationsRequestCommand _applicationsCommand;

        /// <summary>
        /// The refresh command.
        /// </summary>
        private RefreshCommand        _refreshCommand;

        /// <summary>
        /// The tabbed view model whose tab changes are observed.
        /// </summary>
        private TabbedViewModel       _tabbedViewModel;
        /// <summary>
        /// Current combo box entry; its Content is an ApiFunctionItem whose script is copied into
        /// ScriptText on selection.
        /// </summary>
        private ComboBoxItem          _activeApiFunctionItem;
        /// <summary>
        /// Current list entry; its Content is an ApplicationItem whose fields fill
        /// ApplicationDetails and ParameterText.
        /// </summary>
        private ListBoxItem           _selectedApplicationItem;
        /// <summary>
        /// Combo entries rebuilt by InitApiFunctionComboBox; the collection instance is kept and
        /// mutated, not replaced.
        /// </summary>
        private ObservableCollection<ComboBoxItem>    _apiFunctions      = new ObservableCollection<ComboBoxItem>();
        /// <summary>
        /// One ListBoxItem per application parsed from the startup response; cleared at the start
        /// of each load.
        /// </summary>
        private ObservableCollection<ListBoxItem>     _applicationsList  = new ObservableCollection<ListBoxItem>();
        /// <summary>
        /// Name/value rows describing the selected application, rebuilt on every selection change.
        /// </summary>
        private ObservableCollection<KeyValuePair<string, string>> _applicationDetails = new ObservableCollection<KeyValuePair<string, string>>();
        /// <summary>
        /// Intent hash such as "#Object-action", read through the field by UpdateScript when
        /// building the intent script.
        /// </summary>
        private string                _parameterText;
        /// <summary>
        /// Path appended to the tab's scheme, host and port for the application requests;
        /// user-editable in the view.
        /// </summary>
        private string                _startUpPathText;
        /// <summary>
        /// Script that ExecuteScript runs; an empty value makes ExecuteScript do nothing.
        /// </summary>
        private string                _scriptText;
        /// <summary>
        /// Accumulated log text; writers append with "\r\n" line ends, and InitUI resets it to
        /// empty.
        /// </summary>
        private string                _consoleOutput;

        #endregion

        #region Commands

        /// <summary>
        /// Gets the execute script command.
        /// </summary>
        public ExecuteScriptCommand ExecuteScriptCommand
        {
            get { return _execScriptCommand; }
        }

        /// <summary>
        /// Gets the clear script command.
        /// </summary>
        public ClearScriptCommand ClearScriptCommand
        {
            get { return _clearScriptCommand; }
        }

        /// <summary>
        /// Gets the apply parameter command.
        /// </summary>
        public ApplyParamCommand ApplyParamCommand
        {
            get { return _applyParamCommand; }
        }

        /// <summary>
        /// Gets the user data request command.
        /// </summary>
        public UserDataRequestCommand UserDataCommand
        {
            get { return _userDataCommand; }
        }

        /// <summary>
        /// Gets the applications request command.
        /// </summary>
        public ApplicationsRequestCommand ApplicationsCommand
        {
            get { return _applicationsCommand; }
        }

        /// <summary>
        /// Gets the refresh command.
        /// </summary>
        public RefreshCommand RefreshCommand
        {
            get { return _refreshCommand; }
        }

        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="FioriApiTestViewModel"/> class.
        /// </summary>
        public FioriApiTestViewModel()
        {
            // Labels, commands and the tab-change subscription must exist before results can
            // arrive, so initialization runs first.
            InitViewModel();

            // Scripts executed in the canvas report back asynchronously through this event; each
            // returned value becomes a console line.
            RuntimeServices.FioriTestPage.TestPageResultReturned += OnTestPageResultReturned;
        }

        #region UI methods

        /// <summary>
        /// Inits the view model.
        /// </summary>
        private void InitViewModel()
        {
            // Fixed UI texts; FlpApiResultValue is assigned the same text twice.
            ExecLabel           = "Execute";
            FlpApiResultValue   = "No result returned.";
            FlpTestPage         = "FLP API Testpage";
            FlpApiResultValue   = "No result returned.";
            FlpTestpageDescription = "This page is used to test the FLP API functionality.";
            // Seeds the startup path; InitUI's Workzone branch falls back to this text when it
            // already contains a siteId.
            StartUpPathText     = FLP_STARTUP_PATH;

            // Each command keeps a reference to this view model and calls back into it on execute.
            _execScriptCommand   = new ExecuteScriptCommand(this);
            _clearScriptCommand  = new ClearScriptCommand(this);
            _applyParamCommand   = new ApplyParamCommand(this);
            _userDataCommand     = new UserDataRequestCommand(this);
            _applicationsCommand = new ApplicationsRequestCommand(this);
            _refreshCommand      = new RefreshCommand(this);
            // Only a tabbed container with a tab collection can be observed. The view model is
            // stored so ActivateCommands and DeactivateCommands can re-subscribe and unsubscribe
            // the same handler.
            if(ShellWindow.LastUsedShellWindow?.TabbedContainer?.ViewModel is TabbedViewModel tabbedViewModel
                && tabbedViewModel.Tabs != null)
            {
                _tabbedViewModel = tabbedViewModel;
                tabbedViewModel.Tabs.CurrentTabChanged += OnCurrentTabChanged;

            }
            // The first population is deferred the same way as every later refresh.
            DoRefresh();
        }

        /// <summary>
        /// Any change of the selected tab rebuilds the page for the newly current tab.
        /// </summary>
        private void OnCurrentTabChanged(object sender, EventArgs e)
        {
            DoRefresh();
        }

        /// <summary>
        /// Inits the script.
        /// </summary>
        private void InitUI()
        {
            // Each refresh starts from empty script, parameter and console text, so old results
            // are not carried over.
            ScriptText          = "";
            ParameterText       = "";
            ConsoleOutput       = "";

            string  fioriUrl    = "";
            string  startUpPath = "";
            bool    flpStartPath = false;
            bool    workzone    = false;
            // May be null; it is checked only where the launchpad branch appends the client
            // number.
            Connection  connection = RuntimeServices.Connections.ActiveConnection;

            var tabModel      = GetCurrentTab();
            // Returns null unless the tab holds a launchpad session with an EPCM object; the else
            // branch then clears all lists.
            var fioriEpcmApi  = GetFioriEpcmFromTab(tabModel);
            if (fioriEpcmApi != null) 
            {
                fioriUrl = tabModel.Url;
                // A page counts as Workzone if the static flag says so or the tab URL contains
                // "siteId" in any letter case.
                if (FioriEpcmApi.IsWorkZone || fioriUrl.Contains(WORKZONE_URL_IDENT, StringComparison.InvariantCultureIgnoreCase))
                {
                    workzone    = true;
                    ConsoleOutput += "Workzone detected\r\n";
                    // Example: a tab URL ending in "?siteId=abc" gives siteId "abc", so
                    // startUpPath becomes "/cp.portal/portal/rest/v1/site?siteId=abc".
                    string siteId = BaseUrlUtil.GetUrlParameterValue(fioriUrl, WORKZONE_URL_IDENT);
                    if (siteId.IsSet())
                    {
                        startUpPath    = $"{WORKZONE_STARTUP_PATH}{siteId}";
                    }
                    else if (StartUpPathText.Contains(WORKZONE_URL_IDENT))
                    {
                        startUpPath    = StartUpPathText;
                    }
                    else
                    {
                        // Leaves the path ending in "siteId=" with no value and writes manual
                        // instructions to the console.
                        startUpPath    = WORKZONE_STARTUP_PATH;
                        ConsoleOutput += "No siteId value found. Not possible to get applications\r\n";
                        ConsoleOutput += "Please open DEV Tools (F12) in the main canvas, go to network tab, press F5 (Reload) and search for the request 'site?siteId='.\r\n";
                        ConsoleOutput += "Copy the siteId value and paste it behind 'siteId=' in the first textbox Startup path. Then press refresh button and try again.\r\n\r\n";
                    }
                }
                else
                {
                    // Launchpad startup query requesting all semantic objects and actions with
                    // system aliases as objects.
                    startUpPath    = "/sap/bc/ui2/start_up?so=%2A&action=%2A&systemAliasesFormat=object&shellType=NWBC";
                    // The client number is appended only when a connection exists and its client
                    // is set. Example: client "100" adds "&sap-client=100" to the end.
                    if(connection != null && connection.Client.IsSet())
                        startUpPath    = startUpPath + "&sap-client=" + connection.Client;

                    // Marks the launchpad case, which enables both the user data and the
                    // applications requests below.
                    flpStartPath   = true;
                    ConsoleOutput += "Fiori Launchpad detected\r\n";
                }

                // Writes the chosen path back so the user sees it and DoApplicationsJsonRequest
                // uses it.
                StartUpPathText = startUpPath;

                // Selecting the first combo entry (Intent) sets ScriptText to its empty script.
                // ExecuteApiScripts afterwards overwrites ScriptText and then clears it again.
                InitApiFunctionComboBox();
                // Async void call; InitUI continues without waiting, and errors are logged to the
                // console inside the method.
                InitCatalogueList(fioriUrl, startUpPath);
                // Runs the version, user, language and theme probes right away, so the console
                // shows the session's basic state after each refresh.
                ExecuteApiScripts();
            }
            else
            {
                // No launchpad session: all lists and selections are emptied so nothing from the
                // previous tab remains.
                ApplicationsList.Clear();
                ApplicationDetails.Clear();
                SelectedApplicationItem = null;
                ApiFunctions.Clear();
                ActiveApiFunctionItem = null;
                ConsoleOutput   += "No Fiori session found\r\n";
            }

            // The flags are set after both branches, so a non-launchpad tab disables both request
            // buttons.
            _isWorkzone            = workzone;
            EnableApplicationsRequest = (flpStartPath || workzone);
            EnableUserRequest        =  flpStartPath;
        }

        /// <summary>
        /// Executes the api scripts.
        /// </summary>
        private void ExecuteApiScripts()
        {
            // ExecuteScript works on whatever ScriptText holds, so each probe script is placed
            // there right before its call. The last line leaves the editor empty.
            ScriptText  = RuntimeServices.FioriTestPage.TestPageGetVersion;
            ExecuteScript();
            ScriptText  = RuntimeServices.FioriTestPage.TestPageGetUserId;
            ExecuteScript();
            ScriptText  = RuntimeServices.FioriTestPage.TestPageGetLanguage;
            ExecuteScript();
            ScriptText  = RuntimeServices.FioriTestPage.TestPageGetTheme;
            ExecuteScript();
            ScriptText  = "";
        }

        /// <summary>
        /// Handler for event on Testpage result returned.
        /// </summary>
        /// <param name="obj">The object.</param>
        private void OnTestPageResultReturned(object obj)
        {
            // A null result yields just "> ", because string concatenation treats null as empty.
            string providerResult        = "> " + obj;
            ConsoleOutput             = ConsoleOutput + providerResult + "\r\n";
        }
        #endregion UI methods

        #region Load Data methods

        /// <summary>
        /// Initializes the API function combo box.
        /// </summary>
        private void InitApiFunctionComboBox()
        {
            // Rebuilds eight entries in a fixed order. Intent has an empty script because
            // UpdateScript builds it from ParameterText.
            ApiFunctions.Clear();
            ApiFunctions.Add(new ComboBoxItem { Content = new ApiFunctionItem("Intent", "Resolve Intent", "") });
            ApiFunctions.Add(new ComboBoxItem { Content = new ApiFunctionItem("Version", "Get FLP Version", RuntimeServices.FioriTestPage.TestPageGetVersion) } );
            ApiFunctions.Add(new ComboBoxItem { Content = new ApiFunctionItem("User", "Get User ID", RuntimeServices.FioriTestPage.TestPageGetUserId) });
            ApiFunctions.Add(new ComboBoxItem { Content = new ApiFunctionItem("Language", "Get FLP Language", RuntimeServices.FioriTestPage.TestPageGetLanguage) } );
            ApiFunctions.Add(new ComboBoxItem { Content = new ApiFunctionItem("Theme", "Get Current Theme", RuntimeServices.FioriTestPage.TestPageGetTheme) } );
            ApiFunctions.Add(new ComboBoxItem { Content = new ApiFunctionItem("Workzone", "Check Is Workzone", RuntimeServices.FioriTestPage.TestPageGetIsWorkzone) } );
            // The "function:" prefix makes ExecuteScript call FioriEpcmApi directly instead of
            // running the text in the canvas; the name after the prefix must match a case in its
            // switch.
            ApiFunctions.Add(new ComboBoxItem { Content = new ApiFunctionItem("SessionTimeOut", "GetSessionTimeout", "function:" + "GetSessionTimeOut") } );
            ApiFunctions.Add(new ComboBoxItem { Content = new ApiFunctionItem("AnyAppKeptAlive", "IsAnyAppKeptAlive", "function:" + "IsAnyAppKeptAlive") } );

            // Index 0 is Intent, so after each rebuild the script is empty and ParameterText is
            // kept.
            ActiveApiFunctionItem = ApiFunctions[0];
        }

        /// <summary>
        /// Initializes the target mappings list.
        /// </summary>
        private async void InitCatalogueList(string url, string path)
        {
            // This is an async void method, so any exception is caught here and written to the
            // console rather than left to escape.
            try
            {
                ApplicationsList.Clear();
                // A tab URL that is not absolute, such as an empty string, only produces an error
                // line and leaves the list empty.
                if (Uri.TryCreate(url, UriKind.Absolute, out Uri uri))
                {
                    // Keeps the scheme, host and port of the tab URL and appends the startup path
                    // chosen by InitUI.
                    var uriString = uri.GetLeftPart(UriPartial.Authority) + path;
                    var connection = RuntimeServices.Connections.ActiveConnection;

                    // The response is disposed once it has been parsed into list entries.
                    using (var response = await WebUtil.SendHttpRequestAsync(uriString, null))
                    {
                        // A non-success response leaves the list empty without any console
                        // message.
                        if (response.IsSuccessful)
                        {
                            Dictionary<string, Dictionary<string, string>> appItems = new Dictionary<string, Dictionary<string, string>>();
                            if (_isWorkzone)
                            {
                                // Workzone site JSON and launchpad startup JSON have different
                                // shapes, hence two parsers keyed by _isWorkzone. Each returns an
                                // id mapped to a field dictionary.
                                appItems = RuntimeServices.FioriTestPage.GetListOfApplicationsFromJson(response.ContentString);
                            }
                            else
                            {
                                appItems = RuntimeServices.FioriTestPage.GetListOfTargetMappingsFromJson(response.ContentString);
                            }


                            // Missing fields become empty strings. An application without
                            // semanticObject or action therefore yields an empty ParameterText
                            // when selected.
                            foreach (var keyItem in appItems)
                            {
                                var applicationItem = new ApplicationItem(keyItem.Key)
                                {
                                    Title            = keyItem.Value.ContainsKey("title")        ? keyItem.Value["title"]        : "",
                                    SemanticObject   = keyItem.Value.ContainsKey("semanticObject") ? keyItem.Value["semanticObject"] : "",
                                    Action           = keyItem.Value.ContainsKey("action")       ? keyItem.Value["action"]       : "",
                                    AppType          = keyItem.Value.ContainsKey("appType")      ? keyItem.Value["appType"]      : "",
                                    Destination      = keyItem.Value.ContainsKey("destination")  ? keyItem.Value["destination"]  : ""
                                };
                                var listBoxItem = new ListBoxItem
                                {
                                    Content = applicationItem
                                };
                                ApplicationsList.Add(listBoxItem);
                            }

                            // Selecting the first entry fills ApplicationDetails and ParameterText
                            // through the SelectedApplicationItem setter.
                            if (ApplicationsList.Count > 0)
                            {
                                SelectedApplicationItem = ApplicationsList[0];
                            }
                        }
                    }
                }
                else
                {
                    ConsoleOutput = ConsoleOutput + "> Error: Could not get configuration data from given URL: " + url + "\r\n";
                }
            }
            catch (Exception e)
            {
                ConsoleOutput = ConsoleOutput + "> Error during startup request: " + e.Message + "\r\n";
            }
        }
        #endregion

        #region Bound UI properties

        /// <summary>
        /// List of API Functions for testing as given by value of field ActiveApiFunction
        /// </summary>
        public ObservableCollection<ComboBoxItem> ApiFunctions
        {
            get
            {
                return _apiFunctions;
            }
            set
            {
                _apiFunctions = value;
                // Replacing the collection notifies the view; the class itself only mutates the
                // existing instance.
                SendPropertyChanged("ApiFunctions");
            }
        }

        /// <summary>
        /// Active Api function available for testing
        /// </summary>
        public ComboBoxItem ActiveApiFunctionItem
        {
            get
            {
                return _activeApiFunctionItem;
            }
            set
            {
                // Re-selecting the same item does nothing. Setting null only clears the field,
                // leaving ScriptText as it was.
                if (value != _activeApiFunctionItem)
                {
                    _activeApiFunctionItem = value;
                    if (_activeApiFunctionItem != null)
                    {
                        if (_activeApiFunctionItem.Content is ApiFunctionItem apiItem)
                        {
                            ScriptText = apiItem.Script;
                            // Intent keeps ParameterText because it holds the hash taken from the
                            // selected application. Every other function clears it.
                            if (apiItem.Id != "Intent")
                            {
                                ParameterText = "";
                            }

                            SendPropertyChanged("ActiveApiFunctionItem");
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Selected application item
        /// </summary>
        public ListBoxItem SelectedApplicationItem
        {
            get
            {
                return _selectedApplicationItem;
            }
            set
            {
                if (value != _selectedApplicationItem)
                {
                    // Details are cleared first, so a null selection or non-application content
                    // leaves the details empty.
                    ApplicationDetails.Clear();
                    _selectedApplicationItem = value;
                    if (_selectedApplicationItem != null)
                    {
                        if (_selectedApplicationItem.Content is ApplicationItem appItem)
                        {
                            // Both parts are needed. Example: SemanticObject "SalesOrder" and
                            // Action "display" give "#SalesOrder-display", otherwise the text is
                            // emptied.
                            if (appItem.SemanticObject.IsSet() && appItem.Action.IsSet())
                                ParameterText = $"#{appItem.SemanticObject}-{appItem.Action}";
                            else
                                ParameterText = "";

                            // Five rows in fixed order; missing values show as empty strings.
                            ApplicationDetails.Add(new KeyValuePair<string, string>("semanticObject", appItem.SemanticObject));
                            ApplicationDetails.Add(new KeyValuePair<string, string>("Action", appItem.Action));
                            ApplicationDetails.Add(new KeyValuePair<string, string>("Title", appItem.Title));
                            ApplicationDetails.Add(new KeyValuePair<string, string>("Type", appItem.AppType));
                            ApplicationDetails.Add(new KeyValuePair<string, string>("Destination", appItem.Destination));
                        }
                    }
                    SendPropertyChanged("SelectedApplicationItem");
                }
            }
        }


        public ObservableCollection<ListBoxItem> ApplicationsList
        {
            get
            {
                return _applicationsList;
            }
            set
            {
                _applicationsList = value;
                SendPropertyChanged("ApplicationsList");
            }
        }

        public ObservableCollection<KeyValuePair<string, string>> ApplicationDetails
        {
            get
            {
                return _applicationDetails;
            }
            set
            {
                _applicationDetails = value;
                SendPropertyChanged("ApplicationDetails");
            }
        }

        /// <summary>
        /// Get/Set active Parameter text for Intent
        /// </summary>
        public string ParameterText
        {
            get
            {
                return _parameterText;
            }
            set
            {
                // No equality check, so every assignment raises PropertyChanged, even for the same
                // text.
                _parameterText = value;
                SendPropertyChanged("ParameterText");
            }
        }

        public string StartUpPathText
        {
            get
            {
                return _startUpPathText;
            }
            set
            {
                // Read by InitUI's Workzone fallback and by DoApplicationsJsonRequest, so user
                // edits take effect there.
                _startUpPathText = value;
                SendPropertyChanged("StartUpPathText");
            }
        }

        /// <summary>
        /// Script text for testpage
        /// </summary>
        public string ScriptText
        {
            get
            {
                return _scriptText;
            }
            set
            {
                // ExecuteScript reads this property when its queued lambda runs, not when the
                // command is issued.
                _scriptText = value;
                SendPropertyChanged("ScriptText");
            }
        }

        /// <summary>
        /// Console Output
        /// </summary>
        public string ConsoleOutput
        {
            get
            {
                return _consoleOutput;
            }
            set
            {
                // All console writers build the new value from the old one, so notifications fire
                // once per appended line.
                _consoleOutput = value;
                SendPropertyChanged("ConsoleOutput");
            }
        }

        /// <value>
        /// The result label.
        /// </value>
        public string ResultLabel
        {
            get { return _resultLabel; }
            set
            {
                _resultLabel = value;
                SendPropertyChanged("ResultLabel");
            }
        }

        /// <value>
        /// The execute label.
        /// </value>
        public string ExecLabel
        {
            get { return _executeLabel; }
            set
            {
                _executeLabel = value;
                SendPropertyChanged("ExecLabel");
            }
        }

        /// <value>
        /// The Fiori Testpage label.
        /// </value>
        public string FlpTestPage
        {
            get { return _flpTestPage; }
            set
            {
                _flpTestPage = value;
                SendPropertyChanged("FlpTestPage");
            }
        }

        /// <value>
        /// The Fiori Testpage description.
        /// </value>
        public string FlpTestpageDescription
        {
            get { return _flpTestpageDescription; }
            set
            {
                _flpTestpageDescription = value;
                SendPropertyChanged("FlpTestpageDescription");
            }
        }

        /// <summary>
        /// The Fiori API test script text.
        /// </summary>
        public string FlpApiScriptText
        {
            get
            {
                return _flpApiScriptText;
            }
            set
            {
                // Notifies only on an actual change.
                if (_flpApiScriptText != value)
                {
                    _flpApiScriptText = value;
                    SendPropertyChanged("FlpApiScriptText");
                }
            }
        }

        /// <value>
        /// Fiori API result value
        /// </value>
        public string FlpApiResultValue
        {
            get { return _flpApiResultValue; }
            set
            {
                _flpApiResultValue = value;
                SendPropertyChanged("FlpApiResultValue");
            }
        }

        public bool EnableApplicationsRequest
        {
            get
            {
                return _enableAppRequest;
            }
            set
            {
                // Notifies only on change, so repeated refreshes of the same page kind do not
                // re-notify the binding.
                if (_enableAppRequest != value)
                {
                    _enableAppRequest = value;
                    SendPropertyChanged("EnableApplicationsRequest");
                }
            }
        }

        public bool EnableUserRequest
        {
            get
            {
                return _enableUserRequest;
            }
            set
            {
                // Same change guard as EnableApplicationsRequest.
                if (_enableUserRequest != value)
                {
                    _enableUserRequest = value;
                    SendPropertyChanged("EnableUserRequest");
                }
            }
        }
        #endregion Bound UI properties

        #region Command methods

        /// <summary>
        /// Executes the Script.
        /// </summary>
        internal void ExecuteScript()
        {
            using (new Footprint())
            {
                // The work is handed to the UI thread and the lambda is async, so its function
                // calls are awaited there. ExecuteScript itself returns without waiting for their
                // results.
                UI.Thread.RunOrBeginRun(async(state, args) =>
                {
                    // An empty or unset script does nothing.
                    if(ScriptText.IsSet())
                    {
                        // Example: "function:GetSessionTimeOut" strips the 9-character prefix,
                        // leaving "GetSessionTimeOut" as the switch key.
                        if(ScriptText.StartsWith("function:"))
                        {
                            var apiFunction    = GetFioriEpcmFromTab(GetCurrentTab());
                            // Without a launchpad session in the current tab the call ends
                            // silently, with no console line.
                            if (apiFunction == null)
                                return;

                            string functionName = ScriptText.Substring("function:".Length);
                            // A script of just "function:" leaves an empty name and is ignored.
                            if (!functionName.IsSet())
                                return;

                            // Names match case-sensitively; they correspond to the two "function:"
                            // entries in InitApiFunctionComboBox.
                            switch(functionName)
                            {
                                case "GetSessionTimeOut":
                                    var timeout = await apiFunction.GetSessionTimeOut();
                                    OnTestPageResultReturned(timeout);
                                    break;
                                case "IsAnyAppKeptAlive":
                                    var alive = await apiFunction.IsAnyAppKeptAlive();
                                    OnTestPageResultReturned(alive);
                                    break;
                                default:
                                    // Any other name is reported in the console instead of being
                                    // sent to the canvas.
                                    OnTestPageResultReturned("Function not found: " + functionName);
                                    break;
                            }
                            return;
                        }

                        // Execute Fiori Script
                        Canvas fCanvas = GetCanvasToExecScript();
                        // Plain scripts run in the first canvas of the current tab. Their result
                        // arrives later through TestPageResultReturned, and no canvas means
                        // nothing runs.
                        fCanvas?.ExecScript(ScriptText);
                    }
                });
            }
        }

        /// <summary>
        /// Clears the Script.
        /// </summary>
        internal void ClearScript()
        {
            using (new Footprint())
            {
                // Only the editor text is cleared; the console and the selected function stay as
                // they are.
                ScriptText = "";
            }
        }

        /// <summary>
        /// Restores the active function's script. For Intent it builds a resolve script from
        /// ParameterText and the canvas session id, which ExecuteScript can then run.
        /// </summary>
        internal void UpdateScript()
        {
            using (new Footprint())
            {
                if(_activeApiFunctionItem != null)
                {
                    if (_activeApiFunctionItem.Content is ApiFunctionItem apiItem)
                    {
                        ScriptText = apiItem.Script;
                        if (apiItem.Id == "Intent")
                        {
                            // Add parameters to script for intent resolution
                            Canvas fCanvas = GetCanvasToExecScript();
                            // Without a canvas the script stays empty, because Intent's stored
                            // script is empty.
                            if (fCanvas != null)
                            {
                                FlpVersion version = RuntimeServices.Fiori.CurrentFlpVersion;

                                // The session id may be null when the container has no session
                                // info or session; it is passed on unchanged.
                                var sessionId = fCanvas.GetCanvasContainer().SessionInfo?.Session?.Id;
                                ScriptText = RuntimeServices.FioriTestPage.TestPageResolveIntent(_parameterText, sessionId);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Refreshes all canvases.
        /// </summary>
        internal void DoRefresh()
        {
            using (new Footprint())
            {
                // InitUI runs later on the UI thread with the delay argument 500, so construction,
                // tab changes and the refresh button all share the same deferred rebuild.
                UI
                .Thread
                .BeginRun(
                    (state, args) => { InitUI(); },
                    500, "Delay InitUI");
            }
        }

        /// <summary>
        /// Do the User Data JSON request 
        /// </summary>
        internal void DoUserDataRequest()
        {
            using (new Footprint())
            {
                // Workzone pages get no user data request; the call returns without a console
                // message.
                if (!_isWorkzone)
                {
                    try
                    {
                        // When no tab exists the URL stays empty, and the Uri constructor below
                        // throws; the catch block logs it.
                        var fioriUrl    = "";
                        var tabModel    = GetCurrentTab();
                        if (tabModel != null)
                        {
                            fioriUrl    = tabModel.Url;
                        }

                        var url     = new Uri(fioriUrl);
                        var connection  = RuntimeServices.Connections.ActiveConnection;

                        // A null active connection throws here and is logged by the catch. The
                        // client number is appended without any check that it is set.
                        var uriString   = url.GetLeftPart(UriPartial.Authority) + "/sap/bc/ui2/start_up?sap-client=" + connection.Client;
                        // Wraps the user data URL in a navigation node so it opens as a JSON
                        // request view in the UI, rather than being fetched here.
                        var node        = new MutableNode(connection, "FLP User Data", "mutable#FLP_USERDATA", uriString, CanvasAppType.UserDataJsonRequest);
                        var navContext  = new NavigationContext(node);

                        // Set data source navigation
                        navContext.NavigationMode = LsapiNavMode.DataSource;

                        // Navigation happens through the UI callbacks; the returned tab is not
                        // used further.
                        var tab = RuntimeServices.UiCallbacks.NavigateInUi(navContext);
                    }
                    catch (Exception e)
                    {
                        ConsoleOutput = ConsoleOutput + "> Error during User JSON request: " + e.Message + "\r\n";
                    }
                }
            }
        }

        /// <summary>
        /// Do the Applications JSON request 
        /// </summary>
        internal void DoApplicationsJsonRequest()
        {
            using (new Footprint())
            {
                try
                {
                    var fioriUrl    = "";
                    var tabModel    = GetCurrentTab();
                    if (tabModel != null)
                    {
                        fioriUrl    = tabModel.Url;
                    }

                    var url     = new Uri(fioriUrl);
                    // Uses the current StartUpPathText, including any user edit, not a path
                    // recomputed from the tab.
                    var uriString   = url.GetLeftPart(UriPartial.Authority) + StartUpPathText;
                    // Built the same way as the user data node, with the same app type but a
                    // different title and id.
                    var node        = new MutableNode(RuntimeServices.Connections.ActiveConnection, "Applications JSON", "mutable#FLP_TARGETMAPPINGS", uriString, CanvasAppType.UserDataJsonRequest);
                    var navContext  = new NavigationContext(node);

                    // Set data source navigation
                    navContext.NavigationMode = LsapiNavMode.DataSource;
                    var tab = RuntimeServices.UiCallbacks.NavigateInUi(navContext);
                }
                catch (Exception e)
                {
                    ConsoleOutput = ConsoleOutput + "> Error during Applications JSON request: " + e.Message + "\r\n";
                }
            }
        }

        #endregion Command methods

        private TabModel GetCurrentTab()
        {
            // Either link in the chain may be null, giving a null tab; callers check for that.
            var tabbedViewModel = ShellWindow.LastUsedShellWindow?.TabbedContainer?.ViewModel;
            return tabbedViewModel?.CurrentTab;
        }

        /// <summary>
        /// Gets the canvas to exec script.
        /// Returns the first canvas of the current tab.
        /// </summary>
        /// <returns>Canvas object.</returns>
        private Canvas GetCanvasToExecScript()
        {
            using (new Footprint())
            {
                var tabModel = GetCurrentTab();
                if (tabModel != null)
                {
                    // The current tab's container supplies the canvas; a null tab gives null.
                    return tabModel.FetchCanvasContainer().Canvas;
                }
                return null;
            }
        }

        private FioriEpcmApi GetFioriEpcmFromTab(TabModel tabModel)
        {
            if(tabModel != null)
            {
                // Each step is a type check. A session that is not a launchpad session, a
                // different window external type, or an EPCM object of another type all give null.
                if(tabModel.Session is SapFioriSession fioriSession)
                {
                    FioriRuntimeWindowExternal fioriWindowExternal
                    = fioriSession.WindowExternal as FioriRuntimeWindowExternal;
                    if(fioriWindowExternal != null)
                    {
                        var fioriApiObject = fioriWindowExternal.getPrivateEpcm() as FioriEpcmApi;
                        if(fioriApiObject != null)
                        {
                            return fioriApiObject;
                        }
                    }
                }
            }

            return null;
        }

        #region CommandModel

        /// <summary>
        /// Overridden method of dramevel.nw.nwbc.core.implementation.MVVM.CanvasViewModel.ActivateCommands.
        /// </summary>
        internal override void ActivateCommands()
        {
            // IsActive gates CanExecute in each command's OnQueryEnabled.
            IsActive = true;

            if (_tabbedViewModel?.Tabs != null)
            {
                // Removing before adding keeps a single subscription, including the one made in
                // InitViewModel, even when activation repeats.
                _tabbedViewModel.Tabs.CurrentTabChanged -= OnCurrentTabChanged;
                _tabbedViewModel.Tabs.CurrentTabChanged += OnCurrentTabChanged;
            }

            ExecuteScriptCommand.Activate();
            ClearScriptCommand.Activate();
            ApplyParamCommand.Activate();

            UserDataCommand.Activate();
            ApplicationsCommand.Activate();
            RefreshCommand.Activate();
        }

        /// <summary>
        /// Overridden method of dramevel.nw.nwbc.core.implementation.MVVM.CanvasViewModel.DeactivateCommands.
        /// </summary>
        internal override void DeactivateCommands()
        {
            IsActive = false;

            if (_tabbedViewModel?.Tabs != null)
            {
                // While inactive, tab switches no longer trigger refreshes.
                _tabbedViewModel.Tabs.CurrentTabChanged -= OnCurrentTabChanged;
            }

            ExecuteScriptCommand.Deactivate();
            ClearScriptCommand.Deactivate();
            ApplyParamCommand.Deactivate();

            UserDataCommand.Deactivate();
            ApplicationsCommand.Deactivate();
            RefreshCommand.Deactivate();
        }
        #endregion
    }

    /// <summary>
    /// Plain name and script pair with settable properties.
    /// </summary>
    public class ApiFunction
    {
        public string  Name { get; set; }
        public string  Script { get; set; }
        public ApiFunction()
        {

        }
    }
    #endregion FioriApiTestViewModel

    #region UI Commands

    #region ExecuteScriptCommand

    /// <summary>
    /// Execute script command, executes the script of the testpage
    /// </summary>
    public class ExecuteScriptCommand : CommandModel
    {
        /// <summary>
        /// Set once in the constructor; every execute forwards to this view model.
        /// </summary>
        private readonly FioriApiTestViewModel _viewModel;

        /// <summary>
        /// Initializes a new instance of the <see cref="ExecuteScriptCommand"/> class.
        /// </summary>
        /// <param name="viewModel">
        /// The view model.
        /// </param>
        public ExecuteScriptCommand(FioriApiTestViewModel viewModel)
        {
            _viewModel      = viewModel;
        }

        /// <summary>
        /// Overridden method of dramevel.nw.nwbc.core.implementation.MVVM.CommandModel.OnQueryEnabled.
        /// </summary>
        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            // Enabled only while the command is activated and has a view model.
            if (IsActive && _viewModel != null)
            {
                e.CanExecute = true;
            }
            else
            {
                e.CanExecute = false;
            }
            // Marks the query handled so routing stops at this command.
            e.Handled = true;
        }

        /// <summary>
        /// Overridden method of dramevel.nw.nwbc.core.implementation.MVVM.CommandModel.OnExecute.
        /// </summary>
        public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            using (new Footprint())
            {
                // Dispatcher.Invoke runs the call synchronously on the UI thread and blocks the
                // caller until it returns.
                App.Current.Dispatcher.Invoke(() =>
                {
                    _viewModel.ExecuteScript();
                });
            }
        }
    }
    #endregion ExecuteScriptCommand

    #region ClearScriptCommand

    /// <summary>
    /// Clear script command. Sets script edit textbox to empty
    /// </summary>
    public class ClearScriptCommand : CommandModel
    {
        /// <summary>
        /// Target of ClearScript.
        /// </summary>
        private readonly FioriApiTestViewModel _viewModel;

        /// <summary>
        /// Initializes a new instance of the <see cref="ClearScriptCommand"/> class.
        /// </summary>
        /// <param name="viewModel">
        /// The view model.
        /// </param>
        public ClearScriptCommand(FioriApiTestViewModel viewModel)
        {
            _viewModel      = viewModel;
        }

        /// <summary>
        /// Overridden method of dramevel.nw.nwbc.core.implementation.MVVM.CommandModel.OnQueryEnabled.
        /// </summary>
        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            // Same enablement rule as ExecuteScriptCommand.
            if (IsActive && _viewModel != null)
            {
                e.CanExecute = true;
            }
            else
            {
                e.CanExecute = false;
            }
            e.Handled = true;
        }

        /// <summary>
        /// Overridden method of dramevel.nw.nwbc.core.implementation.MVVM.CommandModel.OnExecute.
        /// </summary>
        public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            using (new Footprint())
            {
                App.Current.Dispatcher.Invoke(() =>
                {
                    // Clears only the script editor.
                    _viewModel.ClearScript();
                });
            }
        }
    }
    #endregion ClearScriptCommand

    #region ApplyParamCommand

    /// <summary>
    /// Apply parameter command for API that execute canvas function.
    /// </summary>
    public class ApplyParamCommand : CommandModel
    {
        /// <summary>
        /// Target of UpdateScript.
        /// </summary>
        private readonly FioriApiTestViewModel _viewModel;

        /// <summary>
        /// Initializes a new instance of the <see cref="ApplyParamCommand"/> class.
        /// </summary>
        /// <param name="viewModel">
        /// The view model.
        /// </param>
        public ApplyParamCommand(FioriApiTestViewModel viewModel)
        {
            _viewModel      = viewModel;
        }

        /// <summary>
        /// Overridden method of dramevel.nw.nwbc.core.implementation.MVVM.CommandModel.OnQueryEnabled.
        /// </summary>
        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            // Same enablement rule as ExecuteScriptCommand.
            if (IsActive && _viewModel != null)
            {
                e.CanExecute = true;
            }
            else
            {
                e.CanExecute = false;
            }
            e.Handled = true;
        }

        /// <summary>
        /// Overridden method of dramevel.nw.nwbc.core.implementation.MVVM.CommandModel.OnExecute.
        /// </summary>
        public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            using (new Footprint())
            {
                App.Current.Dispatcher.Invoke(() =>
                {
                    // Only rebuilds ScriptText from the active function and the parameter; running
                    // it is a separate Execute.
                    _viewModel.UpdateScript();
                });
            }
        }
    }
    #endregion

    #region UserDataRequestCommand

    /// <summary>
    /// User data request command
    /// </summary>
    public class UserDataRequestCommand : CommandModel
    {
        /// <summary>
        /// Target of DoUserDataRequest.
        /// </summary>
        private readonly FioriApiTestViewModel _viewModel;

        /// <summary>
        /// Initializes a new instance of the <see cref="UserDataRequestCommand"/> class.
        /// </summary>
        /// <param name="viewModel">The view model.</param>
        public UserDataRequestCommand(FioriApiTestViewModel viewModel)
        {
            _viewModel = viewModel;
        }

        /// <summary>
        /// Overridden method of UserDataRequestCommand.OnQueryEnabled.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.Windows.Input.CanExecuteRoutedEventArgs"/> instance containing the event data.</param>
        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            // Always enabled while active; the Workzone case is filtered inside DoUserDataRequest.
            if (IsActive && _viewModel != null)
            {
                e.CanExecute = true;
            }
            else
            {
                e.CanExecute = false;
            }
            e.Handled = true;
        }

        /// <summary>
        /// Overridden method of UserDataRequestCommand.OnExecute.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.Windows.Input.ExecutedRoutedEventArgs"/> instance containing the event data.</param>
        public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            using (new Footprint())
            {
                App.Current.Dispatcher.Invoke(() =>
                {
                    // Opens the user data JSON in the UI; errors end up in the console.
                    _viewModel.DoUserDataRequest();
                });
            }
        }
    }
    #endregion UserDataRequestCommand

    #region ApplicationsRequestCommand

    /// <summary>
    /// Applications request command
    /// </summary>
    public class ApplicationsRequestCommand : CommandModel
    {
        /// <summary>
        /// Target of DoApplicationsJsonRequest.
        /// </summary>
        private readonly FioriApiTestViewModel _viewModel;

        /// <summary>
        /// Initializes a new instance of the <see cref="ApplicationsRequestCommand"/> class.
        /// </summary>
        /// <param name="viewModel">The view model.</param>
        public ApplicationsRequestCommand(FioriApiTestViewModel viewModel)
        {
            _viewModel = viewModel;
        }

        /// <summary>
        /// Overridden method of ApplicationsRequestCommand.OnQueryEnabled.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.Windows.Input.CanExecuteRoutedEventArgs"/> instance containing the event data.</param>
        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            // Enablement ignores EnableApplicationsRequest; only the activation state and the view
            // model reference count.
            if (IsActive && _viewModel != null)
            {
                e.CanExecute = true;
            }
            else
            {
                e.CanExecute = false;
            }
            e.Handled = true;
        }

        /// <summary>
        /// Overridden method of ApplicationsRequestCommand.OnExecute.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.Windows.Input.ExecutedRoutedEventArgs"/> instance containing the event data.</param>
        public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            using (new Footprint())
            {
                App.Current.Dispatcher.Invoke(() =>
                {
                    // Opens the applications JSON for the current startup path in the UI.
                    _viewModel.DoApplicationsJsonRequest();
                });
            }
        }
    }
    #endregion ApplicationsRequestCommand

    #endregion UI Commands
}
