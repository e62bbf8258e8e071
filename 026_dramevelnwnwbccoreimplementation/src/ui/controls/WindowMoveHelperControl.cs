/*
 * Control whose HitTest reports CAPTION for every point, through the INonClientArea contract.
 */
using System.Windows;
using System.Windows.Controls;
using dramevel.nw.nwbc.util.win32;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    class WindowMoveHelperControl : Control, ui.windows.INonClientArea
    {
        public Native.HT HitTest(Point point)
        {
            return Native.HT.CAPTION;
        }
    }
}
