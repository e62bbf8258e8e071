using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using dramevel.nw.nwbc.util.win32;

namespace dramevel.nw.nwbc.uiutil.implementation
{
    /// <summary>
    /// Helpers of the WPF screens: tree walks (also as extensions), device pixel conversion, window and mouse positions,
    /// snapshots of windows and visuals, pack URIs.
    /// </summary>
    public static partial class UiUtil
    {
        private static bool? _isRunningInRemoteAppMode;

        /// <summary>Raised when the remote app mode may have changed (bindings to <see cref="IsRunningInRemoteAppMode"/> refresh).</summary>
        public static event EventHandler IsRunningInRemoteAppModeChanged;

        public static bool IsOSVistaOrNewer
        {
            get { return Environment.OSVersion.Platform == PlatformID.Win32NT && Environment.OSVersion.Version.Major >= 6; }
        }

        /// <summary>True when the program runs in a remote desktop session.</summary>
        public static bool IsRunningInRemoteAppMode
        {
            get
            {
                if (!_isRunningInRemoteAppMode.HasValue)
                {
                    _isRunningInRemoteAppMode = System.Windows.Forms.SystemInformation.TerminalServerSession;
                }
                return _isRunningInRemoteAppMode.Value;
            }
        }

        public static void FireIsRunningInRemoteAppModeChanged()
        {
            _isRunningInRemoteAppMode = null;
            EventHandler handler = IsRunningInRemoteAppModeChanged;
            if (handler != null)
            {
                handler(null, EventArgs.Empty);
            }
        }

        /// <summary>The nearest parent of the given type, following the visual tree and, where it ends, the logical tree.</summary>
        public static T Ancestor<T>(this DependencyObject element) where T : class
        {
            return element == null ? null : AncestorOrSelf<T>(Parent(element));
        }

        public static T AncestorOrSelf<T>(this DependencyObject element) where T : class
        {
            for (DependencyObject current = element; current != null; current = Parent(current))
            {
                T found = current as T;
                if (found != null)
                {
                    return found;
                }
            }
            return null;
        }

        /// <summary>The nearest parent of the given type in the visual tree.</summary>
        public static T VisualAncestor<T>(this DependencyObject element) where T : class
        {
            for (DependencyObject current = VisualParent(element); current != null; current = VisualParent(current))
            {
                T found = current as T;
                if (found != null)
                {
                    return found;
                }
            }
            return null;
        }

        /// <summary>The nearest parent of the given type in the logical tree.</summary>
        public static T LogicalAncestor<T>(this DependencyObject element) where T : class
        {
            for (DependencyObject current = element == null ? null : LogicalTreeHelper.GetParent(element); current != null; current = LogicalTreeHelper.GetParent(current))
            {
                T found = current as T;
                if (found != null)
                {
                    return found;
                }
            }
            return null;
        }

        private static DependencyObject VisualParent(DependencyObject element)
        {
            return element is Visual || element is System.Windows.Media.Media3D.Visual3D ? VisualTreeHelper.GetParent(element) : null;
        }

        private static DependencyObject Parent(DependencyObject element)
        {
            return VisualParent(element) ?? LogicalTreeHelper.GetParent(element);
        }

        /// <summary>The screen resolution in dots per inch.</summary>
        public static int GetDpi()
        {
            using (var graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero))
            {
                return (int)graphics.DpiX;
            }
        }

        public static int ToDevicePixels(double logicalPixels)
        {
            return (int)Math.Round(logicalPixels * GetDpi() / 96.0);
        }

        public static double FromDevicePixels(double devicePixels)
        {
            return devicePixels * 96.0 / GetDpi();
        }

        /// <summary>True when two window coordinates are the same up to rounding.</summary>
        public static bool IsSameCoordinate(double a, double b)
        {
            return Math.Abs(a - b) < 1;
        }

        public static IntPtr GetHwnd(Window window)
        {
            return new WindowInteropHelper(window).Handle;
        }

        public static WindowState GetWindowState(this IntPtr hwnd)
        {
            if (Native.IsIconic(hwnd))
            {
                return WindowState.Minimized;
            }
            return Native.IsZoomed(hwnd) ? WindowState.Maximized : WindowState.Normal;
        }

        /// <summary>The mouse position relative to the visual, read from the system (also while another window has the mouse).</summary>
        public static Point GetMousePosition(Visual relativeTo)
        {
            POINT p;
            GetCursorPos(out p);
            return relativeTo.PointFromScreen(new Point(p.X, p.Y));
        }

        /// <summary>True when the system mouse position is inside the element.</summary>
        public static bool CheckIfMouseInsideNative(FrameworkElement element)
        {
            if (element == null || !element.IsVisible)
            {
                return false;
            }
            Point p = GetMousePosition(element);
            return p.X >= 0 && p.Y >= 0 && p.X < element.ActualWidth && p.Y < element.ActualHeight;
        }

        /// <summary>Moves the window into the working area of its screen where it sticks out.</summary>
        public static void EnsureCompletelyVisible(this Window window)
        {
            if (window == null || window.WindowState != WindowState.Normal)
            {
                return;
            }
            var area = System.Windows.Forms.Screen.FromHandle(GetHwnd(window)).WorkingArea;
            double left = FromDevicePixels(area.Left), top = FromDevicePixels(area.Top);
            double right = FromDevicePixels(area.Right), bottom = FromDevicePixels(area.Bottom);
            window.Left = Math.Max(left, Math.Min(window.Left, right - window.ActualWidth));
            window.Top = Math.Max(top, Math.Min(window.Top, bottom - window.ActualHeight));
        }

