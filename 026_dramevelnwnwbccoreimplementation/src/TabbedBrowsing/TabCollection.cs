/*
 * Keeps the list of browser tabs and two WPF binding helpers. The collection tracks a current tab
 * and clears it when that tab is removed. Every assignment to it raises a property-change
 * notification and then the CurrentTabChanged event. A style selector picks a tree view item style
 * from the bound item's type. A converter turns a bool into one of two translated tooltip texts
 * and reloads both texts whenever translations are refilled.
 */
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.translation.api;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.Security;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing
{
    public class TabModelCollection : ObservableCollection<TabModel>, INotifyPropertyChanged
    {
        private TabModel _currentTab;

        protected override void OnCollectionChanged(System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            base.OnCollectionChanged(e);
            // Runs after the base call, so observers see the removal before the current tab is
            // cleared. Only Remove actions are checked, so a Replace or Reset that drops the
            // current tab leaves CurrentTab as it was.
            if (e.Action == System.Collections.Specialized.NotifyCollectionChangedAction.Remove 
                && _currentTab != null 
                && e.OldItems.Contains(_currentTab))
            {
                CurrentTab = null;
            }
        }

    public TabModel CurrentTab
        {
            get
            {
                return _currentTab;
            }

            set
            {
                // There is no equality check, so assigning the same tab again still raises both
                // notifications.
                _currentTab = value;
                OnPropertyChanged("CurrentTab");
                OnCurrentTabChanged();
            }
        }

        internal int LastPinnedIndex
        {
            get
            {
                // Counts pinned tabs and subtracts one: two pinned tabs give 1, and no pinned tabs
                // give -1. This is the index of the last pinned tab only when all pinned tabs sit
                // at the front of the list.
                int index = -1;
                foreach (TabModel client in this)
                {
                    if (client.IsPinned)
                    {
                        ++index;
                    }
                }
                return index;
            }
        }

        public event System.EventHandler CurrentTabChanged;

        public void OnCurrentTabChanged()
        {
            if (CurrentTabChanged != null)
            {
                CurrentTabChanged(this, System.EventArgs.Empty);
            }
        }

        /// <summary>
        /// Forwards subscriptions to the base event, which is the event both OnPropertyChanged
        /// overloads raise.
        /// </summary>
        protected override event PropertyChangedEventHandler PropertyChanged
        {
            add { base.PropertyChanged += value; }
            remove { base.PropertyChanged -= value; }
        }

        protected virtual void OnPropertyChanged(ChangedPropertyEventArgs args)
        {
            base.OnPropertyChanged(args);
        }

        protected virtual void OnPropertyChanged(string propertyName)
        {
            base.OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }
    }

    internal class CnpTreeViewItemStyleSelector : StyleSelector
    {
        /// <summary>
        /// When overridden in a derived class, returns a <see cref="T:System.Windows.Style" /> based on custom logic.
        /// </summary>
        /// 
        /// <returns>
        /// Returns an application specific style to apply; otherwise, a null reference.
        /// </returns>
        /// <param name="item">The content.</param><param name="container">The element to which the style will be applied.</param>
        public override Style SelectStyle(object item, DependencyObject container)
        {
            if (item is FavoritesTreeViewModel)
            {
                // FindResource searches the container's resource scopes and throws if the key is
                // not found. The cast assumes the container is a FrameworkElement.
                return (Style) ((FrameworkElement) container).FindResource("_favoritesTreeViewItemStyle");
            }
            return (Style) ((FrameworkElement) container).FindResource("_cnpTreeViewItemStyle");
        }
    }
    internal class ButtonStateToToolTipConverter : IValueConverter
    {
        internal ButtonStateToToolTipConverter()
        {
            // Re-reads both texts from their current IDs each time translations are refilled. The
            // handler is never unsubscribed here.
            Translation.Refilled += () =>
            {
                _checkedText = Translation.Get(CheckedTextID);
                _unCheckedText = Translation.Get(_unCheckedTextID);
            };
        }

        internal NwbcTextID CheckedTextID
        {
            get
            {
                return _checkedTextID;
            }
            set
            {
                _checkedTextID = value;
                // The text is looked up when the ID is assigned, so each ID must be set before
                // Convert is used, or Convert returns null for that state.
                _checkedText = Translation.Get(CheckedTextID);
            }
        }

        internal NwbcTextID UnCheckedTextID
        {
            get
            {
                return _unCheckedTextID;
            }
            set
            {
                _unCheckedTextID = value;
                _unCheckedText = Translation.Get(_unCheckedTextID);
            }
        }

        public object Convert(object value, System.Type targetType, object parameter, CultureInfo culture)
        {
            // The unboxing cast throws if the value is null or not a bool.
            var checkedState = (bool)value;
            return checkedState ? _checkedText : _unCheckedText;
        }

        public object ConvertBack(object value, System.Type targetType, object parameter, CultureInfo culture)
        {
            // Binding is one-way only, so converting back always throws.
            throw new System.NotImplementedException();
        }

        private NwbcTextID _checkedTextID;
        private NwbcTextID _unCheckedTextID;
        private string _checkedText;
        private string _unCheckedText;
    }
}
