/*
 * A command parameter that carries a dependency property and a value besides the custom parameter,
 * and converts loosely typed parameters into this shape. Cast returns a matching instance as is.
 * Otherwise it accepts only a PropertyCommandParameter<object, object> and copies it into a new
 * typed instance, casting the custom parameter and the value.
 */
using System;
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    public class PropertyCommandParameter<TCustomParameter, TValue> : CommandParameter<TCustomParameter>
    {
        public DependencyProperty Property { get; private set; }
        public TValue Value { get; private set; }

        public PropertyCommandParameter(TCustomParameter customParameter, DependencyProperty property, TValue value)
            : base(customParameter)
        {
            Property = property;
            Value = value;
        }
        public static PropertyCommandParameter<TCustomParameter, TValue> Cast(object parameter)
        {
            // A container of this type is returned as is. Otherwise only an object created as
            // PropertyCommandParameter<object, object> passes this check.
            var typedParam = parameter as PropertyCommandParameter<TCustomParameter, TValue>;
            if (typedParam != null)
            {
                return typedParam;
            }
            var commandparam = parameter as PropertyCommandParameter<object, object>;
            
            if (commandparam == null)
            {
                // Any other input throws InvalidCastException, while a null parameter throws
                // NullReferenceException at parameter.GetType().
                throw new InvalidCastException(string.Format("Failed to case {0} to {1}", parameter.GetType(),
                    typeof(PropertyCommandParameter<object, object>)));
            }
            // Example: a <object, object> container holding "x" and the value 5, cast to <string,
            // int>, yields a new container with "x" and 5.
            return new PropertyCommandParameter<TCustomParameter, TValue>(
                (TCustomParameter)commandparam.CustomParameter, commandparam.Property, (TValue)commandparam.Value);
        }
    }
}
