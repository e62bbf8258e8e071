using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{

    /// <summary>
    /// A Gridsplitter which has a custom collapse button
    /// </summary>
    public class ToggledGridSplitter : GridSplitter
    {
        /// <summary>
        /// The collapse button of the splitter
        /// </summary>
        public ToggleButton CollapseButton
        {
            get
            {
                // The template is applied on first access, so the part can be found before Loaded.
                // The button stays null if the template has no "PART_TOGGLE_BUTTON".
                if (_toggleButton == null)
                {
                    GetToggleButton();
                }
                return _toggleButton;
            }
        }

        /// <summary>
        /// Event handler for Grid splitter Collapse behavior has changed
        /// </summary>
        /// <param name="isChecked"></param>
        public delegate void ToogleHandler(bool? isChecked);

        /// <summary>
        /// Event handler for Grid splitter Collapse behavior has changed
        /// </summary>
        public event ToogleHandler Toggle;

        /// <summary>
        /// constructor for <see cref="ToggledGridSplitter"/>.
        /// </summary>
        public ToggledGridSplitter()
        {
            Loaded += new RoutedEventHandler(
                    OnToggledGridSplitterLoaded);

            PreviewKeyDown +=new KeyEventHandler(ToggledGridSplitter_KeyDown);
        }

        private void ToggledGridSplitter_KeyDown(object sender, KeyEventArgs e)
        {
            //the arrow keys in the left and right direction are not meant for the grid splitter
            //but for simply changing the tabs in a tab page.
            //for more info, see the note in //https://msdn.microsoft.com/en-us/library/system.windows.input.keyboard.keydown.aspx
            if (e.Key == Key.Left || e.Key == Key.Right)
            {
                // Left and Right are swallowed only while the toggle button is checked, which
                // keeps the splitter from moving then. Otherwise the keys pass through.
                if (_toggleButton != null)
                {
                    //when the repo tree is collapsed and close button is focussed,
                    //Do not process the key event as the repo tree is collapsed.
                    if (_toggleButton.IsChecked.HasValue)
                    {
                        if (_toggleButton.IsChecked.Value)
                        {
                            e.Handled = true;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Called when left mouse button is up
        /// </summary>
        /// <param name="e"></param>
        protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            // Necessary to make a Click work
            base.OnMouseLeftButtonUp(e);
            // The base handler marks the release handled. Resetting it lets the event keep
            // routing.
            e.Handled = false;
        }

        private void GetToggleButton()
        {
            ApplyTemplate();

            if (Template != null)
            {
                _toggleButton = Template.FindName("PART_TOGGLE_BUTTON", this) as ToggleButton;
            }
        }

        private void OnToggledGridSplitterLoaded(object sender, RoutedEventArgs e)
        {
            // The handler removes itself, so a second Loaded does not attach the Checked handlers
            // again.
            GetToggleButton();
            if (_toggleButton != null)
            {
                // Checked and Unchecked share one handler, which passes the current IsChecked to
                // Toggle.
                _toggleButton.Checked += new RoutedEventHandler(OnToggleButtonChecked);
                _toggleButton.Unchecked += new RoutedEventHandler(OnToggleButtonChecked);
            }

            Loaded -= new RoutedEventHandler(OnToggledGridSplitterLoaded);
        }

        private void OnToggleButtonChecked(object sender, RoutedEventArgs e)
        {
            if (Toggle != null)
            {
                Toggle(_toggleButton.IsChecked);
            }
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            // While the button is checked, the press is consumed before the base class sees it, so
            // the splitter cannot be dragged.
            if (_toggleButton != null)
            {
                if (_toggleButton.IsChecked.Value)
                {
                    e.Handled = true;
                    return;
                }
            }
            base.OnMouseLeftButtonDown(e);
        }

        private ToggleButton _toggleButton;
    }
}
