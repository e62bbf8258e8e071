/*
 * Group box returning a null layout clip, so its content can render outside its layout slot.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    class CliplessGroupBox : GroupBox
    {
        protected override Geometry GetLayoutClip(Size layoutSlotSize)
        {
            return null;
        }
    }
}
