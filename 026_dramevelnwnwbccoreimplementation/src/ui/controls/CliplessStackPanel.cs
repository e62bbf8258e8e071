/*
 * Stack panel whose GetLayoutClip returns null, so children that overflow the panel's layout slot
 * stay visible instead of being cut off.
 */
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    class CliplessStackPanel : StackPanel
    {
        protected override Geometry GetLayoutClip(Size layoutSlotSize)
        {
            return null;
        }
    }
}
