using dramevel.nw.nwbc.core.implementation.util;
using System;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;

namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
    /// <summary>
    /// Supports notification about the changes to the collection
    /// </summary>   
    class SidepanelCollection : ObservableCollection<Object>, INotifyPropertyChanged
    {
        /// <summary>
        /// Overridden to allow monitoring of Collection changes
        /// </summary>
        /// <param name="e">The operation that was performed for the change</param>
        protected override void OnCollectionChanged(NotifyCollectionChangedEventArgs e)
        {
            // The base raises CollectionChanged before the selection is cleared, so handlers still
            // see the removed panel as current.
            base.OnCollectionChanged(e);
            // Remove, Replace and Clear can take the selected panel away. Clear raises Reset, which
            // names no old items and leaves the collection empty.
            if (e.Action == NotifyCollectionChangedAction.Remove || e.Action == NotifyCollectionChangedAction.Replace || e.Action == NotifyCollectionChangedAction.Reset)
            {
                //If the selected panel is deleted, the selection will be set to null
                if (_currentPanel != null && (e.OldItems == null || e.OldItems.Contains(_currentPanel)))
                {
                    // This goes through the property setter so that both PropertyChanged and
                    // CurrentPanelChanged are raised for the cleared selection.
                    CurrentPanel = null;
                }
            }
        }

        private SidePanelModel _currentPanel;

        /// <summary>
        /// Property to Set or Get the Current Panel 
        /// </summary>
        public SidePanelModel CurrentPanel
        {
            get
            {
                return _currentPanel;
            }

            set
            {
                // Both notifications fire on every set, even when the value is unchanged.
                // PropertyChanged is always raised before CurrentPanelChanged.
                _currentPanel = value;
                OnPropertyChanged("CurrentPanel");
                this.OnCurrentPanelChanged();
            }
        }

        /// <summary>
        /// Event will be fired when current panel is changed programmatically or by user actions
        /// </summary>
        public event EventHandler CurrentPanelChanged;

        /// <summary>
        /// Raises the Current Panel changed event if any subscribers exist.
        /// </summary>
        public void OnCurrentPanelChanged()
        {
            // The event is null while nobody is subscribed.
            if (this.CurrentPanelChanged != null)
            {
                this.CurrentPanelChanged(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// PropertyChanged
        /// </summary>
        protected override event PropertyChangedEventHandler PropertyChanged
        {
            add { base.PropertyChanged += value; }
            remove { base.PropertyChanged -= value; }
        }

        /// <summary>
        /// Notifies if any peroperty has changed
        /// </summary>
        /// <param name="args"></param>
        protected virtual void OnPropertyChanged(ChangedPropertyEventArgs args)
        {
            base.OnPropertyChanged(args);
        }

        /// <summary>
        /// Notifies if any peroperty has changed
        /// </summary>
        /// <param name="propertyName"></param>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            base.OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }
    }
}
