/*
 * Holds one bool for binding and raises PropertyChanged for "Value" only when a set actually
 * changes it.
 */
using System.ComponentModel;

namespace dramevel.nw.nwbc.uiutil.api
{
    /// <summary>A switch that tells bindings when it changes.</summary>
    public class NotifyableBool : INotifyPropertyChanged
    {
        private bool _value;

        public event PropertyChangedEventHandler PropertyChanged;

        public bool Value
        {
            get { return _value; }
            set
            {
                // Setting an equal value raises nothing.
                if (_value != value)
                {
                    _value = value;
                    // Copying the handler first means a subscriber removed on another thread
                    // between check and call cannot leave a null delegate.
                    PropertyChangedEventHandler handler = PropertyChanged;
                    if (handler != null)
                    {
                        handler(this, new PropertyChangedEventArgs("Value"));
                    }
                }
            }
        }
    }
}
