/*
 * Shows a prompt message with a text box for the answer, and fills the text box with the default
 * text only when IsSet accepts it.
 */
using System.Windows.Controls;
using dramevel.nw.nwbc.browser.external;

namespace dramevel.nw.nwbc.core.implementation.ui.dialogs
{
	/// <summary>
	/// Interaction logic for PromptCanvas.xaml
	/// </summary>
	public partial class PromptCanvas : UserControl
	{
        public PromptCanvas(string message, string defaultText)
        {
            InitializeComponent();
            _messageLabel.Content = message;
            if (defaultText.IsSet())
            {
                _promptTextbox.Text = defaultText;
            }
        }
	}
}
