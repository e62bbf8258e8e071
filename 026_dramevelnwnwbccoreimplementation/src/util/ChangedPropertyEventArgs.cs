using System.ComponentModel;

namespace dramevel.nw.nwbc.core.implementation.util
{
    /// <summary>
    /// Property change notification that carries the old and the new value.
    /// </summary>
    public class ChangedPropertyEventArgs : PropertyChangedEventArgs
    {
        public ChangedPropertyEventArgs(string propertyName, object oldValue, object newValue)
            : base(propertyName)
        {
            OldValue = oldValue;
            NewValue = newValue;
        }

        public object OldValue { get; private set; }

        public object NewValue { get; private set; }
    }
}
