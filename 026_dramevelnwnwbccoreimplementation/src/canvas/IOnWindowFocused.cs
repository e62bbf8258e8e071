using System;
using dramevel.nw.nwbc.core.implementation.ui.windows;

namespace dramevel.nw.nwbc.core.implementation.canvas
{
    /// <summary>
    /// Callback naming the canvas window that got focus, along with a native handle.
    /// </summary>
    public delegate void OnWindowFocused (CanvasWindow window, IntPtr focused);
}
