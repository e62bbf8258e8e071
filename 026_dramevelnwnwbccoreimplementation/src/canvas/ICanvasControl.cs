/*
 * Wraps a canvas control so callers can reach its underlying ActiveX object.
 */
using dramevel.nw.nwbc.core.implementation.ui.windows;

namespace dramevel.nw.nwbc.core.implementation.canvas
{
    public interface ICanvasControl
    {
        object ActiveX { get; }

    }
}
