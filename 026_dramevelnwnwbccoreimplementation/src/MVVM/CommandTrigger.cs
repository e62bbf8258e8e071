using System.Windows;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    /// <summary>
    /// Base of the triggers set through CommandSource.Trigger(s): a trigger watches its source element and executes
    /// its command on the command target with the trigger's custom parameter.
    /// </summary>
    public abstract class CommandTrigger : Freezable, ICommandTrigger
    {
        public static readonly DependencyProperty CommandProperty =
            DependencyProperty.Register("Command", typeof(ICommand), typeof(CommandTrigger));

        public static readonly DependencyProperty CommandTargetProperty =
            DependencyProperty.Register("CommandTarget", typeof(IInputElement), typeof(CommandTrigger));

        public static readonly DependencyProperty CustomParameterProperty =
            DependencyProperty.Register("CustomParameter", typeof(object), typeof(CommandTrigger));

        public ICommand Command
        {
            get { return (ICommand)GetValue(CommandProperty); }
            set { SetValue(CommandProperty, value); }
        }

        public IInputElement CommandTarget
        {
            get { return (IInputElement)GetValue(CommandTargetProperty); }
            set { SetValue(CommandTargetProperty, value); }
        }

        public object CustomParameter
        {
            get { return GetValue(CustomParameterProperty); }
            set { SetValue(CustomParameterProperty, value); }
        }

        void ICommandTrigger.Initialize(FrameworkElement source)
        {
            InitializeCore(source);
        }

        /// <summary>Attaches the trigger to its source element.</summary>
        protected abstract void InitializeCore(FrameworkElement source);

        /// <summary>Detaches the trigger from an element it was initialized with.</summary>
        public virtual void RemoveTrigger(FrameworkElement source)
        {
        }

        /// <summary>Executes the command with the given parameter, routed to the command target when it is a routed command.</summary>
        protected void ExecuteCommand(object parameter)
        {
            ICommand command = Command;
            if (command == null)
            {
                return;
            }
            RoutedCommand routed = command as RoutedCommand;
            if (routed != null)
            {
                if (routed.CanExecute(parameter, CommandTarget))
                {
                    routed.Execute(parameter, CommandTarget);
                }
            }
            else if (command.CanExecute(parameter))
            {
                command.Execute(parameter);
            }
        }
    }
}
