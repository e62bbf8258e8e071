using System;
using System.Collections.ObjectModel;
using dramevel.nw.nwbc.core.implementation.util;

namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerData
{
    /// <summary>
    /// Represents a list of screens where screenshot representation of the screens are available.
    /// </summary>
    public class ScreenCollection : ObservableCollection<Screen>
    {
        private Screen _currentScreen;
        /// <summary>
        /// Gets the current screen.
        /// </summary>
        public Screen CurrentScreen
        {
            get { return _currentScreen; }
            set
            {
                // Both events are raised on every set, even when the same screen is assigned
                // again.
                _currentScreen = value;
                OnPropertyChanged("CurrentScreen");
                OnCurrentScreenChanged();
            }
        }

        /// <summary>
        /// Links both sides. Calling this twice for the same pair adds duplicate relationship
        /// entries, while Contains, which compares by GUID, keeps the child in the collection only
        /// once.
        /// </summary>
        internal void AddChildScreen(Screen parent, Screen child)
        {
            parent.Relationships.Add(new ChildRelationship(child));
            child.Relationships.Add(new ParentRelationship(parent));
            if (!Contains(child))
            {
                Add(child);
            }
        }

        public event EventHandler CurrentScreenChanged;
        public void OnCurrentScreenChanged()
        {
            if (CurrentScreenChanged != null)
                CurrentScreenChanged(this, EventArgs.Empty);
        }

        public event EventHandler<ScreenCollectionChangedEventArgs> ScreenCollectionChanged;
        public void OnScreenCollectionChanged()
        {
            if (ScreenCollectionChanged != null)
                ScreenCollectionChanged(this, new ScreenCollectionChangedEventArgs(null));
        }

        #region INotifyPropertyChanged Members

        /// <summary>
        /// Occurred when the property is changed.
        /// </summary>
        protected override event System.ComponentModel.PropertyChangedEventHandler PropertyChanged
        {
            add { base.PropertyChanged += value; }
            remove { base.PropertyChanged -= value; }
        }

        /// <summary>
        /// Call the method to fire the PropertyChangedEvent.
        /// </summary>
        /// <param name="args">The arguments of the event that has changed.</param>
        protected virtual void OnPropertyChanged(ChangedPropertyEventArgs args)
        {
            base.OnPropertyChanged(args);
        }

        /// <summary>
        /// Call the method to fire the PropertyChangedEvent.
        /// </summary>
        /// <param name="propertyName">The arguments of the event that has changed.</param>
        protected virtual void OnPropertyChanged(String propertyName)
        {
            base.OnPropertyChanged(new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }
        #endregion
    }
}
