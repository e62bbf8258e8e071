namespace dramevel.nw.nwbc.util
{
    using dramevel.nw.nwbc.sapgui_com.api;

    /// <summary>Facts about the GUI the shell drives (kept with the GUI layer, in the shell's util namespace where its callers look).</summary>
    public static class SapGuiUtil
    {
        /// <summary>
        /// The version of the running GUI ("7.70" gives 7 and 70); leaves both values as they are when no GUI runs or its
        /// version cannot be read.
        /// </summary>
        public static void GetSapGuiVersion(ref int major, ref int minor)
        {
            string version = SapguiEnvironment.SapGuiVersion;
            if (string.IsNullOrEmpty(version))
            {
                return;
            }
            string[] parts = version.Split('.');
            int value;
            if (int.TryParse(parts[0], out value))
            {
                major = value;
                minor = parts.Length > 1 && int.TryParse(parts[1], out value) ? value : 0;
            }
        }
    }
}
