using System;
using System.Windows;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation
{
    /// <summary>
    /// A shell command with a keyboard shortcut. Whoever handles it listens to Executed; the command runs either through
    /// WPF command routing (its gesture in a shell window) or through ExecuteExt (keys caught in hosted controls).
    /// </summary>
    public class RoutedNwbcUiCommand : RoutedUICommand
    {
        public RoutedNwbcUiCommand(string text, string name, params InputGesture[] gestures)
            : base(text, name, typeof(NWBCCommands), new InputGestureCollection(gestures))
        {
        }

        /// <summary>Hidden commands are not listed among the shortcuts.</summary>
        public bool IsHidden { get; set; }

        /// <summary>The command's shortcut, or null.</summary>
        public KeyGesture KeyGesture
        {
            get { return InputGestures.Count > 0 ? InputGestures[0] as KeyGesture : null; }
        }

        public event EventHandler Executed;

        /// <summary>True when someone listens to the command.</summary>
        public bool HasHandlers
        {
            get { return Executed != null; }
        }

        /// <summary>Runs the command outside WPF command routing.</summary>
        public void ExecuteExt(object parameter, IInputElement target)
        {
            Executed?.Invoke(target ?? (object)this, EventArgs.Empty);
        }
    }
}
