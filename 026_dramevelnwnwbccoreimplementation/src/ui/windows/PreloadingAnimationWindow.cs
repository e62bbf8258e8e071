/*
 * Shows a borderless, always-on-top splash window in the middle of the screen, with a dot
 * animation above one line of text. The animation plays while the window is open, and callers
 * change the message through SetText.
 */
using System.Windows;
using System.Windows.Controls;
using dramevel.nw.nwbc.core.implementation.ui.controls;

namespace dramevel.nw.nwbc.core.implementation.ui.windows
{
    /// <summary>The small window with a loading animation and a text shown while the runtime loads data before any shell window exists.</summary>
    internal class PreloadingAnimationWindow : Window
    {
        private readonly TextBlock _text = new TextBlock { Margin = new Thickness(12), HorizontalAlignment = HorizontalAlignment.Center };
        private readonly LoadingAnimationSolidDots _animation = new LoadingAnimationSolidDots();

        public PreloadingAnimationWindow()
        {
            WindowStyle = WindowStyle.None;
            ResizeMode = ResizeMode.NoResize;
            // Because the window sizes to its content, it grows or shrinks as SetText changes the
            // length of the message.
            SizeToContent = SizeToContent.WidthAndHeight;
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
            ShowInTaskbar = false;
            Topmost = true;
            var panel = new StackPanel { Margin = new Thickness(12) };
            panel.Children.Add(_animation);
            panel.Children.Add(_text);
            Content = panel;
            // Playback follows the window's lifetime: it starts once the window is loaded and
            // stops when the window closes.
            Loaded += (sender, e) => _animation.Play();
            Closed += (sender, e) => _animation.Stop();
        }

        internal void SetText(string text) => _text.Text = text;
    }
}