        /// <summary>Renders the visual into a bitmap at the given resolution.</summary>
        public static BitmapSource GetBitmapForVisual(Visual visual, double dpiX, double dpiY)
        {
            Rect bounds = VisualTreeHelper.GetDescendantBounds(visual);
            if (bounds.IsEmpty)
            {
                var element = visual as FrameworkElement;
                bounds = element == null ? Rect.Empty : new Rect(0, 0, element.ActualWidth, element.ActualHeight);
            }
            if (bounds.IsEmpty || bounds.Width <= 0 || bounds.Height <= 0)
            {
                return null;
            }
            var bitmap = new RenderTargetBitmap((int)Math.Ceiling(bounds.Right * dpiX / 96.0), (int)Math.Ceiling(bounds.Bottom * dpiY / 96.0), dpiX, dpiY, PixelFormats.Pbgra32);
            bitmap.Render(visual);
            bitmap.Freeze();
            return bitmap;
        }

        /// <summary>The bitmap encoded in the format ("PNG", "JPG", "BMP", "GIF") as base64; the bit depth is that of the bitmap.</summary>
        public static string GetBase64FromBitmap(BitmapSource bitmap, string format, string bitsPerPixel)
        {
            if (bitmap == null)
            {
                return null;
            }
            BitmapEncoder encoder;
            switch ((format ?? "PNG").ToUpperInvariant())
            {
                case "JPG":
                case "JPEG":
                    encoder = new JpegBitmapEncoder();
                    break;
                case "BMP":
                    encoder = new BmpBitmapEncoder();
                    break;
                case "GIF":
                    encoder = new GifBitmapEncoder();
                    break;
                default:
                    encoder = new PngBitmapEncoder();
                    break;
            }
            encoder.Frames.Add(BitmapFrame.Create(bitmap));
            using (var stream = new MemoryStream())
            {
                encoder.Save(stream);
                return Convert.ToBase64String(stream.ToArray());
            }
        }

        /// <summary>A snapshot of a native window (also of hosted, non-WPF content).</summary>
        public static BitmapSource CanvasSnapshot(IntPtr hwnd)
        {
            Native.RECT rect;
            if (hwnd == IntPtr.Zero || !Native.GetWindowRect(hwnd, out rect))
            {
                return null;
            }
            return CanvasSnapshot(hwnd, new Int32Rect(0, 0, rect.Width, rect.Height));
        }

        /// <summary>A snapshot of the given area (window coordinates in device pixels) of a native window.</summary>
        public static BitmapSource CanvasSnapshot(IntPtr hwnd, Int32Rect area)
        {
            Native.RECT rect;
            if (hwnd == IntPtr.Zero || area.Width <= 0 || area.Height <= 0 || !Native.GetWindowRect(hwnd, out rect))
            {
                return null;
            }
            IntPtr windowDc = GetWindowDC(hwnd);
            IntPtr memoryDc = CreateCompatibleDC(windowDc);
            IntPtr bitmap = CreateCompatibleBitmap(windowDc, rect.Width, rect.Height);
            IntPtr old = SelectObject(memoryDc, bitmap);
            try
            {
                PrintWindow(hwnd, memoryDc, 0);
                BitmapSource whole = Imaging.CreateBitmapSourceFromHBitmap(bitmap, IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions());
                var result = new CroppedBitmap(whole, area);
                result.Freeze();
                return result;
            }
            finally
            {
                SelectObject(memoryDc, old);
                Native.DeleteObject(bitmap);
                DeleteDC(memoryDc);
                ReleaseDC(hwnd, windowDc);
            }
        }

        /// <summary>The pack URI of a resource file of an assembly: pack://application:,,,/Assembly;component/path.</summary>
        public static Uri MakePackUri(string assemblyName, string relativePath)
        {
            return new Uri("pack://application:,,,/" + assemblyName + ";component/" + relativePath.TrimStart('/'), UriKind.Absolute);
        }

        /// <summary>
        /// Removes the URL parameter starting with <paramref name="pattern"/> that follows <paramref name="separator"/>
        /// ("?" or "&amp;"), with its value: "a?x=1&amp;y=2" without "x=" after "?" gives "a?y=2"; the last parameter goes with its separator.
        /// </summary>
        public static string RemovePattern(string url, string pattern, string separator)
        {
            if (string.IsNullOrEmpty(url))
            {
                return url;
            }
            int start = url.IndexOf(separator + pattern, StringComparison.Ordinal);
            if (start < 0)
            {
                return url;
            }
            int next = url.IndexOf('&', start + separator.Length + pattern.Length);
            if (next < 0)
            {
                return url.Substring(0, start);
            }
            return url.Remove(start + separator.Length, next + 1 - start - separator.Length);
        }

        [StructLayout(LayoutKind.Sequential)]
        private struct POINT
        {
            public int X;
            public int Y;
        }

        [DllImport("user32.dll")]
        private static extern bool GetCursorPos(out POINT point);

        [DllImport("user32.dll")]
        private static extern IntPtr GetWindowDC(IntPtr hwnd);

        [DllImport("user32.dll")]
        private static extern int ReleaseDC(IntPtr hwnd, IntPtr dc);

        [DllImport("user32.dll")]
        private static extern bool PrintWindow(IntPtr hwnd, IntPtr dc, uint flags);

        [DllImport("gdi32.dll")]
        private static extern IntPtr CreateCompatibleDC(IntPtr dc);

        [DllImport("gdi32.dll")]
        private static extern IntPtr CreateCompatibleBitmap(IntPtr dc, int width, int height);

        [DllImport("gdi32.dll")]
        private static extern IntPtr SelectObject(IntPtr dc, IntPtr obj);

        [DllImport("gdi32.dll")]
        private static extern bool DeleteDC(IntPtr dc);
    }
}
