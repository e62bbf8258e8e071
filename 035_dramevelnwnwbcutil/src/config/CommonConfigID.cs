namespace dramevel.nw.nwbc.util.config
{
    /// <summary>
    /// Configuration values shared by the NWBC programs.
    /// </summary>
    public static class CommonConfigID
    {
        /// <summary>Installation folder of a development client, offered besides the installed clients.</summary>
        public static readonly ConfigEntry DevClientInstallationFolder = new ConfigEntry("DevClientInstallationFolder", null);
    }
}
