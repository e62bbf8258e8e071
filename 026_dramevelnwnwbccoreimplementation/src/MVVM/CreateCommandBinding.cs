/*
 * Turns CommandModel objects set in XAML into CommandBindings on the element they are attached to,
 * through two attached properties: Command for one model and Commands for a sequence of models.
 * Each change callback first removes the bindings whose command equals a command of the old value.
 * It then adds one binding per new model, routing Executed to OnExecute and CanExecute to
 * OnQueryEnabled. Finally it asks CommandManager to requery, so bound controls re-evaluate their
 * enabled state. OnFeUnloaded removes the bindings of both properties at once and detaches itself
 * from Unloaded.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    /// <summary> 
    /// Sets a CommandBinding to the Parent Window. 
    /// </summary> 
    public static class CreateCommandBinding
    {
        #region Commands Property

        /// <summary>
        /// OnCommandsInvalidated rebuilds the bindings only when the whole value is replaced by
        /// another object, not when items of the same sequence change.
        /// </summary>
        public static readonly DependencyProperty CommandsProperty =
            DependencyProperty.RegisterAttached("Commands", typeof(IEnumerable<CommandModel>), typeof(CreateCommandBinding),
            new PropertyMetadata(OnCommandsInvalidated));

        /// <summary>
        /// Returns the commands whose bindings are attached to the element.
        /// </summary>
        /// <param name="sender">The element on which the commands are attached.</param>
        /// <returns>The attached commands.</returns>
        public static IEnumerable<CommandModel> GetCommands(DependencyObject sender)
        {
            return (IEnumerable<CommandModel>)sender.GetValue(CommandsProperty);
        }

        /// <summary>
        /// Sets the commands whose bindings are attached to the element.
        /// </summary>
        /// <param name="sender">The element on which the commands are attached.</param>
        /// <param name="command">The commands to attach.</param>
        public static void SetCommands(DependencyObject sender, IEnumerable<CommandModel> command)
        {
            sender.SetValue(CommandsProperty, command);
        }
        #endregion

        /// <summary> 
        /// The XAML declared command set on the object. 
        /// </summary> 
        public static readonly DependencyProperty CommandProperty = DependencyProperty.RegisterAttached(
            "Command", typeof(CommandModel),
            typeof(CreateCommandBinding), new PropertyMetadata(OnCommandInvalidated));

        /// <summary> 
        /// The command to use within the command binding 
        /// </summary> 
        /// <param name="sender">The Source of the data</param>
        public static CommandModel GetCommand(DependencyObject sender)
        {
            return (CommandModel)sender.GetValue(CommandProperty);
        }

        /// <summary> 
        /// The command to use within the command binding 
        /// </summary> 
        /// <param name="sender">The Source of the data</param>
        public static void SetCommand(DependencyObject sender, CommandModel command)
        {
            sender.SetValue(CommandProperty, command);
        }

        /// <summary> 
        /// Method called when the Command Property is Invalidated. 
        /// Implements the CommandBinding onto the VisualChild. 
        /// </summary> 
        private static void OnCommandInvalidated(DependencyObject dependencyObject,
            DependencyPropertyChangedEventArgs e)
        {
            // The cast throws InvalidCastException if the property is set on a DependencyObject
            // that is not a UIElement, because CommandBindings lives on UIElement.
            var uiElement = (UIElement)dependencyObject;

            var oldCommand = e.OldValue as CommandModel;

            // The old model's bindings are removed before the new one is added, so the element
            // never keeps bindings for a model it no longer carries.
            if (e.OldValue != null && oldCommand != null)
            {
                // Matches are collected first and removed in a second loop, so CommandBindings is
                // not changed while it is being enumerated.
                var oldCommandBindings = new List<CommandBinding>();
                foreach (CommandBinding binding in uiElement.CommandBindings)
                {
                    // Bindings are matched by command, so every binding for that ICommand is
                    // removed, including one added for another model that shares the same command.
                    if (binding.Command.Equals(oldCommand.Command))
                    {
                        oldCommandBindings.Add(binding);
                    }
                }
                foreach (var bindingsToBeRemoved in oldCommandBindings)
                {
                    uiElement.CommandBindings.Remove(bindingsToBeRemoved);
                }
            }

            var newCommand = e.NewValue as CommandModel;
            if (newCommand != null)
            {
                // Execute and CanExecute requests for newCommand.Command that reach this element
                // go to the model's handlers; by default OnQueryEnabled reports the model's
                // IsActive flag and marks the event handled.
                var commandBinding = new CommandBinding(newCommand.Command,
                                                        newCommand.OnExecute,
                                                        newCommand.OnQueryEnabled);
                uiElement.CommandBindings.Add(commandBinding);
            }
            // Forces CanExecute to be queried again, so controls show the new binding's enabled
            // state at once instead of waiting for the next input-driven requery.
            CommandManager.InvalidateRequerySuggested();
        }
        /// <summary>
        /// On unload, removes every binding matching the element's Command value or any model in
        /// its Commands value, then unsubscribes, so one subscription runs this at most once.
        /// </summary>
        private static void OnFeUnloaded(object sender, RoutedEventArgs e)
        {
            var cp = sender as FrameworkElement;
            if (cp != null)
            {
                var item = cp as MenuItem;
                cp.Unloaded -= OnFeUnloaded;
                var oldCommand = GetCommand(cp);
                var oldCommands = GetCommands(cp);
                var oldCommandBindings = new List<CommandBinding>();
                foreach (CommandBinding binding in cp.CommandBindings)
                {
                    if (oldCommand != null && binding.Command == oldCommand.Command)
                    {
                        oldCommandBindings.Add(binding);
                    }

                    // Each binding is checked against every model of the Commands sequence, in
                    // addition to the single Command value.
                    if (oldCommands != null)
                    {
                        foreach (var command in oldCommands)
                        {
                            if (binding.Command == command.Command)
                            {
                                oldCommandBindings.Add(binding);
                            }
                        }
                    }
                }
                foreach (var bindingsToBeRemoved in oldCommandBindings)
                {
                    cp.CommandBindings.Remove(bindingsToBeRemoved);
                }
            }

            CommandManager.InvalidateRequerySuggested();
        }
        /// <summary>
        /// Example: changing Commands from {A, B} to {C} removes the bindings for the commands of A
        /// and B and then adds one binding for the command of C.
        /// </summary>
        private static void OnCommandsInvalidated(DependencyObject dependencyObject,
            DependencyPropertyChangedEventArgs e)
        {
            var uiElement = (UIElement)dependencyObject;

            // With no old value, as on the first assignment, nothing is removed.
            if (e.OldValue != null && e.OldValue is IEnumerable<CommandModel>)
            {
                var oldCommandBindings = new List<CommandBinding>();
                foreach (var command in e.OldValue as IEnumerable<CommandModel>)
                {
                    foreach (CommandBinding binding in uiElement.CommandBindings)
                    {
                        if (binding.Command.Equals(command.Command))
                        {
                            oldCommandBindings.Add(binding);
                        }
                    }
                }
                foreach (var bindingsToBeRemoved in oldCommandBindings)
                {
                    uiElement.CommandBindings.Remove(bindingsToBeRemoved);
                }
            }
            else if (e.OldValue != null && e.OldValue is CommandModel)
            {
                var oldCommandBindings = new List<CommandBinding>();
                var command = e.OldValue as CommandModel;

                foreach (CommandBinding binding in uiElement.CommandBindings)
                {
                    if (binding.Command.Equals(command.Command))
                    {
                        oldCommandBindings.Add(binding);
                    }
                }
                foreach (var bindingsToBeRemoved in oldCommandBindings)
                {
                    uiElement.CommandBindings.Remove(bindingsToBeRemoved);
                }
            }

            if (e.NewValue != null && e.NewValue is IEnumerable<CommandModel>)
            {
                // Null entries in the new sequence are not skipped, so command.Command is read on
                // each entry.
                foreach (var command in e.NewValue as IEnumerable<CommandModel>)
                {
                    uiElement.CommandBindings.Add(new CommandBinding(command.Command,
                                                               command.OnExecute,
                                                               command.OnQueryEnabled));
                }
            }
            else if (e.NewValue != null && e.NewValue is CommandModel)
            {
                var command = e.NewValue as CommandModel;
                uiElement.CommandBindings.Add(new CommandBinding(command.Command,
                                                           command.OnExecute,
                                                           command.OnQueryEnabled));
            }

            // As in OnCommandInvalidated, asks for a requery so enabled states reflect the new set
            // of bindings.
            CommandManager.InvalidateRequerySuggested();
        }
    }
}
