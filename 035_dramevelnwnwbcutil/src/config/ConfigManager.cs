/*
 * Reads typed configuration values. ReadValue looks the entry's name up under CONFIG_KEY, falls
 * back to the entry's default, then turns the raw registry object into the requested type through
 * ConvertTo. When conversion fails it logs the value and falls back again. One shared instance
 * serves the program.
 */
namespace dramevel.nw.nwbc.util.config
{
    using System;
    using System.Globalization;
    using dramevel.nw.nwbc.util.trace;
    using Microsoft.Win32;

    /// <summary>
    /// Reads configuration values from the registry: the value named after the entry in <c>Software\NWBC\Config</c>,
    /// first of the current user, then of the machine; the entry's default when neither holds it.
    /// </summary>
    public partial class ConfigManager
    {
        public const string CONFIG_KEY = @"Software\NWBC\Config";

        private static readonly ConfigManager __instance = new ConfigManager();

        public static ConfigManager Instance
        {
            get { return __instance; }
        }

        public T ReadValue<T>(ConfigEntry entry)
        {
            object value = null;
            // The current user is tried before the machine, so a per-user value overrides the
            // machine-wide one; the loop stops at the first root that has the value.
            foreach (var root in new[] { Microsoft.Win32.Registry.CurrentUser, Microsoft.Win32.Registry.LocalMachine })
            {
                if (new util.Registry(root).TryGetValue(CONFIG_KEY, entry.Name, out value))
                {
                    break;
                }
            }
            if (value == null)
            {
                value = entry.DefaultValue;
            }
            if (value == null)
            {
                return default(T);
            }
            try
            {
                return (T)ConvertTo(value, typeof(T));
            }
            catch (Exception ex)
            {
                Log.LogException(ex, "Invalid configuration value ", entry.Name, "=", value);
                // The default is used only if it already has type T. A string default read as int,
                // for example, gives default(T) instead.
                return entry.DefaultValue is T ? (T)entry.DefaultValue : default(T);
            }
        }

        private static object ConvertTo(object value, Type type)
        {
            // Nullable targets such as bool? are converted as their underlying type.
            type = Nullable.GetUnderlyingType(type) ?? type;
            if (type.IsInstanceOfType(value))
            {
                return value;
            }
            if (type == typeof(bool))
            {
                string text = Convert.ToString(value, CultureInfo.InvariantCulture).Trim();
                int number;
                // Flags may be stored as numbers or words. "1" or " 2 " give true and "0" gives
                // false; "True" goes to bool.Parse. Text like "yes" throws here, and ReadValue
                // then falls back.
                return int.TryParse(text, out number) ? number != 0 : bool.Parse(text);
            }
            if (type.IsEnum)
            {
                // Enum names match regardless of case, and Enum.Parse also accepts numeric text.
                return Enum.Parse(type, Convert.ToString(value, CultureInfo.InvariantCulture), true);
            }
            return Convert.ChangeType(value, type, CultureInfo.InvariantCulture);
        }
    }
}
