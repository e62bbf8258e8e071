/*
 * Grid implementing INonClientArea whose HitTest always returns HT.CLIENT, so any point inside it
 * is reported as client area.
 */
using System.Windows;
using System.Windows.Controls;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.util.win32;
using static dramevel.nw.nwbc.util.win32.Native;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    class FullScreenEnabler : Grid, INonClientArea
    {
        public HT HitTest(Point point)
        {
            // behave as client
            return HT.CLIENT;
        }
    }
}
