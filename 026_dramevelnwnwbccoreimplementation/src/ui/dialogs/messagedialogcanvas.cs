using System;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.util;
using MessageDialog = dramevel.nw.nwbc.core.implementation.ui.windows.MessageDialog;

namespace dramevel.nw.nwbc.core.implementation.ui.dialogs
{
	/// <summary>
	/// The content of the message dialog.
	/// It contains an optional icon next to a message text.
	/// The message can also have a choice, which the user can select.
	/// </summary>
    public partial class MessageDialogCanvas : Grid
    {
        /// <summary>
	    /// Icons used in popup messages.
	    /// </summary>
        public enum Icon
        {
            /// <summary>
            /// no icon
            /// </summary>
            None,
            /// <summary>
            /// success icon
            /// </summary>
            Success,

            /// <summary>
            /// A neutral information icon
            /// </summary>
            Information,

            /// <summary>
            /// A warning icon
            /// </summary>
            Warning,

            /// <summary>
            /// An error icon
            /// </summary>
            Error
        };

        /// <summary>
        /// Converts a form object into a WPF object containing the UI of the form.
        /// </summary>
        internal MessageDialogCanvas(MessageDialog.Form form)
        {
            InitializeComponent();

            // show checkbox if there is a Choice displayed
            if (form.ChoiceId.IsSet())
            {
                // The checkbox is collapsed in the XAML and appears only when a choice id is set.
                _rememberChoiceCheckbox.Visibility = Visibility.Visible;
		        NwbcTextID choiceTextId;
		        switch (form.ChoiceType)
		        {
		            case MessageDialog.Form.ChoiceT.DoNotShowAgainRememberThisChoice:
		            case MessageDialog.Form.ChoiceT.DoNotShowAgainRememberDefaultBtn:
			            // Both "do not show again" choice types use the same wording. Only the
			            // persistence flag picks between the permanent text and the session text.
			            choiceTextId = form.PermanentlyPersistChoice
											        ? NwbcTextID.SH_DO_NOT_SHOW_AGAIN
											        : NwbcTextID.SH_DO_NOT_SHOW_AGAIN_SESSION;
			            break;
		            // Any other choice type gets the "remember choice" wording.
		            default:
			            choiceTextId = form.PermanentlyPersistChoice
											        ? NwbcTextID.SH_REMEMBER_CHOICE_PERMANENTLY
											        : NwbcTextID.SH_REMEMBER_CHOICE_SESSION;
			            break;
                }
		        _rememberChoiceCheckbox.Content = Translation.Get(choiceTextId);
	        }
        }

        /// <summary>
        /// Sets the message text in the dialog.
        /// This handles conversion of linefeeds into 
        /// line breaks (which are not handled by the text block itself).
        /// </summary>
        public void SetMessage(string message)
        {
            // Inlines are only appended, never cleared, so calling this again adds to the text
            // already shown.
            while (true)
            {
                // Only '\n' is matched, so a "\r\n" pair leaves its '\r' at the end of the
                // preceding Run.
                var index = message.IndexOf('\n');
                if (index < 0)
                {
                    // The text after the last '\n' is added here. With no '\n' at all it is the
                    // whole message, and an empty message still adds one empty Run.
                    _message.Inlines.Add(new Run(message));
                    break;
                }

                // Each line becomes its own Run followed by a LineBreak. For example, "a\nb" gives
                // Run("a"), LineBreak, Run("b"), and a trailing '\n' ends with an empty Run.
                _message.Inlines.Add(new Run(message.Substring(0, index)));
                _message.Inlines.Add(new LineBreak());
                message = message.Substring(index + 1);
            }

            // The width is capped so the wrapping TextBlock breaks long lines instead of widening
            // the dialog.
            _message.MaxWidth = 500;
        }

        /// <summary>
        /// Show the icon.
        /// </summary>
        public void SetIcon(Icon icon)
        {
            if (icon == Icon.None)
            {
                // With no icon the whole area is collapsed, so its fixed 32-pixel width and right
                // margin take no space.
                _iconArea.Visibility = Visibility.Collapsed;
            }
            else
            {
                _iconArea.Visibility = Visibility.Visible;
                // All four images share one Canvas, so every image is hidden before one is shown.
                // Otherwise an icon from an earlier call would stay visible underneath.
                _errorIcon.Visibility = Visibility.Collapsed;
                _warningIcon.Visibility = Visibility.Collapsed;
                _informationIcon.Visibility = Visibility.Collapsed;
                _successIcon.Visibility = Visibility.Collapsed;
                switch (icon)
                {
                    case Icon.Error:
                        _errorIcon.Visibility = Visibility.Visible;
                        break;
                    case Icon.Warning:
                        _warningIcon.Visibility = Visibility.Visible;
                        break;
                    case Icon.Information:
                        _informationIcon.Visibility = Visibility.Visible;
                        break;
                    case Icon.Success:
                        _successIcon.Visibility = Visibility.Visible;
                        break;
                }
            }
        }
    }
}
