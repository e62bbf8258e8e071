using System.ComponentModel;

namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    /// <summary>
    /// Base of the shell's data models: property change notification.
    /// </summary>
    public abstract class DataModel : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>Whether the model's content is loaded, being fetched or could not be loaded.</summary>
        public ModelState State { get; set; }

        protected internal void SendPropertyChanged(string propertyName)
        {
            SendPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }

        protected internal void SendPropertyChanged(PropertyChangedEventArgs args)
        {
            PropertyChanged?.Invoke(this, args);
        }
    }

    public enum ModelState
    {
        Valid,
        Fetching,
        Invalid,
    }
}
