using System;

namespace dramevel.nw.nwbc.core.implementation.ui.windows
{
    /// <summary>
    /// Switches on the accessibility features of .NET 4.7.1 and later (live regions the shell announces to screen
    /// readers, keyboard focus visuals) when the first shell window is shown.
    /// </summary>
    internal static class AutomationHelper
    {
        internal static void Register()
        {
            AppContext.SetSwitch("Switch.UseLegacyAccessibilityFeatures", false);
            AppContext.SetSwitch("Switch.UseLegacyAccessibilityFeatures.2", false);
            AppContext.SetSwitch("Switch.UseLegacyAccessibilityFeatures.3", false);
        }
    }
}
