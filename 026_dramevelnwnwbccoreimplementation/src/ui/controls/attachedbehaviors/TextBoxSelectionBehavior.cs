using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation.ui.controls.speedbar;

namespace dramevel.nw.nwbc.core.implementation.ui.controls.attachedbehaviors
{
	/// <summary>
	/// Registers class handlers for every TextBox in the process. Call EnableExtendedSelection
	/// once, because each call adds another set of handlers.
	/// </summary>
	public static class TextBoxSelectionBehavior
	{
		/// <summary>
		/// Call this method to enable extended textbox selection behaviors. (e.g. SelectAll on GotKeyboardFocus)
		/// </summary>
		public static void EnableExtendedSelection()
		{
			// select all the text when a TextBox received the keyboard focus
			EventManager.RegisterClassHandler(typeof(TextBox), UIElement.GotKeyboardFocusEvent, new RoutedEventHandler(TextBox_GotKeyBoardFocus));

			// select all the text when a TextBox is double clicked
			EventManager.RegisterClassHandler(typeof(TextBox), Control.MouseDoubleClickEvent, new RoutedEventHandler(TextBox_MouseDoubleClick));

			// ignore the mouse click when the TextBox is not focused
			EventManager.RegisterClassHandler(typeof(TextBox), UIElement.PreviewMouseLeftButtonDownEvent, new RoutedEventHandler(SelectivelyIgnoreMouseButton));
		}

		/// <summary>
		/// This method indicates all behavior to ignore a mouse click, if the focus is elsewhere.
		/// </summary>
		/// <param name="sender">the related textBox</param>
		/// <param name="e">event arguments</param>
		private static void SelectivelyIgnoreMouseButton(object sender, RoutedEventArgs e)
		{
			if (sender is TextBox textBox)
			{
				// a triple click into an already focused text box selects all text
				if (e is MouseButtonEventArgs mouseButtonEventArgs)
				{
					// ClickCount counts consecutive presses within the double-click time, so 3 is
					// the third press of a triple click.
					int clickCount = mouseButtonEventArgs.ClickCount;

					if (textBox.IsKeyboardFocusWithin && clickCount == 3)
					{
						textBox.SelectAll();
					}
				}
                
				// Marking the press handled stops the TextBox from placing the caret. Focus() then
				// raises GotKeyboardFocus, which selects all the text.
				if (!textBox.IsKeyboardFocusWithin)
				{
					// if the text box is not yet focused, give it the keyboard focus and select the text
					e.Handled = true;
					textBox.Focus();
				}
			}
		}

		/// <summary>
		/// This method indicates all behavior performed, when a TextBox is got keyboard focus.
		/// </summary>
		/// <param name="sender">the related textBox</param>
		/// <param name="e">event arguments</param>
		private static void TextBox_GotKeyBoardFocus(object sender, RoutedEventArgs e)
		{
			TextBox textBox = sender as TextBox;
			// LaunchTextBox is excluded from the unconditional select-all. It selects only when
			// focus arrives while the mouse is over it, so focus gained another way leaves its
			// selection alone.
			if (textBox != null && !(textBox is LaunchTextBox))
			{
				// for better readability we don't use SelectAll() in SelectivelyIgnoreMouseButton(), but do it on GotKeyBoardFocus
				textBox.SelectAll();
			}
			else if (textBox is LaunchTextBox)
			{
				// just select all when mouse was over textbox when input got focus.
				if (textBox.IsMouseOver)
				{
					textBox.SelectAll();
				}
			}
		}

		/// <summary>
		/// This method indicates all behavior performed, when a TextBox has been double clicked.
		/// </summary>
		/// <param name="sender">the related textBox</param>
		/// <param name="e">event arguments</param>
		private static void TextBox_MouseDoubleClick(object sender, RoutedEventArgs e)
		{
			if (sender is TextBox textBox)
			{
				// If the text box is not yet focused, SelectivelyIgnoreMouseButton() will be executed first anyway
				if (!textBox.IsKeyboardFocusWithin)
				{
					// Only the unfocused case selects everything. A double click in a focused box
					// keeps the default word selection.
					textBox.SelectAll();
				}
			}
		}
	}
}
