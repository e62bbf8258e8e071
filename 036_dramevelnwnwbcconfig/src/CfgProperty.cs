using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Reflection;

namespace dramevel.nw.nwbc.config
{
    /// <summary>
    /// One configuration property of a <see cref="ConfigurationObject"/>: its id, typed value and whether it
    /// may be changed (a value from the admin configuration or the global landscape may not).
    /// </summary>
    public partial class CfgProperty
    {
        private object _value;

        public CfgProperty(CfgEnums propertyId, ConfigurationObject owner)
        {
            PropertyId = propertyId;
            CorrespondingConfigurationObject = owner;
            ValueType = TypeOf(propertyId);
            _value = DefaultOf(propertyId);
        }

        public CfgEnums PropertyId { get; }

        public ConfigurationObject CorrespondingConfigurationObject { get; }

        public Type ValueType { get; }

        private bool _isReadOnly;

        /// <summary>True for a value the admin configuration fixes and for each property of a final service.</summary>
        public bool IsReadOnly
        {
            get => _isReadOnly || (CorrespondingConfigurationObject?.IsFinalObject ?? false);
            set => _isReadOnly = value;
        }

        /// <summary>True once a value was read from a file or set; false while the default applies.</summary>
        public bool IsSet { get; private set; }

        public object Value
        {
            get => _value;
            set
            {
                _value = value is string text && ValueType != typeof(string) ? Parse(text, ValueType) : value;
                IsSet = true;
            }
        }

        /// <summary>The number of an enum value; 0 for other values.</summary>
        public int ValueId => _value is Enum ? Convert.ToInt32(_value) : 0;

        /// <summary>The values an enum property can take, by name; empty for other properties.</summary>
        public List<string> SelectableValues => ValueType.IsEnum ? Enum.GetNames(ValueType).ToList() : new List<string>();

        /// <summary>The enum member name of a selectable value.</summary>
        public string GetSelectableValueId(string selectableValue) =>
            Enum.GetName(ValueType, Enum.Parse(ValueType, selectableValue, true));

        /// <summary>The value as the text it is stored with in a file.</summary>
        public string ValueAsString => Format(_value);

        public static Type TypeOf(CfgEnums id)
        {
            FieldInfo field = FieldOf(id);
            var typeAttribute = field?.GetCustomAttribute<CfgTypeAttribute>();
            if (typeAttribute != null)
            {
                return typeAttribute.Type;
            }

            object defaultValue = field?.GetCustomAttribute<DefaultValueAttribute>()?.Value;
            return defaultValue?.GetType() ?? typeof(string);
        }

        public static object DefaultOf(CfgEnums id) => FieldOf(id)?.GetCustomAttribute<DefaultValueAttribute>()?.Value;

        private static FieldInfo FieldOf(CfgEnums id) =>
            typeof(CfgEnums).GetFields(BindingFlags.Public | BindingFlags.Static).FirstOrDefault(f => (CfgEnums)f.GetValue(null) == id);

        /// <summary>The name a property is written to files with: the first of the names of its id (not an alias).</summary>
        public static string NameOf(CfgEnums id) => FieldOf(id)?.Name ?? id.ToString();

        /// <summary>Converts the text of a file to a value of the given type (lists are separated by ';').</summary>
        public static object Parse(string text, Type type)
        {
            if (type == typeof(string))
            {
                return text;
            }

            Type target = Nullable.GetUnderlyingType(type) ?? type;
            if (text == null || (text.Length == 0 && target != typeof(string[]) && !target.IsArray))
            {
                return null;
            }

            if (target.IsEnum)
            {
                return Enum.Parse(target, text, true);
            }

            if (target == typeof(bool))
            {
                // Files of the GUI tool write flags as 1/0 or X.
                return text == "1" || text.Equals("X", StringComparison.OrdinalIgnoreCase) || bool.TryParse(text, out bool flag) && flag;
            }

            if (target.IsArray)
            {
                Type elementType = target.GetElementType();
                string[] parts = text.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries).Select(p => p.Trim()).ToArray();
                Array array = Array.CreateInstance(elementType, parts.Length);
                for (int i = 0; i < parts.Length; i++)
                {
                    array.SetValue(Parse(parts[i], elementType), i);
                }

                return array;
            }

            if (target == typeof(StringDictionary))
            {
                var dictionary = new StringDictionary();
                foreach (string pair in text.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    int eq = pair.IndexOf('=');
                    dictionary[(eq < 0 ? pair : pair.Substring(0, eq)).Trim()] = eq < 0 ? "" : pair.Substring(eq + 1).Trim();
                }

                return dictionary;
            }

            return Convert.ChangeType(text, target, CultureInfo.InvariantCulture);
        }

        public static string Format(object value)
        {
            switch (value)
            {
                case null:
                    return null;
                case string text:
                    return text;
                case StringDictionary dictionary:
                    return string.Join(";", dictionary.Keys.Cast<string>().Select(k => k + "=" + dictionary[k]));
                case Array array:
                    return string.Join(";", array.Cast<object>().Select(Format));
                case bool flag:
                    return flag ? "true" : "false";
                default:
                    return Convert.ToString(value, CultureInfo.InvariantCulture);
            }
        }

        /// <summary>Converts a value to the type a caller asks for; null gives the type's default.</summary>
        public static T ConvertTo<T>(object value)
        {
            if (value == null)
            {
                return default(T);
            }

            if (value is T typed)
            {
                return typed;
            }

            Type target = Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T);
            if (value is string text)
            {
                return (T)Parse(text, target);
            }

            if (target.IsEnum)
            {
                return (T)Enum.ToObject(target, value);
            }

            return (T)Convert.ChangeType(value, target, CultureInfo.InvariantCulture);
        }

        public override string ToString() => PropertyId + "=" + ValueAsString;
    }
}
