using System.Collections.ObjectModel;

namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    /// <summary>
    /// Base of the view models behind tree view items: parent, children (loaded by
    /// <see cref="LoadChildren"/> when the item is expanded), and the expanded, selected and
    /// highlighted states the tree binds to.
    /// </summary>
    public abstract class TreeViewItemViewModel : ViewModel, System.IComparable<TreeViewItemViewModel>
    {
        protected bool _isExpanded;
        private bool _isSelected;
        private bool _isHighlighted;
        private bool _isEnabled = true;

        protected TreeViewItemViewModel(TreeViewItemViewModel parent)
        {
            Parent = parent;
        }

        public TreeViewItemViewModel Parent { get; }

        public ObservableCollection<TreeViewItemViewModel> Children { get; } = new ObservableCollection<TreeViewItemViewModel>();

        public bool HasChildren => Children.Count > 0;

        public virtual bool IsExpanded
        {
            get => _isExpanded;
            set
            {
                if (value != _isExpanded)
                {
                    _isExpanded = value;
                    OnIsExpandedChanged();
                }
            }
        }

        public event System.EventHandler Expanded;

        public event System.EventHandler Collapsed;

        /// <summary>Tells the view and the listeners, and loads the children on the first expansion.</summary>
        protected virtual void OnIsExpandedChanged()
        {
            SendPropertyChanged("IsExpanded");
            (_isExpanded ? Expanded : Collapsed)?.Invoke(this, System.EventArgs.Empty);
            if (_isExpanded && !HasChildren)
            {
                LoadChildren();
            }

            // Expanding an item expands its parents as well, so it can be seen.
            if (_isExpanded && Parent != null)
            {
                Parent.IsExpanded = true;
            }
        }

        public bool IsSelected
        {
            get => _isSelected;
            set
            {
                if (value != _isSelected)
                {
                    _isSelected = value;
                    SendPropertyChanged("IsSelected");
                }
            }
        }

        public bool IsHighlighted
        {
            get => _isHighlighted;
            set
            {
                if (value != _isHighlighted)
                {
                    _isHighlighted = value;
                    SendPropertyChanged("IsHighlighted");
                }
            }
        }

        public bool IsEnabled
        {
            get => _isEnabled;
            set
            {
                _isEnabled = value;
                SendPropertyChanged("IsEnabled");
            }
        }

        internal virtual void AddChild(TreeViewItemViewModel child) => Children.Add(child);

        /// <summary>The order of siblings when they are sorted; by default their text.</summary>
        public virtual int CompareTo(TreeViewItemViewModel other) => string.Compare(ToString(), other?.ToString(), System.StringComparison.CurrentCultureIgnoreCase);

        /// <summary>Fills <see cref="Children"/>; items without children do nothing.</summary>
        protected virtual void LoadChildren()
        {
        }
    }
}
