using dramevel.nw.nwbc.httpruntime.util;

namespace dramevel.nw.nwbc.nwbcruntime.util
{
    /// <summary>Helpers of the NWBC runtime's pages.</summary>
    public static class NwbcRuntimeUtil
    {
        /// <summary>Whether an icon URI ("sap-icon://name") names an icon the shell has itself; it is then made that icon's key.</summary>
        public static bool TryToGetCorrespondingIconKeyLocally(ref string iconKey) => HttpRuntimeUtil.TryToGetCorrespondingIconKeyLocally(ref iconKey);
    }
}
