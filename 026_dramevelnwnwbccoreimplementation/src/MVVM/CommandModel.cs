using System.ComponentModel;
using System.Windows;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    /// <summary>
    /// Base for UI commands: a command, a text kept in step with it, and an on/off state that
    /// command bindings read through OnQueryEnabled.
    /// </summary>
    public abstract class CommandModel : INotifyPropertyChanged
    {
        private string _description;
        private bool _isActive;
        public abstract void OnExecute(object sender, ExecutedRoutedEventArgs e);

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        protected void SendPropertyChanged(string propName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propName));
            }
        }
        #endregion
        #region properties

        /// <summary>
        /// Description that should be displayed in the UI.<br/>
        /// To change Description, the Command of this CommandModel must be a RoutedUICommand.
        /// </summary>
        public string Description
        {
            get
            {
                return _description;
            }
            set
            {
                // Only a RoutedUICommand carries a text. For any other command, or none, the new
                // value is dropped and the getter keeps the old one.
                if (_description != value)
                {
                    var uiCmd = Command as RoutedUICommand;
                    if (Command!=null && uiCmd!=null)
                    {
                        uiCmd.Text = value;
                        _description = value;
                        // notify UI
                        SendPropertyChanged("Description");
                    }
                }
            }
        }
        /// <summary>
        /// command symbol - for context menu entries
        /// </summary>
        public ICommand Command {get; set;}

        /// <summary>
        /// Starts false, so a new command reports itself disabled until Activate is called.
        /// </summary>
        public bool IsActive
        {
            get { return _isActive; }
        }
        #endregion

        /// <summary>
        /// Default constructor.
        /// </summary>
        public CommandModel()
        {
            // The command has no text here, so Description stays null.
            Command = new RoutedUICommand();
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="description">The description/text for the command</param>
        public CommandModel(string description)
        {
            // Command must be set before Description, because the setter ignores the value while
            // Command is not a RoutedUICommand.
            Command = new RoutedUICommand {Text = description};
            Description = description;
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="command">The command</param>
        public CommandModel(ICommand command)
        {
            // no description here - there is no property in ICommand
            Command = command;
        }

        /// <summary>
        /// Determines whether the command can be executed or not
        /// </summary>
        /// <param name="sender">sender</param>
        /// <param name="e">event data</param>
        public virtual void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            // Marking the query handled stops it routing further. Activate and Deactivate raise
            // nothing, so a change only shows at the next requery.
            e.CanExecute = _isActive;
            e.Handled = true;
        }

        /// <summary>
        /// Wird von UI Elements in der Entruschtung aufgerufen, wenn diese nicht den <see cref="OnExecute"/> Methode<br/>
        /// verwenden können.
        /// </summary>
        public virtual void ExecuteWithoutUiElement(object sender)
        {
            // The event data is null here, so every OnExecute override must cope with a null
            // argument.
            OnExecute(sender, null);
        }

        internal void Deactivate()
        {
            _isActive = false;
        }

        internal void Activate()
        {
            _isActive = true;
        }
    }
}
