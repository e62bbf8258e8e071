using System;
using System.Windows.Controls;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Busy indicator for java view opening, which adapts to the current theme.
    /// </summary>
    internal class ThemedBusyIndicator : Grid
    {
        /// <summary>
        /// The markup must hold at least two children: index 0 the regular image and index 1 the
        /// high-contrast one. One is removed after base initialization, once the children exist.
        /// </summary>
        protected override void OnInitialized(EventArgs e)
        {
            base.OnInitialized(e);

            // The base theme is checked too, so derived themes also get the high-contrast image.
            if (ThemeManager.CurrentInstance.CurrentTheme.ThemeId.Equals(NwbcThemeID.HIGH_CONTRAST_BLACK) ||
                (ThemeManager.CurrentInstance.CurrentTheme.BaseTheme != null && 
                ThemeManager.CurrentInstance.CurrentTheme.BaseTheme.ThemeId.Equals(NwbcThemeID.HIGH_CONTRAST_BLACK)))
            {
                //remove the blue color temp image
                this.Children.RemoveAt(0);
            }
            else
            {
                //remove the hc white color temp image.
                this.Children.RemoveAt(1);
            }
        }
    }
}
