using System.Collections.Generic;
using System.Linq;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.core.implementation.MVVM;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels
{
    /// <summary>
    /// One entry of a connections page of the settings dialog (system connection, search provider,
    /// side panel): its landscape service, its name and URL fields, and whether all its fields are
    /// valid and whether any was changed.
    /// </summary>
    internal abstract class ConnectionEntryView : ViewModel
    {
        private ConfigurationPropertyDataModel _name;
        private ConfigurationPropertyDataModel _url;
        private bool _isSelected;
        private bool _isValid = true;
        private readonly List<ConfigurationPropertyDataModel> _listened = new List<ConfigurationPropertyDataModel>();

        public LandscapeService LandscapeService { get; set; }

        /// <summary>The name the entry is found by in UI automation.</summary>
        public string AutomationId { get; set; }

        /// <summary>Set for an entry created in the dialog and not saved yet.</summary>
        public bool IsNew { get; set; }

        private bool _isActive;

        /// <summary>Set for the entry of the connection the shell is logged on to.</summary>
        public bool IsActive
        {
            get => _isActive;
            set
            {
                _isActive = value;
                SendPropertyChanged("IsActive");
            }
        }

        /// <summary>Set while a text field of the entry is being edited.</summary>
        public bool IsInEditMode { get; set; }

        public bool IsSelected
        {
            get => _isSelected;
            set
            {
                _isSelected = value;
                SendPropertyChanged("IsSelected");
            }
        }

        public ConfigurationPropertyDataModel Name
        {
            get => _name;
            set
            {
                _name = value;
                RegisterIsValidListener(value);
                SendPropertyChanged("Name");
            }
        }

        public ConfigurationPropertyDataModel Url
        {
            get => _url;
            set
            {
                _url = value;
                RegisterIsValidListener(value);
                SendPropertyChanged("Url");
            }
        }

        public bool IsValid => _isValid;

        public bool IsDirty => GetMyModels().Any(model => model != null && model.IsDirty);

        /// <summary>The field models of the entry (null for fields not assigned).</summary>
        internal virtual IList<ConfigurationPropertyDataModel> GetMyModels() => new List<ConfigurationPropertyDataModel> { _name, _url };

        /// <summary>Follows the validity and dirty state of a field model.</summary>
        protected void RegisterIsValidListener(ConfigurationPropertyDataModel model)
        {
            if (model == null || _listened.Contains(model))
            {
                UpdateIsValid();
                return;
            }

            _listened.Add(model);
            model.ValidChanged += UpdateIsValid;
            model.DirtyChanged += () => SendPropertyChanged("IsDirty");
            UpdateIsValid();
        }

        private void UpdateIsValid()
        {
            bool valid = GetMyModels().All(model => model == null || model.IsValid);
            if (valid != _isValid)
            {
                _isValid = valid;
                SendPropertyChanged("IsValid");
            }
        }
    }
}
