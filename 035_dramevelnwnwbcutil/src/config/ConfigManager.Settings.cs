namespace dramevel.nw.nwbc.util.config
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;

    public partial class ConfigManager
    {
        private readonly Dictionary<string, ConfigSetting> _settings = new Dictionary<string, ConfigSetting>();

        /// <summary>The setting of an entry, to change its value: set it, then <see cref="ApplyValue"/> writes it.</summary>
        public ConfigSetting GetSetting(ConfigEntry entry)
        {
            lock (_settings)
            {
                ConfigSetting setting;
                if (!_settings.TryGetValue(entry.Name, out setting))
                {
                    setting = new ConfigSetting(entry, ReadValue<object>(entry));
                    _settings[entry.Name] = setting;
                }
                return setting;
            }
        }

        /// <summary>Writes the value set on the entry's setting to the current user's configuration.</summary>
        public void ApplyValue(ConfigEntry entry)
        {
            ConfigSetting setting = GetSetting(entry);
            using (var key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(CONFIG_KEY))
            {
                key.SetValue(entry.Name, Convert.ToString(setting.Value, CultureInfo.InvariantCulture));
            }
        }
    }

    /// <summary>The value of a configuration entry as it is being changed.</summary>
    public class ConfigSetting
    {
        internal ConfigSetting(ConfigEntry entry, object value)
        {
            Entry = entry;
            Value = value;
        }

        public ConfigEntry Entry { get; private set; }

        public object Value { get; private set; }

        public void SetValue(object value)
        {
            Value = value;
        }
    }

    /// <summary>Reads of the registry folders the shell keeps its settings in.</summary>
    public static class ConfigUtil
    {
        /// <summary>The values of a folder of the current user's registry, by name, as text (empty when there is no folder).</summary>
        public static IDictionary<string, string> GetAllRegEntriesByFolder(string folder)
        {
            var entries = new Dictionary<string, string>();
            using (var key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(folder))
            {
                if (key != null)
                {
                    foreach (string name in key.GetValueNames())
                    {
                        entries[name] = Convert.ToString(key.GetValue(name), CultureInfo.InvariantCulture);
                    }
                }
            }
            return entries;
        }
    }
}
