using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows.Controls;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.core.implementation.MVVM;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog
{
    /// <summary>
    /// One field of a settings dialog page, bound to one configuration property: it holds the edited
    /// value (<see cref="ValueWrapper"/>), tells whether it differs from the saved value or breaks its
    /// rule, and writes it back to the property on <see cref="Persist"/>.
    /// </summary>
    internal class ConfigurationPropertyDataModel : DataModel
    {
        protected CfgProperty _setting;
        protected ConfigurationPropertyWrapper _shadowWrapper;
        private readonly ValidationRule _rule;
        private ConfigurationPropertyWrapper _valueWrapper;
        private bool _isDirty;
        private bool _isValid = true;

        /// <summary>A field of a landscape service; <paramref name="initialValue"/> (if given) replaces the stored value, as for a new or copied entry.</summary>
        public ConfigurationPropertyDataModel(CfgProperty setting, ValidationRule rule = null, object initialValue = null)
        {
            _setting = setting;
            _rule = rule;
            Init(setting?.Value);
            if (initialValue != null)
            {
                ValueWrapper.Value = initialValue;
            }
        }

        /// <summary>A field of the program's configuration.</summary>
        public ConfigurationPropertyDataModel(CfgEnums propertyId, ValidationRule rule = null, bool reloadOnTranslate = false)
        {
            _setting = NwbcConfiguration.Instance.GetSingleProperty(propertyId);
            _rule = rule;
            ReloadOnTranslate = reloadOnTranslate;
            Init(_setting.Value);
        }

        public event Action DirtyChanged;

        public event Action ValidChanged;

        /// <summary>Set for a field whose choices depend on the language (the client language).</summary>
        internal bool ReloadOnTranslate { get; }

        /// <summary>The choices of an enum or list property; empty for a free value.</summary>
        public ObservableCollection<ConfigurationPropertyWrapper> SelectableItems { get; } = new ObservableCollection<ConfigurationPropertyWrapper>();

        public ConfigurationPropertyWrapper ValueWrapper
        {
            get => _valueWrapper;
            set
            {
                if (_valueWrapper != null)
                {
                    _valueWrapper.PropertyChanged -= OnWrapperChanged;
                }

                _valueWrapper = value;
                if (_valueWrapper != null)
                {
                    _valueWrapper.PropertyChanged += OnWrapperChanged;
                }

                SendPropertyChanged("ValueWrapper");
                UpdateState();
            }
        }

        public bool IsReadOnly => _setting != null && _setting.IsReadOnly;

        /// <summary>The label of the field: the display name of its property.</summary>
        public string DisplayName => _setting?.DisplayName;

        public bool IsDirty
        {
            get => _isDirty;
            internal set
            {
                if (_isDirty != value)
                {
                    _isDirty = value;
                    SendPropertyChanged("IsDirty");
                    DirtyChanged?.Invoke();
                }
            }
        }

        /// <summary>Whether the value keeps the field's rule; a page rule that compares several entries (unique names) may set it.</summary>
        public bool IsValid
        {
            get => _isValid;
            set
            {
                if (value != _isValid)
                {
                    _isValid = value;
                    SendPropertyChanged("IsValid");
                    ValidChanged?.Invoke();
                }
            }
        }

        /// <summary>(Re)starts the field from a value: it becomes the initial and saved value.</summary>
        protected void Init(object value)
        {
            SelectableItems.Clear();
            foreach (object item in GetSelectableValues())
            {
                SelectableItems.Add(new ConfigurationPropertyWrapper(item, _rule));
            }

            ConfigurationPropertyWrapper wrapper = SelectableItems.FirstOrDefault(i => Equals(i.AutomationId, Convert.ToString(value)))
                                                   ?? new ConfigurationPropertyWrapper(value, _rule);
            wrapper.ShadowValue = wrapper.Value;
            _shadowWrapper = wrapper;
            ValueWrapper = wrapper;
        }

        /// <summary>The values the field may take: the values of an enum property, none for others.</summary>
        protected virtual System.Collections.IEnumerable GetSelectableValues() =>
            _setting != null && _setting.ValueType.IsEnum ? Enum.GetValues(_setting.ValueType).Cast<object>() : Enumerable.Empty<object>();

        private void OnWrapperChanged(object sender, PropertyChangedEventArgs e) => UpdateState();

        private void UpdateState()
        {
            IsDirty = _valueWrapper != null && (_valueWrapper != _shadowWrapper || _valueWrapper.IsDirty);
            IsValid = _valueWrapper == null || _valueWrapper.IsValid;
        }

        /// <summary>Writes a changed, valid value to the configuration property, which tells the config listeners.</summary>
        internal virtual void Persist()
        {
            if (_setting != null && IsValid && !IsReadOnly)
            {
                _setting.CorrespondingConfigurationObject.SetPropertyValue(_setting.PropertyId, ValueWrapper.Value);
                ValueWrapper.ShadowValue = ValueWrapper.Value;
                _shadowWrapper = ValueWrapper;
                ValueWrapper.NotifyPossibleChanges();
                IsDirty = false;
            }
        }

        /// <summary>Refreshes texts after a language change.</summary>
        internal virtual void TranslateTexts()
        {
            if (ReloadOnTranslate)
            {
                SendPropertyChanged("SelectableItems");
            }
        }
    }

    /// <summary>The theme field: its choices are the themes the theme manager holds.</summary>
    internal class ThemeConfigurationPropertyDataModel : ConfigurationPropertyDataModel
    {
        public ThemeConfigurationPropertyDataModel(CfgEnums propertyId, ValidationRule rule) : base(propertyId, rule)
        {
        }

        protected override System.Collections.IEnumerable GetSelectableValues() =>
            uiutil.implementation.ThemeManager.CurrentInstance.Themes.Select(theme => (object)theme.Name);

        /// <summary>Saves the theme and switches the shell to it; the start restores it as the last selected standard theme.</summary>
        internal override void Persist()
        {
            base.Persist();
            NwbcThemes.Theme theme = uiutil.implementation.ThemeManager.CurrentInstance.Themes.FirstOrDefault(t => Equals(t.Name, ValueWrapper.Value));
            if (theme != null)
            {
                ui.theme.ThemeSwitch.SwitchTheme(theme);
                App.SETTINGS.Store("LastSelectedStandardTheme", theme.Name);
                App.SETTINGS.Persist();
            }
        }
    }
}
