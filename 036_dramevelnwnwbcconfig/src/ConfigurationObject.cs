using System;
using System.Collections.Generic;

namespace dramevel.nw.nwbc.config
{
    /// <summary>
    /// An object of the configuration that carries properties: the configuration itself and each service
    /// of the landscape. A change of a property is reported through <see cref="NwbcConfiguration.PropertyChanged"/>.
    /// </summary>
    public class ConfigurationObject
    {
        protected readonly Dictionary<CfgEnums, CfgProperty> _properties = new Dictionary<CfgEnums, CfgProperty>();

        public virtual string GUID { get; set; }

        internal virtual bool IsFinalObject => false;

        public IEnumerable<CfgProperty> Properties => _properties.Values;

        /// <summary>Returns the property; one that is not set yet is created with its default value.</summary>
        public CfgProperty GetPropertyById(CfgEnums id)
        {
            if (!_properties.TryGetValue(id, out CfgProperty property))
            {
                property = new CfgProperty(id, this);
                _properties[id] = property;
            }

            return property;
        }

        public object GetPropertyValue(CfgEnums id, bool onlyIfSet = false)
        {
            CfgProperty property = GetPropertyById(id);
            return onlyIfSet && !property.IsSet ? null : property.Value;
        }

        /// <summary>Sets a property unless it is read-only; returns whether it was set.</summary>
        public bool SetPropertyValue(CfgEnums id, object value, bool notify = true)
        {
            CfgProperty property = GetPropertyById(id);
            if (property.IsReadOnly)
            {
                return false;
            }

            object oldValue = property.Value;
            property.Value = value;
            if (notify && !Equals(CfgProperty.Format(oldValue), property.ValueAsString))
            {
                NwbcConfiguration.RaisePropertyChanged(property);
            }

            return true;
        }

        protected string GetString(CfgEnums id) => GetPropertyById(id).Value as string;

        protected bool GetBool(CfgEnums id) => CfgProperty.ConvertTo<bool>(GetPropertyById(id).Value);
    }
}
