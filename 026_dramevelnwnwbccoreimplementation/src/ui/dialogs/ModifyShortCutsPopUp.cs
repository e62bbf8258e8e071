using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.core.implementation.ui.dialogs
{
    /// <summary>
    /// The dialog that changes the keyboard shortcuts of a shell command: its key gestures as text
    /// ("Ctrl+N; Ctrl+Shift+N"); OK takes the gestures that parse, Cancel keeps the old ones.
    /// </summary>
    public class ModifyShortCutsPopUp : PopupWindow
    {
        private readonly RoutedNwbcUiCommand _command;
        private readonly TextBox _gestures = new TextBox { Margin = new Thickness(8), MinWidth = 280 };

        public ModifyShortCutsPopUp(RoutedNwbcUiCommand command)
        {
            _command = command;
            Owner = CanvasWindow.LastUsedCanvasWindow;
            SetTitle(command.Text);
            _canvasContainer.Visibility = Visibility.Collapsed;
            _canvas.Children.Add(_gestures);
            _gestures.Text = string.Join("; ", command.InputGestures.OfType<KeyGesture>().Select(Format));
            string ok = Translation.Get(NwbcTextID.SH_OK_BUTTON);
            string cancel = Translation.Get(NwbcTextID.SH_CANCEL_BUTTON);
            InitButtons(button =>
            {
                if (button == ok)
                {
                    Apply(_command, _gestures.Text);
                }

                JustClose(true);
            }, ok, ok, cancel);
        }

        private static string Format(KeyGesture gesture) => gesture.GetDisplayStringForCulture(System.Globalization.CultureInfo.InvariantCulture);

        /// <summary>Replaces the key gestures of a command with those of the text that parse.</summary>
        internal static void Apply(RoutedUICommand command, string text)
        {
            var converter = new KeyGestureConverter();
            var gestures = text.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(part => part.Trim())
                .Select(part =>
                {
                    try
                    {
                        return converter.ConvertFromInvariantString(part) as KeyGesture;
                    }
                    catch (Exception e) when (e is NotSupportedException || e is ArgumentException)
                    {
                        return null;
                    }
                })
                .Where(gesture => gesture != null)
                .ToList();
            command.InputGestures.Clear();
            foreach (KeyGesture gesture in gestures)
            {
                command.InputGestures.Add(gesture);
            }
        }
    }
}
