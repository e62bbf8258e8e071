/*
 * An attached property that replaces an element's InputBindings with a given collection and
 * handles PreviewKeyDown itself. A match runs the command attached through CreateCommandBinding,
 * using the binding's parameter.
 */
using System.Linq;
using System.Windows;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    public class CreateInputBinding
    {
        /// <summary>
        /// The default value is a single InputBindingCollection instance registered in the
        /// metadata, not one per element.
        /// </summary>
        public static readonly DependencyProperty InputBindingsProperty =
            DependencyProperty.RegisterAttached("InputBindings", typeof(InputBindingCollection), typeof(CreateInputBinding),
                new FrameworkPropertyMetadata(new InputBindingCollection(),
                    (sender, e) =>
                    {
                        var element = sender as UIElement;
                        if (element == null) return;

                        // Clearing first makes the element's bindings exactly the new collection.
                        element.InputBindings.Clear();
                        element.InputBindings.AddRange(e.NewValue as InputBindingCollection);

                        // The handler is detached before it is attached, so only one stays
                        // attached across changes of the property.
                        element.PreviewKeyDown -= OnPreviewKeyDown;
                        element.PreviewKeyDown += OnPreviewKeyDown;
                    }));

        private static void OnPreviewKeyDown(object dsender, KeyEventArgs de)
        {
            var frameworkElement = (UIElement)dsender;
            var inputBinding = frameworkElement.InputBindings.OfType<KeyBinding>().FirstOrDefault(inputBinding => inputBinding.Gesture.Matches(dsender, de));
            // The command comes from CreateCommandBinding on the same element; the key binding
            // supplies only the parameter.
            var command = CreateCommandBinding.GetCommand(frameworkElement).Command;
            if (inputBinding != null)
            {
                // Only a RoutedUICommand is executed, yet any matching gesture is marked handled.
                if (command is RoutedUICommand && command.CanExecute(inputBinding.CommandParameter))
                    command.Execute(inputBinding.CommandParameter);
                de.Handled = true;
            }
        }

        public static InputBindingCollection GetInputBindings(UIElement element)
        {
            return (InputBindingCollection)element.GetValue(InputBindingsProperty);
        }

        public static void SetInputBindings(UIElement element, InputBindingCollection inputBindings)
        {
            element.SetValue(InputBindingsProperty, inputBindings);
        }
    }
}
