namespace dramevel.nw.nwbc.model.api.runtime
{
    /// <summary>The navigation modes a page's EPCM navigation asks for.</summary>
    public enum EpcmNavMode
    {
        Default,
        NewWindow,
        NewTab,
        Replace,
    }

    public static class EpcmNavModeExtensions
    {
        /// <summary>The shell's navigation mode for an EPCM navigation mode.</summary>
        public static LsapiNavMode ToLsapiNavMode(this EpcmNavMode mode)
        {
            switch (mode)
            {
                case EpcmNavMode.NewWindow:
                    return LsapiNavMode.NewWindow;
                case EpcmNavMode.NewTab:
                    return LsapiNavMode.NativeTab;
                case EpcmNavMode.Replace:
                    return LsapiNavMode.Replace;
                default:
                    return LsapiNavMode.Default;
            }
        }
    }
}
