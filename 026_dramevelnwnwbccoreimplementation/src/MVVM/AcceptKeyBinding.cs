/*
 * A behavior that runs an element's own KeyBindings from PreviewKeyDown, so a matching key is
 * acted on before the element processes it.
 */
using System.Windows;
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation.ui.controls.attachedbehaviors;
using System.Linq;

namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    public class AcceptKeyBinding : Behavior<UIElement>
    {
        private UIElement _uiElement;

        protected override void OnAttached()
        {
            base.OnAttached();
            _uiElement = AssociatedObject;
            // Without an associated element no handler is attached, and OnDetaching then returns
            // early too.
            if (_uiElement == null) return;

            _uiElement.PreviewKeyDown += UiElementOnPreviewKeyDown;
        }

        private void UiElementOnPreviewKeyDown(object sender, KeyEventArgs keyEventArgs)
        {
            var frameworkElement = (UIElement)sender;
            // The first binding whose gesture matches wins.
            var inputBinding = frameworkElement.InputBindings.OfType<KeyBinding>().FirstOrDefault(inputBinding => inputBinding.Gesture.Matches(sender, keyEventArgs));
            if (inputBinding != null)
            {
                // A matching key is marked handled even when the command cannot execute, so the
                // element never receives it.
                keyEventArgs.Handled = true;
                if (inputBinding.Command.CanExecute(inputBinding.CommandParameter))
                {
                    inputBinding.Command.Execute(inputBinding.CommandParameter);
                }
            }
        }

        protected override void OnDetaching()
        {
            if (_uiElement == null) return;

            _uiElement.PreviewKeyDown -= UiElementOnPreviewKeyDown;
            base.OnDetaching();
        }
    }
}
