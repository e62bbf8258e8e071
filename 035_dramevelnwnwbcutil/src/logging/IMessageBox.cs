namespace dramevel.nw.nwbc.util.logging
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Shows messages to the user; implemented by the program's UI. Show returns the chosen button.
    /// </summary>
    public interface IMessageBox
    {
        string Show(string title, string message, MessageIcon icon, bool preventShutDownOnClosing, string optionalDefaultButton,
            params string[] buttons);

        string Show(string title, string message, MessageIcon icon, bool preventShutDownOnClosing, string optionalDefaultButton,
            string choiceId, bool permanentlyPersistChoice, bool canChoiseExpire, TimeSpan willExpireIn, params string[] buttons);

        void ShowSystemMessage(string title, SystemMessage message, bool preventShutDownOnClosing, string optionalDefaultButton,
            params string[] buttons);

        void ShowSystemMessage(string title, List<SystemMessage> messages, bool preventShutDownOnClosing, string optionalDefaultButton,
            params string[] buttons);
    }

    /// <summary>A message of a back-end system, shown through <see cref="IMessageBox.ShowSystemMessage(string, SystemMessage, bool, string, string[])"/>.</summary>
    public class SystemMessage
    {
        /// <summary>The message's text; the dialog shows it as a line of its message.</summary>
        public string Text { get; set; }

        public override string ToString() => Text;
    }
}
