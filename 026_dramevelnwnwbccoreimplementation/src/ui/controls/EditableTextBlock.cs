/*
 * A content control that swaps its content between a text block and a text box. Changes to Text
 * reach the text block through the property callback. Setting IsInEditMode copies Text into the
 * box, shows it, focuses it and selects all. Enter, or losing focus while editing, writes the box
 * text back to Text and ends editing. Escape ends editing without writing. Text binds two-way by
 * default, so a committed edit reaches the bound source.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// A text that turns into a text box while <see cref="IsInEditMode"/> is set: Enter or leaving
    /// the box takes the edited text, Escape keeps the old one.
    /// </summary>
    public class EditableTextBlock : ContentControl
    {
        public static readonly DependencyProperty TextProperty = DependencyProperty.Register(
            "Text", typeof(string), typeof(EditableTextBlock), new FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((EditableTextBlock)d).ShowText()));

        public static readonly DependencyProperty IsInEditModeProperty = DependencyProperty.Register(
            "IsInEditMode", typeof(bool), typeof(EditableTextBlock), new PropertyMetadata(false, (d, e) => ((EditableTextBlock)d).OnEditModeChanged((bool)e.NewValue)));

        private readonly TextBlock _textBlock = new TextBlock { VerticalAlignment = VerticalAlignment.Center, TextTrimming = TextTrimming.CharacterEllipsis };
        private readonly TextBox _textBox = new TextBox { VerticalAlignment = VerticalAlignment.Center };

        public EditableTextBlock()
        {
            Content = _textBlock;
            // Enter commits the edit. Escape only clears the edit mode, so Text keeps its old
            // value.
            _textBox.KeyDown += (sender, e) =>
            {
                if (e.Key == Key.Enter)
                {
                    Text = _textBox.Text;
                    IsInEditMode = false;
                }
                else if (e.Key == Key.Escape)
                {
                    IsInEditMode = false;
                }
            };
            _textBox.LostKeyboardFocus += (sender, e) =>
            {
                // After Enter or Escape the edit mode is already off when the box loses focus, so
                // no second write happens. This guard is also why text typed before Escape is not
                // saved.
                if (IsInEditMode)
                {
                    Text = _textBox.Text;
                    IsInEditMode = false;
                }
            };
        }

        public string Text
        {
            get => (string)GetValue(TextProperty);
            set => SetValue(TextProperty, value);
        }

        public bool IsInEditMode
        {
            get => (bool)GetValue(IsInEditModeProperty);
            set => SetValue(IsInEditModeProperty, value);
        }

        /// <summary>
        /// Runs on every Text change, even during editing, so the block shows the value again when
        /// editing ends.
        /// </summary>
        private void ShowText() => _textBlock.Text = Text;

        protected virtual void OnEditModeChanged(bool editing)
        {
            if (editing)
            {
                // The box is filled from Text each time editing starts, so text left over from an
                // edit cancelled with Escape is discarded.
                _textBox.Text = Text;
                Content = _textBox;
                _textBox.Focus();
                _textBox.SelectAll();
            }
            else
            {
                Content = _textBlock;
            }
        }
    }
}
