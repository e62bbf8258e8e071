using System.Windows;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// This is a extended TextBox container, which provides the means to keep an initial text.
    /// </summary>
    public class TextBoxExtended : TextBox
    {
        /// <summary>
        /// property to bind the initial text.
        /// </summary>
        public static readonly DependencyProperty InitialTextProperty = DependencyProperty.Register(
            "InitialText", typeof(string), typeof(TextBoxExtended), new UIPropertyMetadata(""));

        /// <summary>
        /// The initial text
        /// </summary>
        public string InitialText
        {
            // InitialText is stored apart from Text and defaults to an empty string. Nothing in
            // this class compares or copies the two.
            get { return (string)GetValue(InitialTextProperty); }
            set { SetValue(InitialTextProperty, value); }
        }
    }
}
