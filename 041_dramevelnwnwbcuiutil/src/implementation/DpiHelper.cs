using System.Windows;
using System.Windows.Media;

namespace dramevel.nw.nwbc.uiutil.implementation
{
    /// <summary>Converts between device pixels and WPF's logical units (1/96 inch) with the screen's DPI.</summary>
    public static class DpiHelper
    {
        /// <summary>The transformation from device pixels to logical units of the main window's screen (identity without one).</summary>
        public static Matrix DeviceToLogical
        {
            get
            {
                Window window = Application.Current?.MainWindow;
                PresentationSource source = window != null ? PresentationSource.FromVisual(window) : null;
                return source?.CompositionTarget != null ? source.CompositionTarget.TransformFromDevice : Matrix.Identity;
            }
        }

        public static Point DevicePixelsToLogical(Point devicePoint) => DeviceToLogical.Transform(devicePoint);
    }
}
