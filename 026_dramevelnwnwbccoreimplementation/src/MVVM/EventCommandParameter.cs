using System;
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    /// <summary>
    /// Adds the routed event and its arguments, so a command can tell which event fired it.
    /// </summary>
    public class EventCommandParameter<TCustomParameter, TEventArgs> : CommandParameter<TCustomParameter> where TEventArgs : RoutedEventArgs
    {
        public RoutedEvent RoutedEvent { get; private set; }
        public TEventArgs EventArgs { get; private set; }

        public EventCommandParameter(TCustomParameter customParameter,
            RoutedEvent routedEvent, TEventArgs eventArgs)
            : base(customParameter)
        {
            RoutedEvent = routedEvent;
            EventArgs = eventArgs;
        }

        /// <summary>
        /// Converts the given object into an event command parameter of this type.
        /// </summary>
        /// <param name="parameter"></param>
        /// <returns></returns>
        internal static EventCommandParameter<TCustomParameter, TEventArgs> Cast(object parameter)
        {
            // A container of this type is returned as is. Otherwise only an object created with
            // object and RoutedEventArgs as its type arguments passes; an
            // EventCommandParameter<object, MouseButtonEventArgs> fails here.
            var typedParam = parameter as EventCommandParameter<TCustomParameter, TEventArgs>;
            if (typedParam != null)
            {
                return typedParam;
            }
            var eventcommandParam = parameter as EventCommandParameter<object, RoutedEventArgs>;
            if (eventcommandParam == null)
            {
                throw new InvalidCastException(string.Format("Failed to case {0} to {1}",
                    parameter.GetType(), typeof(EventCommandParameter<object, RoutedEventArgs>)));
            }
            // The custom value and the event arguments are both cast, and either throws
            // InvalidCastException on a wrong type. The routed event is carried over unchanged.
            return new EventCommandParameter<TCustomParameter, TEventArgs>(
                (TCustomParameter)eventcommandParam.CustomParameter,
                eventcommandParam.RoutedEvent, (TEventArgs)eventcommandParam.EventArgs);
        }
    }
}
