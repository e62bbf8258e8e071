using System;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.desktopagent.runtime
{
    /// <summary>
    /// This message box is used during the early NWBC Desktop agent life cycle prior to GUI 
    /// availability. 
    /// </summary>
    public class ConfigurationMessageDialog : IMessageBox
    {
        /// <summary>
        /// Shows a message with default choices by using the default constructor.
        /// </summary>
        /// <param name="title">Propsed title of the message box.</param>
        /// <param name="message">message body.</param>
        /// <param name="icon">information or error-icon to be displayed.</param>
        /// <param name="preventShutDownOnClosing">
        /// Shows that the application cannot be closed in case the user cancels the
        /// message box, e.g. when the agent has been triggered to do so.
        /// </param>
        /// <param name="optionalDefaultButton">defines the default-button to be used.</param>
        /// <param name="buttons">
        /// the string array defining the label of the buttons to be displayed.
        /// </param>

        /// <returns>returns the label of the choice the user has made.</returns>
        public string Show( string title,
                       string message,
                       MessageIcon icon,
                       bool preventShutDownOnClosing,
                       string optionalDefaultButton,
                       params string[] buttons )
        {
            // Before any window exists there is nothing to show, so the message is only written to
            // the verbose log and the title, icon and buttons are ignored.
            Log.Verbose( message );
            // The empty string stands for "no choice made", since no button can be pressed;
            // callers comparing the result with a button label will never match.
            return "";
        }

        /// <summary>
        /// Shows a message with default choices by using the default constructor.
        /// </summary>
        /// <param name="title">Propsed title of the message box.</param>
        /// <param name="message">message body.</param>
        /// <param name="icon">information or error-icon to be displayed.</param>
        /// <param name="preventShutDownOnClosing">
        /// Shows that the application cannot be closed in case the user cancels the
        /// message box, e.g. when the agent has been triggered to do so.
        /// </param>
        /// <param name="optionalDefaultButton">defines the default-button to be used.</param>
        /// <param name="choiceId">uniquly describes the choice to persist.</param>
        /// <param name="permanentlyPersistChoice">
        /// Decides whether to persist the choice permanently or for the the application lifetime only.
        /// </param>
        /// <param name="canChoiseExpire">
        /// Defines whether or not to save a particular return value. If set to false this will not save the choice.
        /// </param>
        /// <param name="willExpireIn">
        /// Duration time span the choice will be valid.
        /// </param>
        /// <param name="buttons">
        /// the string array defining the label of the buttons to be displayed.
        /// </param>
        /// <returns>returns the label of the choice the user has made.</returns>
        public string Show( String title,
                       String message,
                       MessageIcon icon,
                       bool preventShutDownOnClosing,
                       String optionalDefaultButton,
                       String choiceId,
                       bool permanentlyPersistChoice,
                       bool canChoiseExpire = false,
                       TimeSpan willExpireIn = new TimeSpan(),
                       params String[] buttons )
        {
            // Same as the overload above: the choice id and persistence arguments are ignored, so
            // nothing is stored and a later call with the same id still returns an empty string.
            Log.Verbose( message );
            // No choice is persisted here, so every call returns the empty string regardless of
            // permanentlyPersistChoice or willExpireIn.
            return "";
        }
    }
}
