/*
 * Wraps the Desktop Window Manager calls from dwmapi.dll together with the native structures and
 * flags they take. Callers fill MARGINS, DWM_BLURBEHIND or ThumbnailProperties and pass them by
 * ref. The flag fields mark which members the native side reads. DwmIsCompositionEnabled is the
 * only wrapper that turns a missing DLL into a plain false. Every other extern returns the raw
 * HRESULT, where 0 means success.
 */
namespace dramevel.nw.nwbc.util.win32
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>The Desktop Window Manager functions (dwmapi) the shell uses: glass frames, blur and taskbar thumbnails.</summary>
    public static class DWM
    {
        /// <summary>
        /// These bits go into DWM_BLURBEHIND.dwFlags and tell DwmEnableBlurBehindWindow which
        /// fields to read. They combine with bitwise or: 0x1 | 0x2 = 0x3 enables blur and applies
        /// hRgnBlur.
        /// </summary>
        public const uint DWM_BB_ENABLE = 0x1;
        public const uint DWM_BB_BLURREGION = 0x2;
        public const uint DWM_BB_TRANSITIONONMAXIMIZED = 0x4;

        [StructLayout(LayoutKind.Sequential)]
        public struct MARGINS
        {
            public int cxLeftWidth;
            public int cxRightWidth;
            public int cyTopHeight;
            public int cyBottomHeight;

            /// <summary>
            /// The parameter order is left, right, top, bottom, which follows the field layout.
            /// Rect's constructor takes left, top, right, bottom instead.
            /// </summary>
            public MARGINS(int left, int right, int top, int bottom)
            {
                cxLeftWidth = left;
                cxRightWidth = right;
                cyTopHeight = top;
                cyBottomHeight = bottom;
            }
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct DWM_BLURBEHIND
        {
            public uint dwFlags;
            /// <summary>
            /// fEnable and fTransitionOnMaximized are int so they match the 4-byte native BOOL: 0
            /// is false and any other value is true.
            /// </summary>
            public int fEnable;
            public IntPtr hRgnBlur;
            public int fTransitionOnMaximized;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct Rect
        {
            public int Left;
            public int Top;
            public int Right;
            public int Bottom;

            public Rect(int left, int top, int right, int bottom)
            {
                Left = left;
                Top = top;
                Right = right;
                Bottom = bottom;
            }
        }

        /// <summary>
        /// ThumbnailProperties.Flags must carry the bit of each member that
        /// DwmUpdateThumbnailProperties should apply; members without their bit are ignored.
        /// </summary>
        [Flags]
        public enum ThumbnailFlags : uint
        {
            RectDestination = 0x1,
            RectSource = 0x2,
            Opacity = 0x4,
            Visible = 0x8,
            SourceClientAreaOnly = 0x10
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct ThumbnailProperties
        {
            public ThumbnailFlags Flags;
            public Rect Destination;
            public Rect Source;
            /// <summary>
            /// Opacity ranges from 0 to 255, and 255 is fully opaque.
            /// </summary>
            public byte Opacity;
            /// <summary>
            /// Marshalling as Bool keeps each flag at 4 bytes, so the structure layout matches the
            /// native one.
            /// </summary>
            [MarshalAs(UnmanagedType.Bool)]
            public bool Visible;
            [MarshalAs(UnmanagedType.Bool)]
            public bool SourceClientAreaOnly;
        }

        /// <summary>True when desktop composition is on; false where there is no DWM.</summary>
        public static bool DwmIsCompositionEnabled()
        {
            // Where dwmapi.dll or the entry point is missing, the call throws instead of returning
            // a code, and the catch turns that into false.
            try
            {
                bool enabled;
                // Composition counts as on only when the HRESULT is 0 and the returned flag is
                // true; any failure code gives false.
                return DwmIsCompositionEnabled(out enabled) == 0 && enabled;
            }
            catch (Exception e) when (e is DllNotFoundException || e is EntryPointNotFoundException)
            {
                return false;
            }
        }

        /// <summary>
        /// EntryPoint lets this private extern share the public wrapper's name; the out parameter
        /// tells the two overloads apart.
        /// </summary>
        [DllImport("dwmapi.dll", EntryPoint = "DwmIsCompositionEnabled")]
        private static extern int DwmIsCompositionEnabled([MarshalAs(UnmanagedType.Bool)] out bool enabled);

        [DllImport("dwmapi.dll")]
        public static extern int DwmExtendFrameIntoClientArea(IntPtr hwnd, ref MARGINS margins);

        [DllImport("dwmapi.dll")]
        public static extern int DwmEnableBlurBehindWindow(IntPtr hwnd, ref DWM_BLURBEHIND blurBehind);

        /// <summary>
        /// The handle written to thumbnail is later passed to DwmUpdateThumbnailProperties and
        /// released with DwmUnregisterThumbnail.
        /// </summary>
        [DllImport("dwmapi.dll")]
        public static extern int DwmRegisterThumbnail(IntPtr destination, IntPtr source, out IntPtr thumbnail);

        [DllImport("dwmapi.dll")]
        public static extern int DwmUnregisterThumbnail(IntPtr thumbnail);

        [DllImport("dwmapi.dll")]
        public static extern int DwmUpdateThumbnailProperties(IntPtr thumbnail, ref ThumbnailProperties properties);

        [DllImport("dwmapi.dll")]
        public static extern int DwmSetIconicThumbnail(IntPtr hwnd, IntPtr hBitmap, uint flags);

        /// <summary>Sets the peek bitmap of a window, drawn at <paramref name="offset"/> in its client area.</summary>
        public static int DwmSetIconicLivePreviewBitmap(IntPtr hwnd, IntPtr hBitmap, ref Native.POINT offset, uint flags)
        {
            // The wrapper takes the point by ref, while the native function receives the POINT by
            // value through the private overload.
            return DwmSetIconicLivePreviewBitmap(hwnd, hBitmap, offset, flags);
        }

        [DllImport("dwmapi.dll", EntryPoint = "DwmSetIconicLivePreviewBitmap")]
        private static extern int DwmSetIconicLivePreviewBitmap(IntPtr hwnd, IntPtr hBitmap, [In] Native.POINT offset, uint flags);

        /// <summary>
        /// value points to the attribute's data and size is that data's length in bytes.
        /// </summary>
        [DllImport("dwmapi.dll")]
        public static extern int DwmSetWindowAttribute(IntPtr hwnd, uint attribute, IntPtr value, uint size);
    }
}
