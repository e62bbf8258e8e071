namespace dramevel.nw.nwbc.nwbcruntime.core
{
    /// <summary>What a system tells the shell about itself; the theme manager reads the branding of its configuration.</summary>
    public class SystemInfo
    {
        public SystemConfiguration Configuration { get; set; } = new SystemConfiguration();

        /// <summary>The shell configuration a system sends.</summary>
        public class SystemConfiguration
        {
            /// <summary>URL of the branding image shown in the shell header; null for none.</summary>
            public string BrandingImage { get; set; }

            /// <summary>URL opened by a click on the branding image; null for none.</summary>
            public string BrandingUrl { get; set; }
        }
    }
}
