using System;
using System.Collections.Generic;

namespace NwbcThemes.Helpers
{
    /// <summary>
    /// A switch over the runtime type of a value: <c>new TypeSwitch().Case&lt;A&gt;(a =&gt; ...).Case&lt;B&gt;(b =&gt; ...).Switch(value)</c>
    /// runs the first case whose type the value has.
    /// </summary>
    public class TypeSwitch
    {
        private readonly List<KeyValuePair<Type, Action<object>>> _cases = new List<KeyValuePair<Type, Action<object>>>();

        public TypeSwitch Case<T>(Action<T> action)
        {
            _cases.Add(new KeyValuePair<Type, Action<object>>(typeof(T), x => action((T)x)));
            return this;
        }

        public void Switch(object value)
        {
            if (value == null)
            {
                return;
            }
            foreach (var c in _cases)
            {
                if (c.Key.IsInstanceOfType(value))
                {
                    c.Value(value);
                    return;
                }
            }
        }
    }
}
