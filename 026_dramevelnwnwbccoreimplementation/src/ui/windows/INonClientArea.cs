/*
 * Declares a hit test that maps a point to an HT value from the imported Native helpers.
 */
using System.Windows;
using System.Windows.Interop;

using static dramevel.nw.nwbc.util.win32.Native;


namespace dramevel.nw.nwbc.core.implementation.ui.windows
{
    public interface INonClientArea
    {
        HT HitTest(Point point);
    }
}
