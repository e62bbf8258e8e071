/*
 * Raises a bubbling TextChanged routed event whenever the NotifyableText dependency property
 * changes, so the block or any ancestor can react to it.
 */
using System.Windows;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    internal class TextBlockExtended : TextBlock
    {
        public static readonly RoutedEvent TextChangedEvent = EventManager.RegisterRoutedEvent(
                "TextChanged", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TextBlockExtended));

        /// <summary>
        /// Only this property triggers the event, not TextBlock.Text; the default is an empty
        /// string, and WPF calls the handler only when the new value differs from the old.
        /// </summary>
        public static readonly DependencyProperty NotifyableTextProperty =
            DependencyProperty.Register("NotifyableText", typeof(string), typeof(TextBlockExtended), new UIPropertyMetadata("", OnNotifyableTextChanged));

        /// <summary>
        /// Handlers go through the routed event system, so because the event bubbles they can also
        /// be attached on an ancestor element.
        /// </summary>
        public event RoutedEventHandler TextChanged
        {
            add { AddHandler(TextChangedEvent, value); }
            remove { RemoveHandler(TextChangedEvent, value); }
        }

        public string NotifyableText
        {
            get { return (string)GetValue(NotifyableTextProperty); }
            set { SetValue(NotifyableTextProperty, value); }
        }

        private static void OnNotifyableTextChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            TextBlockExtended textBlock = d as TextBlockExtended;
            if (textBlock != null)
            {
                //Trigger event
                textBlock.RaiseTextChangedEvent();
            }
        }

        /// <summary>
        /// The event arguments carry no old or new text; handlers read NotifyableText from the
        /// source element.
        /// </summary>
        private void RaiseTextChangedEvent()
        {
            RoutedEventArgs newEventArgs = new RoutedEventArgs(TextChangedEvent);
            RaiseEvent(newEventArgs);
        }
    }
}
