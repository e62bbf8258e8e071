using System.Windows;
using System.Windows.Automation;

using dramevel.nw.nwbc.util;
using static dramevel.nw.nwbc.util.win32.Native;


namespace dramevel.nw.nwbc.core.implementation.util
{
    /// <summary>
    /// Frees a lock.
    /// </summary>
    internal delegate void FreeLockHandler();
}
