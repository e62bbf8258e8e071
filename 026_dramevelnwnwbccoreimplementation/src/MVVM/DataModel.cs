using System.ComponentModel;

namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    /// <summary>
    /// Base of the shell's data models: property change notification.
    /// </summary>
    public abstract class DataModel : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected internal void SendPropertyChanged(string propertyName)
        {
            SendPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }

        protected internal void SendPropertyChanged(PropertyChangedEventArgs args)
        {
            PropertyChanged?.Invoke(this, args);
        }
    }
}
