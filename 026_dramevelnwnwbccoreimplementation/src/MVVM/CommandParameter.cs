using System;

namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    /// <summary>
    /// Base container for UI command parameters; holds a custom parameter and no logic.
    /// </summary>
    public class CommandParameter<TCustomParameter>
    { 
        public TCustomParameter CustomParameter { get; private set; }

        /// <summary>
        /// Creates the container for the given custom parameter.
        /// </summary>
        /// <param name="customParameter"></param>
        protected CommandParameter(TCustomParameter customParameter)
        {
            CustomParameter = customParameter;
        }

        /// <summary>
        /// Converts the given object into a command parameter of this type.
        /// </summary>
        /// <param name="parameter"></param>
        /// <returns></returns>
        public static CommandParameter<TCustomParameter> Cast(object parameter)
        {
            // A container of this type is returned as is. Otherwise, since generic classes are
            // not covariant, only an object created as CommandParameter<object>, or a subclass
            // of it, passes.
            var typedParam = parameter as CommandParameter<TCustomParameter>;
            if (typedParam != null)
            {
                return typedParam;
            }
            var commandParam = parameter as CommandParameter<Object>;
            
            if (commandParam == null)
            {
                throw new InvalidCastException(string.Format("Failed to case {0} to {1}", parameter.GetType(), typeof(CommandParameter<object>)));
            }
            // The custom value is cast, which throws InvalidCastException if it is not a
            // TCustomParameter. The result is a new plain container, so data held by a subclass is
            // not copied.
            return new CommandParameter<TCustomParameter>((TCustomParameter) commandParam.CustomParameter);
        }
    }
}
