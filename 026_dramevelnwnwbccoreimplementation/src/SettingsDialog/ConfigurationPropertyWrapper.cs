using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.Windows.Controls;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog
{
    /// <summary>
    /// The edited value of one settings field (or one item of a choice list): the value, the value it
    /// started with, the last saved value, and the result of the field's validation rule.
    /// </summary>
    internal class ConfigurationPropertyWrapper : INotifyPropertyChanged
    {
        private object _value;
        private bool _isValid = true;
        private bool _isVisible = true;

        public ConfigurationPropertyWrapper(object value, ValidationRule rule)
        {
            _value = value;
            InitialValue = value;
            ShadowValue = value;
            ValidationRule = rule;
            AutomationId = Convert.ToString(value, CultureInfo.InvariantCulture);
            Validate();
        }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>Raised after each validation of the value.</summary>
        public event Action Validated;

        public ValidationRule ValidationRule { get; }

        /// <summary>Name of a choice item (the enum name of its value).</summary>
        public string AutomationId { get; set; }

        /// <summary>Text shown for a choice item.</summary>
        public string Text => AutomationId;

        public object InitialValue { get; set; }

        /// <summary>The value last saved; the field is dirty while <see cref="Value"/> differs from it.</summary>
        public object ShadowValue { get; set; }

        private IList<Message> _infoMessages = new ObservableCollection<Message>();

        /// <summary>The messages of the last validation (or of a check that runs in the background).</summary>
        public IList<Message> InfoMessages
        {
            get => _infoMessages;
            set
            {
                _infoMessages = value;
                SendPropertyChanged("InfoMessages");
            }
        }

        public object Value
        {
            get => _value;
            set
            {
                _value = value;
                Validate();
                NotifyPossibleChanges();
            }
        }

        public bool IsValid => _isValid;

        public bool IsDirty => !Equals(Convert.ToString(_value, CultureInfo.InvariantCulture), Convert.ToString(ShadowValue, CultureInfo.InvariantCulture));

        public bool IsVisible
        {
            get => _isVisible;
            set
            {
                _isVisible = value;
                SendPropertyChanged("IsVisible");
            }
        }

        private void Validate()
        {
            var messages = new ObservableCollection<Message>();
            if (ValidationRule == null)
            {
                _isValid = true;
            }
            else
            {
                ValidationResult result = ValidationRule.Validate(_value, CultureInfo.CurrentCulture);
                _isValid = result.IsValid;
                if (result.ErrorContent is ValidationInfo info)
                {
                    foreach (Message message in info.Messages)
                    {
                        messages.Add(message);
                    }
                }
            }

            _infoMessages = messages;

            Validated?.Invoke();
        }

        /// <summary>Tells bound views and the owning model that value, validity or dirty state may have changed.</summary>
        public void NotifyPossibleChanges()
        {
            SendPropertyChanged("Value");
            SendPropertyChanged("IsValid");
            SendPropertyChanged("IsDirty");
            SendPropertyChanged("InfoMessages");
        }

        private void SendPropertyChanged(string name) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));

        public override string ToString() => Text;
    }
}
