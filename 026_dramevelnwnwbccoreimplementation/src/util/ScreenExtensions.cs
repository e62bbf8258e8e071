using System;
using System.Windows;
using System.Windows.Interop;
using dramevel.nw.nwbc.uiutil.implementation;
using Forms = System.Windows.Forms;

namespace dramevel.nw.nwbc.core.implementation.util
{
    /// <summary>The screen a window or a rectangle (device-independent units) is on, and fitting a rectangle into a screen.</summary>
    public static class ScreenExtensions
    {
        public static Forms.Screen GetScreen(this Window window)
        {
            return Forms.Screen.FromHandle(new WindowInteropHelper(window).Handle);
        }

        public static Forms.Screen GetScreen(this Rect rect)
        {
            return Forms.Screen.FromRectangle(new System.Drawing.Rectangle(UiUtil.ToDevicePixels(rect.X), UiUtil.ToDevicePixels(rect.Y),
                UiUtil.ToDevicePixels(rect.Width), UiUtil.ToDevicePixels(rect.Height)));
        }

        /// <summary>The rectangle moved (and shrunk where it is larger) into the working area of the screen.</summary>
        public static Rect EnsureCompletelyVisible(this Rect rect, Forms.Screen screen)
        {
            var area = screen.WorkingArea;
            double left = UiUtil.FromDevicePixels(area.Left), top = UiUtil.FromDevicePixels(area.Top);
            double width = Math.Min(rect.Width, UiUtil.FromDevicePixels(area.Width));
            double height = Math.Min(rect.Height, UiUtil.FromDevicePixels(area.Height));
            double x = Math.Max(left, Math.Min(rect.X, UiUtil.FromDevicePixels(area.Right) - width));
            double y = Math.Max(top, Math.Min(rect.Y, UiUtil.FromDevicePixels(area.Bottom) - height));
            return new Rect(x, y, width, height);
        }
    }

    /// <summary>A Windows icon as a WPF image.</summary>
    public static class IconExtensions
    {
        public static System.Windows.Media.ImageSource ToImageSource(this System.Drawing.Icon icon)
        {
            return Imaging.CreateBitmapSourceFromHIcon(icon.Handle, Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions());
        }
    }
}
