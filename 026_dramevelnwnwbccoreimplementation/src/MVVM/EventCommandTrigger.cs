using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    /// <summary>
    /// Listens to a routed event on its source element and executes its command with an
    /// EventCommandParameter of its custom parameter, the event and its arguments.
    /// </summary>
    public class EventCommandTrigger : CommandTrigger
    {
        public static readonly DependencyProperty RoutedEventProperty =
            DependencyProperty.Register("RoutedEvent", typeof(RoutedEvent), typeof(EventCommandTrigger));

        public RoutedEvent RoutedEvent
        {
            get { return (RoutedEvent)GetValue(RoutedEventProperty); }
            set { SetValue(RoutedEventProperty, value); }
        }

        protected override void InitializeCore(FrameworkElement source)
        {
            source.AddHandler(RoutedEvent, new RoutedEventHandler(OnRoutedEvent));
        }

        public override void RemoveTrigger(FrameworkElement source)
        {
            source.RemoveHandler(RoutedEvent, new RoutedEventHandler(OnRoutedEvent));
        }

        private void OnRoutedEvent(object sender, RoutedEventArgs e)
        {
            ExecuteCommand(new EventCommandParameter<object, RoutedEventArgs>(CustomParameter, e.RoutedEvent, e));
        }

        protected override Freezable CreateInstanceCore()
        {
            return new EventCommandTrigger();
        }
    }
}
