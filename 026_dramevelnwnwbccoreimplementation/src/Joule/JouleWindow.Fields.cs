using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.Joule
{
    public partial class JouleWindow
    {
        /// <summary>The text block of the window's template that screen readers read.</summary>
        private TextBlock _screenReaderText;

        /// <summary>Set when the user closed (hid) the window with its close button.</summary>
        private bool _isClosing;
    }
}
