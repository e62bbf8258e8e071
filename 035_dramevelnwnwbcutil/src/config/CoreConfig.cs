namespace dramevel.nw.nwbc.util.config
{
    /// <summary>Configuration entries of the shell's windows.</summary>
    public static class CoreConfig
    {
        /// <summary>Shows the version test mode of the window title.</summary>
        public static readonly ConfigEntry UI_VERSION_TESTMODE_ENABLED = new ConfigEntry("UI_VERSION_TESTMODE_ENABLED", false);
    }
}
