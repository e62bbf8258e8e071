/*
 * Label variant with no layout clip: GetLayoutClip returns null, letting its content render past
 * the slot the parent assigned.
 */
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;


namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    class CliplessLabel : Label
    {
        protected override Geometry GetLayoutClip(Size layoutSlotSize)
        {
            return null;
        }
    }
}
