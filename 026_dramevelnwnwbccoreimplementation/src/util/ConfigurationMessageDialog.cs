/*
 * Implements IMessageBox by turning each call into a MessageDialog.Form and passing it to
 * MessageDialog. Both Show overloads map the icon through ConvertIcon, set options on the form and
 * return the string that MessageDialog.Show returns. The ShowSystemMessage overloads always use
 * the Information icon and return nothing. Every option is assigned to the form before the show
 * call, because the form is the only thing passed on.
 */
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.util.logging;
using System;
using System.Collections.Generic;

namespace dramevel.nw.nwbc.core.implementation.util
{
    /// <summary>
    /// Shows simple canonical message box WPF ui. 
    /// </summary>
    public class ConfigurationMessageDialog : IMessageBox
    {
        /// <see cref="IMessageBox.Show"/>
        public string Show(string title, 
                           string message, 
                           MessageIcon icon, 
                           bool preventShutDownOnClosing, 
                           string optionalDefaultButton, 
                           params string[] buttons)
        {
            // The interface icon enum is mapped onto the canvas enum, since the form only accepts
            // the latter.
            MessageDialogCanvas.Icon iconTypeForward = this.ConvertIcon(icon);
            MessageDialog.Form dialog = new MessageDialog.Form(title, message, iconTypeForward, optionalDefaultButton, buttons);
            // This must be set before MessageDialog.Show, which receives the finished form.
            dialog.PreventShutDownOnClosing = preventShutDownOnClosing;                                  
            // Returns the string from MessageDialog.Show unchanged, presumably one of the given
            // buttons.
            return MessageDialog.Show(dialog);
        }

        /// <see cref="IMessageBox.Show"/>
        public string Show(string title, 
                           string message, 
                           MessageIcon icon, 
                           bool preventShutDownOnClosing, 
                           string optionalDefaultButton, 
                           string choiceId, 
                           bool permanentlyPersistChoice, 
                           bool canChoiseExpire, 
                           TimeSpan willExpireIn, 
                           params string[] buttons)
        {
            MessageDialogCanvas.Icon iconTypeForward = this.ConvertIcon(icon);
            MessageDialog.Form dialog = new MessageDialog.Form(title, message, iconTypeForward, optionalDefaultButton, buttons);
            dialog.ChoiceId = choiceId;                       
            dialog.PreventShutDownOnClosing = preventShutDownOnClosing;
            // This overload always uses the remembered-default-button choice type, whatever the
            // caller passes, so choiceId has to identify the stored choice.
            dialog.ChoiceType = MessageDialog.Form.ChoiceT.DoNotShowAgainRememberDefaultBtn;
            dialog.PermanentlyPersistChoice = permanentlyPersistChoice;
            dialog.CanChoiseExpire = canChoiseExpire;
            // The expiry span is copied even when canChoiseExpire is false; the form decides
            // whether to use it.
            dialog.WillExpireInTimeSpan = willExpireIn;            
            return MessageDialog.Show(dialog);
        }

        /// <see cref="IMessageBox.ShowSystemMessage(string, SystemMessage, bool, string, string[])"/>
        public void ShowSystemMessage(string title,
                                      SystemMessage message,
                                      bool preventShutDownOnClosing,
                                      string optionalDefaultButton,
                                      params string[] buttons)
        {
            // A single system message uses the form constructor that takes a SystemMessage instead
            // of plain text, always with the Information icon.
            MessageDialog.Form dialog = new MessageDialog.Form(title, message, MessageDialogCanvas.Icon.Information, optionalDefaultButton, buttons);
            dialog.PreventShutDownOnClosing = preventShutDownOnClosing;
            MessageDialog.ShowSystemMessage(dialog);
            // result as string can be ignored, as system messages are not showing a result state
            return;
        }

        /// <see cref="IMessageBox.ShowSystemMessage(string, List{SystemMessage}, bool, string, string[])"/>
        public void ShowSystemMessage(string title,
                                      List<SystemMessage> messages,
                                      bool preventShutDownOnClosing,
                                      string optionalDefaultButton,
                                      params string[] buttons)
        {
            // Same as the single-message overload, but the whole list goes into one form and is
            // shown in one dialog.
            MessageDialog.Form dialog = new MessageDialog.Form(title, messages, MessageDialogCanvas.Icon.Information, optionalDefaultButton, buttons);
            dialog.PreventShutDownOnClosing = preventShutDownOnClosing;
            MessageDialog.ShowSystemMessage(dialog);
            // result as string can be ignored, as system messages are not showing a result state
            return;
        }

        /// <summary>
        /// Maps the four named interface icons one-to-one onto the canvas icons.
        /// </summary>
        private MessageDialogCanvas.Icon ConvertIcon(MessageIcon icon)
        {
            MessageDialogCanvas.Icon iconTypeZero;
            switch (icon)
            {
                case MessageIcon.Error:
                    iconTypeZero = MessageDialogCanvas.Icon.Error;
                    break;
                case MessageIcon.Warning:
                    iconTypeZero = MessageDialogCanvas.Icon.Warning;
                    break;
                case MessageIcon.Information:
                    iconTypeZero = MessageDialogCanvas.Icon.Information;
                    break;
                case MessageIcon.Success:
                    iconTypeZero = MessageDialogCanvas.Icon.Success;
                    break;
                // Any other value, including numbers outside the named members, falls back to
                // None.
                default:
                    iconTypeZero = MessageDialogCanvas.Icon.None;
                    break;
            };
            return iconTypeZero;
        }
    }
}
