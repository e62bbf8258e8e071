using System;
using System.Linq;
using System.Windows.Input;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.core.implementation.LogonPad.ViewModels;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.core.implementation.LogonPad;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.Models
{
	/// <summary>
	/// Wraps one message server entry for the add-system dialog, offering text filtering, a display
	/// label and a create-connection command.
	/// </summary>
	class MessageServerRecord : ViewModel
	{
		private NewSapLogonConnectionCommandModel _newSapLogonConnectionCommand;
        private AddSystemViewModel _addSystemViewModel;

        private String _host;
        private String _port;
        private String _routerid;
        private String _ldapid;

        public String GUID { get; set; }

        /// <summary>
        /// Gets or sets the name of the message server user record.
        /// </summary>
        /// <value>
        /// The name.
        /// </value>
        public String Name { get; set; }

        /// <summary>
        /// Gets or sets the description of the message server user record.
        /// </summary>
        /// <value>
        /// The description.
        /// </value>
        public String Description { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="MessageServerRecord"/> class.
        /// </summary>
        /// <param name="addSystemViewModel"> The parent view model</param>
        public MessageServerRecord(AddSystemViewModel addSystemViewModel)
		{
            // This constructor leaves host, port, router, LDAP group, GUID, name and description
            // unset, so callers fill them through the property setters afterwards.
            _newSapLogonConnectionCommand = new NewSapLogonConnectionCommandModel(this, Translation.Get(NwbcTextID.SH_SAPGUI_CONNECTION));

            _addSystemViewModel = addSystemViewModel;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MessageServerRecord"/> class.
        /// </summary>
        /// <param name="msServer">The message server</param>
        /// <param name="addSystemViewModel"> The parent view model</param>
        public MessageServerRecord(MessageServer msServer, AddSystemViewModel addSystemViewModel)
        {
            // Each field is copied once here; later changes to msServer do not reach this record,
            // and the setters raise no change notification.
            _host = msServer.Host;
            _port = msServer.Port;
            _routerid = msServer.Routerid;
            _ldapid = msServer.Ldapid;
            this.GUID = msServer.GUID;
            this.Name = msServer.Name;
            this.Description = msServer.Description;

            // The command is built before the parent view model is stored; it reads the parent
            // only on execute, so this order is harmless.
            _newSapLogonConnectionCommand = new NewSapLogonConnectionCommandModel(this, Translation.Get(NwbcTextID.SH_SAPGUI_CONNECTION));

            _addSystemViewModel = addSystemViewModel;
        }

        /// <summary>
        /// Determines whether the <paramref name="text" /> can be matched.
        /// </summary>
        /// <param name="text">The text.</param>
        /// <returns><c>true</c> if the entry can be matched using the specified text; otherwise, <c>false</c>.</returns>
        public bool Contains(String text)
        {
            // filter by name and description, case insensitive
            String compareString = Name;
            if (Description != null)
            {
                // The separating space lets a filter span the end of the name and the start of the
                // description, e.g. "prd main" matches Name "PRD" with Description "Main system".
                compareString += " " + Description;
            }
            // Name may be null when Description is set; the concatenation then yields " " plus the
            // description, so a null Name alone reaches ToLowerInvariant and throws. A null text
            // argument throws as well, and an empty text matches every record.
            return compareString.ToLowerInvariant().Contains(text.ToLowerInvariant());
        }

        /// <summary>
        /// Returns a <see cref="System.String" /> that represents this instance.
        /// </summary>
        /// <returns></returns>
        public override String ToString()
        {
            String description = Translation.Get(NwbcTextID.SH_CONNECTION_SELECTION_DIALOG_DESCRIPTION);
            String label = Translation.Get(NwbcTextID.TXT_NWBC_PD_RT_CONN_SYSTEM_ID);
            String result = "";

            // Empty parts are skipped so the label carries no dangling caption; with both empty
            // the result is an empty string, and a non-empty result always ends in a space.
            if (Name != null && !Name.Equals(String.Empty))
            {
                // Name is shown behind the system ID caption, e.g. caption "System ID" and Name
                // "PRD" give "System ID PRD ".
                result += label + " " + Name + " ";
            }
            if (Description != null && !Description.Equals(String.Empty))
            {
                result += description + " " + Description + " ";
            }
            return result;
        }

        /// <summary>
		/// Gets the command to create a new connection defintion.
		/// </summary>
		/// <value>
		/// The new SAP logon connection command.
		/// </value>
		public CommandModel NewSapLogonConnectionCommand
		{
			get { return _newSapLogonConnectionCommand; }
        }

        /// <summary>
		/// Gets or sets the server host name.
		/// </summary>
		/// <value>
		/// The host.
		/// </value>
		public String Host
        {
            get
            {
                return _host;
            }
            set
            {
                _host = value;
            }
        }

        /// <summary>
        /// Gets or sets the port number.
        /// </summary>
        /// <value>
        /// The port.
        /// </value>
        public String Port
        {
            get
            {
                return _port;
            }
            set
            {
                _port = value;
            }
        }

        /// <summary>
        /// Gets or sets the routerid.
        /// </summary>
        /// <value>
        /// The routerid.
        /// </value>
        public String Routerid
        {
            get
            {
                return _routerid;
            }
            set
            {
                _routerid = value;
            }
        }

        /// <summary>
        /// Gets or sets the LDAP registration group.
        /// </summary>
        /// <value>
        /// The ldapid.
        /// </value>
        public String Ldapid
        {
            get
            {
                return _ldapid;
            }
            set
            {
                _ldapid = value;
            }
        }

        /// <summary>
        /// Deactivates all commands of this view model
        /// This is used to ensure no key bindings leak
        /// </summary>
        internal override void DeactivateCommands()
        {
            // Deactivation only flips the command state; OnQueryEnabled then reports it as not
            // executable until ActivateCommands runs.
            _newSapLogonConnectionCommand.Deactivate();
        }

        /// <summary>
        /// Activates all commands of this view model
        /// </summary>
        internal override void ActivateCommands()
        {
            _newSapLogonConnectionCommand.Activate();
        }

        /// <summary>
		/// The command model to create a new connection from the message server
		/// </summary>
		private class NewSapLogonConnectionCommandModel : ViewCommandModel
		{
			/// <summary>
			/// Initializes a new instance of the <see cref="NewSapLogonConnectionCommandModel"/> class.
			/// </summary>
			/// <param name="messageServerRecordViewModel">The message server user record view model.</param>
			/// <param name="description">The description.</param>
			public NewSapLogonConnectionCommandModel(MessageServerRecord messageServerRecordViewModel, String description)
				: base(messageServerRecordViewModel, description)
			{
			}

			/// <summary>
			/// Called when query of the command state is happening
			/// </summary>
			/// <param name="sender">The command sender</param>
			/// <param name="e">The command event arguments</param>
			public override void OnQueryEnabled(Object sender, CanExecuteRoutedEventArgs e)
			{
				// CanExecute is left at its default while the command is inactive, yet the event
				// is still marked handled so no outer binding enables it.
				if (IsActive)
				{
					e.CanExecute = true;
				}
				e.Handled = true;
			}

			/// <summary>
			/// The owning record hands itself to its parent view model, which builds the new
			/// connection from its host, port and group data.
			/// </summary>
			public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
			{
                (_viewModel as MessageServerRecord)._addSystemViewModel.CreateNewSapLogonConnection(_viewModel as MessageServerRecord);
			}
        }
	}
}
