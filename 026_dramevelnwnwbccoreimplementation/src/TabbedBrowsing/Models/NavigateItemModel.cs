/*
 * Wraps one navigation target as a bindable item for the new-tab page: the display name and
 * description are read from the node of its NavigationContext, and the icon comes from either an
 * image path or base64 image data. The constructor stores the context and the owning
 * NewTabPageViewModel, then creates a NavigateItemCommand bound to both and activates it at once.
 * ActivateCommands and DeactivateCommands switch that command on and off later. The two icon
 * getters read each other's backing state, so the path setter raises change notifications for both
 * properties.
 */
namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Models
{
    using dramevel.nw.nwbc.browser.external;

    using MVVM;
    using dramevel.nw.nwbc.model.api.runtime;
    using dramevel.nw.nwbc.model.runtime;
    using ViewModels;

    public class NavigateItemModel : DataModel
    {
        private NavigationContext _navContext;
        private NavigateItemCommand _navigateItemCommand;
        private NewTabPageViewModel _viewModel;

        /// <summary>
        /// Public wrapper around SendPropertyChanged so code outside the class can make bindings
        /// re-read a property.
        /// </summary>
        public void NotifyPropertyChanged(string propertyName)
        {
            SendPropertyChanged(propertyName);
        }

        public NavigateItemModel(NavigationContext navContext, NewTabPageViewModel viewModel)
        {
            _navContext = navContext;
            _viewModel = viewModel;
            InitCommands();
        }
        /// <summary>
        /// The flag only changes the fallback icon name that FavIconPath returns when neither icon
        /// value is set.
        /// </summary>
        public NavigateItemModel(NavigationContext navContext, NewTabPageViewModel viewModel, bool isWorkcenter) : this(navContext, viewModel)
        {
            _isWorkcenter = isWorkcenter;
        }

        public string DisplayName { get { return _navContext.Node.DisplayName; } }

        public string Description { get { return _navContext.Node.Description; } }

        private string _favIconBase64;
        /// <summary>
        /// A set path takes priority: with _favIconPath = "x.png" this returns "" even if base64
        /// data was stored, so only one icon source is ever offered to the view.
        /// </summary>
        public string FavIconBase64
        {
            get
            {
                if (_favIconPath.IsSet())
                {
                    return "";
                }

                return _favIconBase64;
            }
            set
            {
                _favIconBase64 = value;
                SendPropertyChanged(nameof(FavIconBase64));
            }
        }

        private string _favIconPath;
        /// <summary>
        /// Resolution order is the explicit path, then "" when base64 data exists so the image data
        /// is used instead, then a built-in name: "workcenter16x16" for work-center items and
        /// "clock16x16" for all others.
        /// </summary>
        public string FavIconPath
        {
            get
            {
                if (_favIconPath.IsSet())
                {
                    return _favIconPath;
                }
                else if (FavIconBase64.IsSet())
                {
                    return "";
                }
                if (_isWorkcenter)
                {
                    return "workcenter16x16";
                }
                return "clock16x16";
            }
            set
            {
                _favIconPath = value;
                SendPropertyChanged(nameof(FavIconPath));
                // FavIconBase64 is also notified because its getter depends on _favIconPath.
                SendPropertyChanged(nameof(FavIconBase64));
            }
        }

        private readonly bool _isWorkcenter;
        public NavigateItemCommand NavigateItemCommand { get => _navigateItemCommand; set { _navigateItemCommand = value; } }
        public NavigationContext NavigationContext { get { return _navContext; } }
        /// <summary>
        /// Runs from the constructor after _viewModel is assigned, because the command is built
        /// with that view model and this item.
        /// </summary>
        private void InitCommands()
        {
            _navigateItemCommand = new NavigateItemCommand(_viewModel, this, "Navigate Recent");
            ActivateCommands();
        }

        internal void ActivateCommands()
        {
            _navigateItemCommand.Activate();
        }

        internal void DeactivateCommands()
        {
            _navigateItemCommand.Deactivate();
        }

        public override string ToString()
        {
            return DisplayName + " " + Description;
        }
    }
}
