/*
 * Models one entry of the logon pad's connection list from a landscape service. The constructor
 * copies the service's descriptor fields, derives the server text, whether SNC is in use and a
 * localized type label, then builds eight commands, each bound to this record. Each command class
 * decides whether it is enabled by finding the ListViewItem behind the routed event (directly or
 * through a context menu's placement target) and reading its ListBox's selection. The work itself
 * is handed to the shared SystemselectionScreenViewModel. ToString, Contains and CompareTo supply
 * tooltip text, search matching and ordering by name.
 */
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.core.implementation.LogonPad.ViewModels;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.Models
{
    /// <summary>
    /// Model of an entry in the connections list
    /// </summary>
    internal class ConnectionRecord : ViewModel, IComparable<ConnectionRecord>
    {
        #region Fields

        /// <summary>
        /// Shared screen view model: it receives the delete, logon, edit and status requests from
        /// the nested commands, supplies the comment label text, and is flagged dirty when the
        /// comment changes.
        /// </summary>
        private SystemselectionScreenViewModel _viewModel;
        /// <summary>
        /// Service this record was built from; the Comment setter writes edited comments back into
        /// its configuration properties.
        /// </summary>
        private LandscapeService _service;
        /// <summary>
        /// Filled by the constructor in a fixed order: logon, logon without SSO, IE, Chrome, IE
        /// external, delete, edit, system status.
        /// </summary>
        private List<CommandModel> _allCommands           = new List<CommandModel>();
        private EditCommandModel _editCommand             = null;
        private DeleteCommandModel _deleteCommand         = null;
        private LogonCommandModel _logonCommand           = null;
        private LogonCommandModel _logonWithoutSSOCommand = null;
        private LogonCommandModel _logonWithIECommand     = null;
        private LogonCommandModel _logonWithChromeCommand = null;
        private LogonCommandModel _logonWithIEExternalCommand = null;
        private ShowSystemStatusCommandModel _showSystemStatusCommand = null;
        private bool _showBrowserSelection = false;
        /// <summary>
        /// True when the record can log on with single sign-on; it enables the without-SSO command
        /// and picks the logon button label.
        /// </summary>
        private bool _usesSNC = false;
        private string _url = null;
        private string _comment;
        private WorkspaceNode _parentNode;
        private WorkspaceItem _item;

        #endregion

        #region Construction

        /// <summary>
        /// Initializes a new instance of the <see cref="ConnectionRecord"/> class.
        /// </summary>
        /// <param name="viewModel">The view model.</param>
        /// <param name="service">The service.</param>
        internal ConnectionRecord(SystemselectionScreenViewModel viewModel, LandscapeService service)
        {
            this._viewModel = viewModel;
            this._service = service;

            // The service must implement IConnectionRecordDescriptor, because Name and the other
            // members are read from this cast result with no null check.
            IConnectionRecordDescriptor connectionRecord = service as IConnectionRecordDescriptor;
            // Configured default browser, used only by the two main logon commands; the three
            // extra logon commands each fix their own browser type.
            BrowserType browser = (BrowserType)NwbcConfig.INSTANCE.GetSingleProperty(CfgEnums.BVS_WEB_BROWSER_TYPE).Value;
            // Falls back to false when the property is not configured.
            this.ShowBrowserSelection = NwbcConfig.INSTANCE.GetSinglePropertyValue<bool>(CfgEnums.NWBC_SHOW_BROWSER_SELECTION, false);

            this.Name = connectionRecord.Name;
            this.Id = connectionRecord.Id;

            // NWBC and Fiori services take their server text from the URL; SAP GUI services take
            // it from the Server field.
            bool isNwbcOrFioriService = service is LandscapeServiceNwbc || service is LandscapeServiceFiori;
            if (service is LandscapeServiceSapGui)
            {
                // Server stays null when the descriptor has no server, and ToString then shows an
                // empty server value.
                if (connectionRecord.Server.IsSet()) this.Server = connectionRecord.Server;
                // Any SNC choice above zero counts as using SNC; zero or a negative value does
                // not.
                this.UsesSNC = ((LandscapeServiceSapGui)service).SncChoice > 0;
            }
            else if (isNwbcOrFioriService && connectionRecord.Url.IsSet())
            {
                // For NWBC services, SSO counts as available only when an SSO parameter is set and
                // the service's GUID is found in the global landscape; Fiori services always get
                // false here.
                this.Server = connectionRecord.Url;
                this.UsesSNC = service is LandscapeServiceNwbc
                        && ((LandscapeServiceNwbc) service).SsoParameter.IsSet()
                        && LandscapeGlobal.Instance.GetServiceById(service.GUID) != null;
            }
            // These fields are copied for every service type, whichever branch ran above.
            this.Type = connectionRecord.ConnectionType;
            this.Client = connectionRecord.Client;
            this.User = connectionRecord.User;
            this.CreatedByAdmin = service.Final;
            this.Description = connectionRecord.Description;
            this.SID = connectionRecord.SID;
            this.IsReadOnly = connectionRecord.IsReadOnly;
            this._comment = connectionRecord.Comment;

            // Only four connection types have a tooltip text; any other type, such as ABL_LOGON or
            // GUI_SPL_LOGON, gets an empty description.
            switch(this.Type)
            {
                case NwbcConnectionTypeID.GUI_SNC_SHORTCUT:
                    this.TypeDescription = Translation.Get(NwbcTextID.SH_SAPGUI_SHORTCUT_TOOLTIP);
                    break;
                case NwbcConnectionTypeID.GUI_NO_SNC_DIRECT:
                    this.TypeDescription = Translation.Get(NwbcTextID.SH_SAPGUI_CONNECTION_TOOLTIP);
                    break;
                case NwbcConnectionTypeID.NWBC_LOGON:
                    this.TypeDescription = Translation.Get(NwbcTextID.SH_NWBC_CONNECTION_TOOLTIP);
                    break;
                case NwbcConnectionTypeID.FIORI_LOGON:
                    this.TypeDescription = Translation.Get(NwbcTextID.SH_FIORI_CONNECTION_TOOLTIP);
                    break;
                default:
                    this.TypeDescription = "";
                    break;
            }

            // single sign-on command
            NwbcTextID logonWithIDesc = isNwbcOrFioriService ? NwbcTextID.SH_GEN_LOGON_WITH_SSO : NwbcTextID.SH_SNC_LOGON_WITH_SSO;
            // With SNC in use, the label says logon with SSO (generic text for NWBC/Fiori, SNC
            // text for SAP GUI); otherwise it is the plain logon button text. Enter triggers this
            // command.
            this.LogonCommand = new LogonCommandModel(this, Translation.Get(this.UsesSNC ? logonWithIDesc : NwbcTextID.SH_LOGON_BUTTON), true, browser);
            (this.LogonCommand.Command as RoutedUICommand).InputGestures.Add(new KeyGesture(Key.Enter));
            this._allCommands.Add(this.LogonCommand);

            //non single sign-on command
            logonWithIDesc = isNwbcOrFioriService ? NwbcTextID.SH_GEN_LOGON_WITHOUT_SSO : NwbcTextID.SH_SNC_LOGON_WITHOUT_SSO;
            
            // Bound to Shift+Enter. It passes useSSO false, so it is enabled only when UsesSNC is
            // true; see LogonCommandModel.OnQueryEnabled.
            this.LogonWithoutSSOCommand = new LogonCommandModel(this, Translation.Get(logonWithIDesc), false, browser);
            (this.LogonWithoutSSOCommand.Command as RoutedUICommand).InputGestures.Add(new KeyGesture(Key.Enter, ModifierKeys.Shift));
            this._allCommands.Add(this.LogonWithoutSSOCommand);

            //additional command to logon with IE
            this.LogonWithIECommand = new LogonCommandModel(this, "Log On With IE", true, BrowserType.IE_BROWSER);
            this._allCommands.Add(this.LogonWithIECommand);

            //additional command to logon with Chrome
            this.LogonWithChromeCommand = new LogonCommandModel(this, "Log On With Chrome", true, BrowserType.CHROME_BROWSER);
            this._allCommands.Add(this.LogonWithChromeCommand);
             
            //additional command to logon with IE External
            this.LogonWithIEExternalCommand = new LogonCommandModel(this, "Log On With IE External", true, BrowserType.EXTERNAL_IE_BROWSER);
            this._allCommands.Add(this.LogonWithIEExternalCommand);


            // delete command
            this.DeleteCommand = new DeleteCommandModel(this, Translation.Get(NwbcTextID.SH_DELETE_BUTTON));
            (this.DeleteCommand.Command as RoutedUICommand).InputGestures.Add(new KeyGesture(Key.Delete));
            this._allCommands.Add(this.DeleteCommand);

            // edit command
            this.EditCommand = new EditCommandModel(this, Translation.Get(NwbcTextID.SH_PROPERTIES));
            (this.EditCommand.Command as RoutedUICommand).InputGestures.Add(new KeyGesture(Key.E, ModifierKeys.Control));
            this._allCommands.Add(this.EditCommand);

            // system status command
            this.ShowSystemStatusCommand = new ShowSystemStatusCommandModel(this, Translation.Get(NwbcTextID.SH_SYSTEM_STATUS));
            // We cannot use a short cut here because the connection list is opened initially without triggering Can Execute events
            this._allCommands.Add(this.ShowSystemStatusCommand);
            // Must run after all eight command fields are assigned, because ActivateCommands calls
            // Activate on each of them.
            this.ActivateCommands();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ConnectionRecord"/> class that belongs to a workspace node.
        /// </summary>
        /// <param name="viewModel"/>
        /// <param name="service"/>
        /// <param name="wsNode">the workspace node we belong to</param>
        /// <param name="item">the corresponding workspace item</param>
        public ConnectionRecord(SystemselectionScreenViewModel viewModel, LandscapeService service, WorkspaceNode wsNode, WorkspaceItem item)
            : this(viewModel, service)
        {
            // Runs after the main constructor, so the commands already exist when the workspace
            // links are set.
            this.ParentWorkspaceNode = wsNode;
            this.CorrespondingWorkspaceItem = item;
        }

        #endregion

        public bool UsesSNC
        {
            get { return this._usesSNC; }
            set { this._usesSNC = value; }
        }

        public string Name
        {
            get;
            set;
        }

        /// <summary>
        /// Setting the URL also splits it into Port, Protocol, Path and Host; the getter returns
        /// the raw text unchanged.
        /// </summary>
        public string Url
        {
            get
            {
                return _url;
            }
            set
            {
                _url = value;
                Uri uri = null;
                try
                {
                    // System.Uri rejects relative or malformed text with an exception, which leads
                    // to the fallback branch below.
                    uri = new Uri(_url);
                }
                catch (Exception e)
                {
                    // The parse failure is recorded and swallowed, so assigning a bad URL never
                    // throws here.
                    DebugUtil.IgnoreException(e, "No valid URL: " + _url);
                }

                if (uri != null)
                {
                    // For an http URL with host h, port 8000 and path /a/b, this gives Port
                    // "8000", Protocol "http", Path "/a/b" and Host "h". If no port is given, Uri
                    // supplies the scheme default, for example 80 for http.
                    Port = uri.Port.ToString();
                    Protocol = uri.Scheme;
                    Path = uri.AbsolutePath;
                    Host = uri.Host;
                }
                else
                {
                    // Fallback if uri is null but a textual representation of the URL exists
                    Port = ConnectionUrlRule.GetPort(_url).ToString();
                    Protocol = ConnectionUrlRule.GetProtocol(_url);
                    Path = ConnectionUrlRule.GetPath(_url);
                    Host = ConnectionUrlRule.GetHost(_url);
                }
            }
        }

        public string Server
        {
            get;
            set;
        }

        /// <summary>
        /// Returns the label text for the comment field taken from the view model, not this
        /// record's comment.
        /// </summary>
        public string CommentLabel
        {
          get
            {
                return this._viewModel.Comment;
            }
        }

        public string Comment
        {
            get
            {
                return this._comment;
            }
            set
            {
                this._comment = value;

                //Update the service configuration object with the new viewmodel value if changed

                CfgEnums commentCfgEnum;// Comment is a String therefore, SettingsDialogViewModel functions GetLogonPropertyById and SetLogonPropertyById cannot be used.
                // The two SAP GUI types store their comment under SNC_COMMENT; every other type,
                // including Fiori, uses NWBC_COMMENT.
                switch (Type)
                {
                    case NwbcConnectionTypeID.GUI_SNC_SHORTCUT:
                    case NwbcConnectionTypeID.GUI_NO_SNC_DIRECT:
                        commentCfgEnum = CfgEnums.SNC_COMMENT; // Sap Gui Connection
                        break;
                    default:
                        commentCfgEnum = CfgEnums.NWBC_COMMENT; // Web Dynpro Connection
                        break;
                }

                // Reads the value currently stored in the service so that an unchanged comment
                // causes no write.
                object oursCommentValue = _service.GetPropertyValue(commentCfgEnum);

                // Only a real change writes back and marks the view model dirty; for example,
                // re-entering the same text leaves IsDirty untouched.
                if (!value.Equals(oursCommentValue))
                {
                    _service.GetPropertyById(commentCfgEnum).Value = value; // Write Back
                    _viewModel.IsDirty = true;
                }
            }
        }

        public NwbcConnectionTypeID Type
        {
            get;
            set;
        }

        public String TypeDescription
        {
            get;
            set;
        }

        public string Client
        {
            get;
            set;
        }

        public string Language
        {
            get;
            set;
        }

        public string User
        {
            get;
            set;
        }

        private bool _isActiveConnection = false;
        /// <summary>
        /// Raises PropertyChanged only when the value actually changes, so repeated assignments of
        /// the same value do not refresh bindings.
        /// </summary>
        public bool IsActiveConnection
        {
            get { return _isActiveConnection; }
            set
            {
                if (value != _isActiveConnection)
                {
                    this._isActiveConnection = value;
                    this.SendPropertyChanged("IsActiveConnection");
                }
            }
        }

        public string Description
        {
            get;
            set;
        }

        public string Port
        {
            get;
            set;
        }

        public string Path
        {
            get;
            set;
        }

        public string Protocol
        {
            get;
            set;
        }

        public string Host
        {
            get;
            set;
        }

        public bool CreatedByAdmin
        {
            get;
            set;
        }

        public bool IsReadOnly
        {
            get;
            set;
        }

        public string Id
        {
            get;
            set;
        }

        public string SID
        {
            get;
            set;
        }

        #region Commands available for the connection

        /// <summary>
        /// Each command setter casts to its concrete command class, so assigning a different
        /// CommandModel subtype throws InvalidCastException.
        /// </summary>
        public CommandModel LogonCommand
        {
            get { return this._logonCommand; }
            set { this._logonCommand = (LogonCommandModel)value; }
        }

        public CommandModel LogonWithoutSSOCommand
        {
            get { return this._logonWithoutSSOCommand; }
            set { this._logonWithoutSSOCommand = (LogonCommandModel)value; }
        }
        public CommandModel LogonWithIECommand
        {
            get { return this._logonWithIECommand; }
            set { this._logonWithIECommand = (LogonCommandModel)value; }
        }

        public CommandModel LogonWithChromeCommand
        {
            get { return this._logonWithChromeCommand; }
            set { this._logonWithChromeCommand = (LogonCommandModel)value; }
        }
        public CommandModel LogonWithIEExternalCommand
        {
            get { return this._logonWithIEExternalCommand; }
            set { this._logonWithIEExternalCommand = (LogonCommandModel)value; }
        }


        public CommandModel DeleteCommand
        {
            get { return this._deleteCommand; }
            set { this._deleteCommand = (DeleteCommandModel)value; }
        }

        public CommandModel EditCommand
        {
            get { return this._editCommand; }
            set { this._editCommand = (EditCommandModel)value; }
        }

        public CommandModel ShowSystemStatusCommand
        {
            get { return this._showSystemStatusCommand; }
            set { this._showSystemStatusCommand = (ShowSystemStatusCommandModel)value; }
        }

        /// <summary>
        /// Returns the live list, not a copy; changes made by callers affect this record.
        /// </summary>
        public List<CommandModel> AllCommands
        {
            get { return this._allCommands; }
        }

        #endregion

        internal WorkspaceItem CorrespondingWorkspaceItem
        {
            get { return this._item; }
            set { this._item = value; }
        }

        public WorkspaceNode ParentWorkspaceNode
        {
            get
            {
                return this._parentNode;
            }
            set
            {
                this._parentNode = value;
            }
        }

        /// <summary>
        /// Set once from configuration in the constructor; PropertyChanged is raised only on an
        /// actual change.
        /// </summary>
        public bool ShowBrowserSelection
        {
            get
            {
                return _showBrowserSelection;
            }
            set
            {
                if (value != _showBrowserSelection)
                {
                    this._showBrowserSelection = value;
                    this.SendPropertyChanged("ShowBrowserSelection");
                }
            }
        }

        /// <summary>
        /// Returns a localized summary of the connection record
        /// </summary>
        /// <returns>Localized summary of the connection record</returns>
        public override string ToString()
        {
            // The localized labels are fetched on every call, so the text follows the current
            // translation.
            string name = Translation.Get(NwbcTextID.SH_CONNECTION_SELECTION_DIALOG_NAME);
            string descrip = Translation.Get(NwbcTextID.SH_CONNECTION_SELECTION_DIALOG_DESCRIPTION);
            string server = Translation.Get(NwbcTextID.SH_CONNECTION_SELECTION_DIALOG_SERVER);
            string sapSysId = Translation.Get(NwbcTextID.TXT_NWBC_PD_RT_CONN_SYSTEM_ID);
            string comment = Translation.Get(NwbcTextID.SH_CONNECTION_SELECTION_DIALOG_COMMENT);

            // Produces label-value pairs separated by spaces, with a trailing space. Name and
            // Server are always included. Description, SID and Comment are skipped when null or
            // empty, so a record with only a name and server yields the name label, name, server
            // label and server.
            string tooltip = name + " " + this.Name + " ";

            if (this.Description != null && !this.Description.Equals(String.Empty))
            {
                tooltip += descrip + " " + this.Description + " ";
            }

            tooltip += server + " " + this.Server + " ";

            if (this.SID != null && !this.SID.Equals(String.Empty))
            {
                tooltip += sapSysId + " " + this.SID + " ";
            }

            if (this.Comment != null && !this.Comment.Equals(String.Empty))
            {
                tooltip += comment + " " + this.Comment + " ";
            }

            return tooltip;

        }


        /// <summary>
        /// CompareTo implementation that sorts the records by their respective names
        /// </summary>
        /// <param name="other">The instance to compare this to</param>
        /// <returns>-1, 0 or 1 depending on whether this instance objects is smaller, equal or greater</returns>
        public int CompareTo(ConnectionRecord other)
        {
            // Orders by Name using string.CompareTo, which is culture-sensitive, so sorted lists
            // follow the current culture's rules.
            return this.Name.CompareTo(other.Name);
        }


        /// <summary>
        /// Checks if the connection can be found in the specified text
        /// </summary>
        /// <param name="text">The text to look in</param>
        /// <returns>True if found, false otherwise</returns>
        public bool Contains(string text)
        {
            // Searches Name, Server, Description and Comment joined with spaces. Null Description
            // or Comment values are left out.
            String toCheck = Name + " " + Server;

            if (Description != null)
            {
                toCheck += " " + Description;
            }

            if (Comment != null)
            {
                toCheck += " " + Comment;
            }

            // Both sides are lowercased with the invariant culture, which makes the match
            // case-insensitive; for example, "ab" matches a record named "Prod AB".
            return toCheck.ToLowerInvariant().Contains(text.ToLowerInvariant());
        }

        #region Command implementations

        /// <summary>
        /// CommandModel with a <see cref="ConnectionRecord"/> for a use case where the view model is not available at creation time.
        /// That is e.g. from the row's context menu in SystemSelectionScreen.xaml
        /// </summary>
        /// 
        private class DeleteCommandModel : ViewCommandModel
        {
            private ConnectionRecord _record;

            public DeleteCommandModel(ConnectionRecord ConnectionRecordViewModel, string description)
                : base(ConnectionRecordViewModel, description)
            {
                this._record = ConnectionRecordViewModel;
            }


            /// <summary>
            /// Delete is enabled for a single selection when this record is not read-only. For a
            /// multiple selection it is enabled when at least one selected record is not read-only.
            /// </summary>
            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                // An inactive command is disabled and handled at once, before any tree lookup.
                if (!this.IsActive)
                {
                    e.CanExecute = false;
                    e.Handled = true;
                    return;
                }

                // The sender is either the row itself or a context menu item; in the menu case,
                // the row is the menu's PlacementTarget.
                ListViewItem item = sender as ListViewItem;
                if (item == null && sender is MenuItem)
                {
                    FrameworkElement fe = sender as FrameworkElement;

                    if (fe.Parent is ContextMenu)
                    {
                        ListViewItem lvi = ((ContextMenu)fe.Parent).PlacementTarget as ListViewItem;
                        if (lvi != null)
                        {
                            item = lvi;
                        }
                    }
                }
                
                if (item != null)
                {
                    ListBox list = UiUtil.Ancestor<ListBox>(item);
                    // With exactly one row selected, that row is taken to be this record, so only
                    // its own read-only flag is checked.
                    if (list.SelectedItems.Count == 1)
                    {
                        e.CanExecute = IsActive && !this._record.IsReadOnly;
                    }
                    else
                    {
                        e.CanExecute = false;
                        // The loop variable is a local that hides the _record field, so each
                        // selected record is checked in turn, not this one.
                        foreach (ConnectionRecord _record in list.SelectedItems)
                        {
                            if (!_record.IsReadOnly)
                            {
                                e.CanExecute = IsActive;
                                break;                                
                            }
                        }
                    }
                }
                else
                {
                    // A sender that cannot be traced back to a list row disables the command.
                    e.CanExecute = false;
                }

                e.Handled = true;
                
            }

            /// <summary>
            /// Deletes every selected record that is not read-only, and not only this record.
            /// Read-only entries in the selection are silently skipped.
            /// </summary>
            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                List<ConnectionRecord> selecteditems = new List<ConnectionRecord>();

                ListViewItem item = sender as ListViewItem;
                if (item == null && sender is MenuItem)
                {
                    FrameworkElement fe = sender as FrameworkElement;

                    if (fe.Parent is ContextMenu)
                    {
                        ListViewItem lvi = ((ContextMenu)fe.Parent).PlacementTarget as ListViewItem;
                        if (lvi != null)
                        {
                            item = lvi;
                        }
                    }
                }
                
                if (item != null)
                {
                    ListBox list = UiUtil.Ancestor<ListBox>(item);

                    foreach (ConnectionRecord rec in list.SelectedItems)
                    {
                        if (!rec.IsReadOnly)
                        {
                            selecteditems.Add(rec);
                        }
                    }

                    // If the sender cannot be resolved to a row, nothing is deleted and the event
                    // is left unhandled.
                    this._record._viewModel.DeleteConnections(selecteditems);
                }
            }
        }

        private class LogonCommandModel : ViewCommandModel
        {
            private ConnectionRecord _record;
            private bool _useSSO;
            private BrowserType _browser;

            public LogonCommandModel(ConnectionRecord ConnectionRecordViewModel, string description, bool useSSO, BrowserType browser)
                : base(ConnectionRecordViewModel, description)
            {
                this._record = ConnectionRecordViewModel;
                this._useSSO = useSSO;
                this._browser = browser;
            }


            /// <summary>
            /// Logon requires exactly one selected row; a context-menu sender is resolved to its
            /// row as in the other commands.
            /// </summary>
            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                if (!this.IsActive)
                {
                    e.CanExecute = false;
                    e.Handled = true;
                    return;
                }

                ListViewItem item = sender as ListViewItem;
                if (item == null && sender is MenuItem)
                {
                    FrameworkElement fe = sender as FrameworkElement;

                    if (fe.Parent is ContextMenu)
                    {
                        ListViewItem lvi = ((ContextMenu)fe.Parent).PlacementTarget as ListViewItem;
                        if (lvi != null)
                        {
                            item = lvi;
                        }
                    }
                }
                
                if (item != null)
                {
                    ListBox list = UiUtil.Ancestor<ListBox>(item);
                    e.CanExecute = (list.SelectedItems != null && list.SelectedItems.Count == 1);
                }
                else
                {
                    e.CanExecute = false;
                }


                // If we want to Logon but we miss the necessary prerequisites we have to disable the command
                if (!this._record.UsesSNC && !this._useSSO)
                {
                    // Example: a SAP GUI record with SncChoice 0 has UsesSNC false, so its
                    // without-SSO command (useSSO false) is disabled while the normal logon
                    // command stays available.
                    e.CanExecute = false;
                }

                e.Handled = true;
                
            }

            /// <summary>
            /// Logs on only this record, whatever else is selected in the list.
            /// </summary>
            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                List<ConnectionRecord> selecteditems = new List<ConnectionRecord>();
                selecteditems.Add(_record);

                // The sender must be a FrameworkElement; from a context menu the element passed on
                // becomes the menu's target row.
                FrameworkElement fe = sender as FrameworkElement;
                if (fe.Parent is ContextMenu)
                {
                    fe = (FrameworkElement)((ContextMenu)fe.Parent).PlacementTarget;
                }

                // The final argument is true for the without-SSO command, which tells the view
                // model to skip single sign-on; the browser is the one fixed when this command was
                // built.
                this._record._viewModel.ConnectWithSpecificBrowser(selecteditems, fe, this._browser, !this._useSSO);
                e.Handled = true;
            }
        }

        private class EditCommandModel : ViewCommandModel
        {
            private ConnectionRecord _record;

            public EditCommandModel(ConnectionRecord ConnectionRecordViewModel, string description)
                : base(ConnectionRecordViewModel, description)
            {
                this._record = ConnectionRecordViewModel;
            }

            /// <summary>
            /// Edit is enabled only for a single selected row whose record is not read-only.
            /// </summary>
            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                if (!this.IsActive)
                {
                    e.CanExecute = false;
                    e.Handled = true;
                    return;
                }

                ListViewItem item = sender as ListViewItem;
                if (item == null && sender is MenuItem)
                {
                    FrameworkElement fe = sender as FrameworkElement;

                    if (fe.Parent is ContextMenu)
                    {
                        ListViewItem lvi = ((ContextMenu)fe.Parent).PlacementTarget as ListViewItem;
                        if (lvi != null)
                        {
                            item = lvi;
                        }
                    }
                }
                
                if (item != null)
                {
                    ListBox list = UiUtil.Ancestor<ListBox>(item);
                    e.CanExecute = IsActive && 
                                   !this._record.IsReadOnly && 
                                   (list.SelectedItems != null && list.SelectedItems.Count == 1);
                }
                else
                {
                    e.CanExecute = false;
                }

                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                // Opens the editor for this record; the selection is not consulted here.
                this._record._viewModel.EditConnection(this._record);
            }
        }

        private class ShowSystemStatusCommandModel : ViewCommandModel
        {
            private readonly ConnectionRecord _record;

            public ShowSystemStatusCommandModel(ConnectionRecord connectionRecordViewModel, string description) : base(connectionRecordViewModel, description)
            {
                _record = connectionRecordViewModel;
            }

            /// <summary>
            /// Needs a non-null SID, exactly one selected row, and the view model's flag that a
            /// single-system status URL is available.
            /// </summary>
            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                // A null SID disables the command before any tree lookup; an empty SID passes this
                // check.
                if (!IsActive || _record.SID == null)
                {
                    e.CanExecute = false;
                    e.Handled = true;
                    return;
                }

                ListViewItem item = sender as ListViewItem;
                if (item == null && sender is MenuItem)
                {
                    FrameworkElement fe = sender as FrameworkElement;

                    if (fe.Parent is ContextMenu)
                    {
                        ListViewItem lvi = ((ContextMenu)fe.Parent).PlacementTarget as ListViewItem;
                        if (lvi != null)
                        {
                            item = lvi;
                        }
                    }
                }

                if (item != null)
                {
                    ListBox list = UiUtil.Ancestor<ListBox>(item);
                    e.CanExecute = IsActive &&
                                   list.SelectedItems != null && list.SelectedItems.Count == 1 &&
                                   _record._viewModel.singleSystemStatusURLAvailable;
                }
                else
                {
                    e.CanExecute = false;
                }

                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                // Shows the status for this record only.
                _record._viewModel.ShowSingleConnectionSystemStatus(_record);
            }
        }
        #endregion

        #region IsActive
        /// <summary>
        /// Deactivates every command, so each OnQueryEnabled reports the command as not executable
        /// until ActivateCommands runs again.
        /// </summary>
        internal override void DeactivateCommands()
        {
            this._logonCommand.Deactivate();
            this._logonWithoutSSOCommand.Deactivate();
            this._logonWithIECommand.Deactivate();
            this._logonWithChromeCommand.Deactivate();
            this._logonWithIEExternalCommand.Deactivate();
            this._deleteCommand.Deactivate();
            this._editCommand.Deactivate();
            this._showSystemStatusCommand.Deactivate();
        }

        /// <summary>
        /// Called at the end of the main constructor, so every command starts out active.
        /// </summary>
        internal override void ActivateCommands()
        {
            this._logonCommand.Activate();
            this._logonWithoutSSOCommand.Activate();
            this._logonWithIECommand.Activate();
            this._logonWithChromeCommand.Activate();
            this._logonWithIEExternalCommand.Activate();
            this._deleteCommand.Activate();
            this._editCommand.Activate();
            this._showSystemStatusCommand.Activate();
        }
        #endregion
    }
}
