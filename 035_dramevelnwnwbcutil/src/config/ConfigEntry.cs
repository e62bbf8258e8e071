/*
 * Declares named configuration values. Each pairs the registry value name that
 * ConfigManager.ReadValue looks up with the default it falls back on. The shared ones are static
 * instances created once with the type.
 */
namespace dramevel.nw.nwbc.util.config
{
    /// <summary>
    /// A configuration value: its name (the value name in the configuration store) and its default.
    /// </summary>
    public class ConfigEntry
    {
        /// <summary>
        /// Most flags here default to false, so they stay off unless a registry value turns them
        /// on; DisplayLoadingAnimation is the one in this class that starts on.
        /// </summary>
        public static readonly ConfigEntry HTTP_CONN_PERSISTENT = new ConfigEntry("HTTP_CONN_PERSISTENT", false);

        public static readonly ConfigEntry CONFIG_SHOW_INSTALLATION_WARNINGS = new ConfigEntry("CONFIG_SHOW_INSTALLATION_WARNINGS", false);

        public static readonly ConfigEntry DEBUGLOG_BROWSERCANVAS_DOCUMENTCOMPLETE = new ConfigEntry("DEBUGLOG_BROWSERCANVAS_DOCUMENTCOMPLETE", false);

        public static readonly ConfigEntry DemoShowCanvasType = new ConfigEntry("DemoShowCanvasType", false);

        public static readonly ConfigEntry DisplayLoadingAnimation = new ConfigEntry("DisplayLoadingAnimation", true);

        public static readonly ConfigEntry FEATURE_CONTEXT_MENU_EXT_AVAILABLE = new ConfigEntry("FEATURE_CONTEXT_MENU_EXT_AVAILABLE", false);

        public static readonly ConfigEntry FS_USE_COM = new ConfigEntry("FS_USE_COM", false);

        public static readonly ConfigEntry SAPGUI_DONT_USE_SAPGUI_MIGRATION = new ConfigEntry("SAPGUI_DONT_USE_SAPGUI_MIGRATION", false);

        public static readonly ConfigEntry SHOW_REG_CONFIG_TOOL = new ConfigEntry("SHOW_REG_CONFIG_TOOL", false);

        public static readonly ConfigEntry TRACE_BROWSER_EVENTS = new ConfigEntry("TRACE_BROWSER_EVENTS", false);

        /// <summary>
        /// The runtime type of the default matters. ReadValue casts it to the requested type when a
        /// stored value fails to convert, and a null default yields default(T).
        /// </summary>
        public ConfigEntry(string name, object defaultValue)
        {
            Name = name;
            DefaultValue = defaultValue;
        }

        public string Name { get; private set; }

        public object DefaultValue { get; private set; }

        public override string ToString()
        {
            // Returning Name lets an entry go straight into log text and string concatenation as
            // its value name.
            return Name;
        }
    }
}
