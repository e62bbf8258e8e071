/*
 * Declares the user32 and gdi32 functions, constants and marshalled structures the shell's windows
 * use for placement, regions, icons, cursor, key state and window text, plus two SafeHandle types
 * that free GDI bitmaps and icons. Most members are direct imports. The wrappers return
 * out-parameters as values, pick the 32- or 64-bit entry point by IntPtr.Size, or return an empty
 * string when a text call yields nothing. Structures are laid out sequentially, so their field
 * order must match the native definitions.
 */
namespace dramevel.nw.nwbc.util.win32
{
    using System;
    using System.Runtime.InteropServices;
    using System.Text;
    using Microsoft.Win32.SafeHandles;
    using dramevel.nw.nwbc.util.trace;

    // The window, region, cursor and keyboard functions of user32/gdi32 the shell (026) uses.
    public static partial class Native
    {
        /// <summary>
        /// A window needs WS_EX_LAYERED in the extended style read and written at index -20 before
        /// SetLayeredWindowAttributes with LWA_ALPHA changes its opacity; GWL_EXSTYLE has the same
        /// value as GWL.EXSTYLE.
        /// </summary>
        public const int GWL_EXSTYLE = -20;
        public const int WS_EX_LAYERED = 0x00080000;
        public const uint LWA_ALPHA = 0x2;

        /// <summary>
        /// System command ids, as carried in the wParam of WM_SYSCOMMAND.
        /// </summary>
        public enum SC
        {
            SC_MINIMIZE = 0xF020,
            SC_MAXIMIZE = 0xF030,
            SC_CLOSE = 0xF060
        }

        /// <summary>
        /// Commands for ShowWindow; SW_SHOWNA shows a window without activating it.
        /// </summary>
        public enum SHOWWINDOW
        {
            HIDE = 0,
            SW_SHOWNORMAL = 1,
            SW_MAXIMIZE = 3,
            SW_MINIMIZE = 6,
            SW_SHOWNA = 8,
            SW_RESTORE = 9
        }

        /// <summary>Hit-test results of WM_NCHITTEST.</summary>
        public enum HT
        {
            /// <summary>
            /// Returning CAPTION instead of CLIENT from WM_NCHITTEST lets the user drag the window
            /// by that point.
            /// </summary>
            CLIENT = 1,
            CAPTION = 2
        }

        public enum VK
        {
            VK_RETURN = 0x0D,
            VK_ESCAPE = 0x1B,
            VK_F3 = 0x72,
            /// <summary>
            /// Same value as VirtualKeyStates.VK_LCONTROL, so either enum can test the left control
            /// key.
            /// </summary>
            LCONTROL = 0xA2
        }

        public enum VirtualKeyStates
        {
            /// <summary>
            /// Shift is the key code for either shift key, while control is split into left and
            /// right, so testing any control key takes two calls.
            /// </summary>
            VK_SHIFT = 0x10,
            VK_LCONTROL = 0xA2,
            VK_RCONTROL = 0xA3
        }

        [Flags]
        public enum WS : uint
        {
            CHILD = 0x40000000,
            CLIPCHILDREN = 0x02000000
        }

        /// <summary>
        /// No named members: callers pass default(WS_EX) for no extended styles, or a cast value.
        /// </summary>
        [Flags]
        public enum WS_EX : uint
        {
        }

        public enum GWL
        {
            STYLE = -16,
            EXSTYLE = -20
        }

        [Flags]
        public enum STPFLAG
        {
            /// <summary>
            /// Flags for the taskbar tab properties of ITaskbarList4.SetTabProperties.
            /// </summary>
            STPF_USEAPPTHUMBNAILALWAYS = 0x1,
            STPF_USEAPPPEEKALWAYS = 0x4
        }

        public enum RGN
        {
            /// <summary>
            /// Both names are value 2, the union mode of CombineRegion.
            /// </summary>
            OR = 2,
            RGN_OR = OR
        }

        public enum OLECMDID
        {
            /// <summary>
            /// Used with IWebBrowser2.ExecWB; combined with OLECMDEXECOPT_DONTPROMPTUSER, the zoom
            /// is set without a dialog.
            /// </summary>
            OLECMDID_ZOOM = 19
        }

        public enum OLECMDEXECOPT
        {
            OLECMDEXECOPT_DONTPROMPTUSER = 2
        }

        public enum GetWindowCmd : uint
        {
            /// <summary>
            /// GetWindow with this value returns the window just above in z-order.
            /// </summary>
            GW_HWNDPREV = 3
        }

        [StructLayout(LayoutKind.Sequential)]
        public partial struct RECT
        {
            public int Left;
            public int Top;
            /// <summary>
            /// Right and Bottom lie just past the area, so Width is Right - Left: Left 10, Right
            /// 110 gives 100.
            /// </summary>
            public int Right;
            public int Bottom;

            public int Width
            {
                get { return Right - Left; }
            }

            public int Height
            {
                get { return Bottom - Top; }
            }
        }

        /// <summary>
        /// A class, so the marshaller passes it as a pointer and copies the result back into the
        /// same object.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public class POINT
        {
            public int x;
            public int y;

            public POINT()
            {
            }

            public POINT(int x, int y)
            {
                this.x = x;
                this.y = y;
            }
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct SIZE
        {
            public int cx;
            public int cy;

            public SIZE(int cx, int cy)
            {
                this.cx = cx;
                this.cy = cy;
            }
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct CURSORINFO
        {
            /// <summary>
            /// Must be set to Marshal.SizeOf(CURSORINFO) before GetCursorInfo.
            /// </summary>
            public int cbSize;
            public int flags;
            public IntPtr hCursor;
            /// <summary>
            /// The two ints keep the layout of the native POINT member.
            /// </summary>
            public int ptScreenPosX;
            public int ptScreenPosY;
        }

        /// <summary>Icon data handed to CreateIconIndirect (bitmaps as handles).</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct ICONINFO
        {
            /// <summary>
            /// True means an icon; false means a cursor, which uses the hotspot.
            /// </summary>
            public bool fIcon;
            public int xHotspot;
            public int yHotspot;
            /// <summary>
            /// Because the system copies the bitmaps in CreateIconIndirect, these handles may be
            /// disposed once it returns.
            /// </summary>
            public BitmapHandle hbmMask;
            public BitmapHandle hbmColor;
        }

        /// <summary>Icon data returned by GetIconInfo (bitmaps as raw handles).</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct ICONINFO_Unmanaged
        {
            public bool fIcon;
            public int xHotspot;
            public int yHotspot;
            /// <summary>
            /// Raw handles of bitmaps GetIconInfo creates; the caller deletes them with
            /// DeleteObject.
            /// </summary>
            public IntPtr hbmMask;
            public IntPtr hbmColor;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct BITMAPV5HEADER
        {
            public uint bV5Size;
            public int bV5Width;
            public int bV5Height;
            public ushort bV5Planes;
            public ushort bV5BitCount;
            public uint bV5Compression;
            public uint bV5SizeImage;
            public int bV5XPelsPerMeter;
            public int bV5YPelsPerMeter;
            public uint bV5ClrUsed;
            public uint bV5ClrImportant;
            public uint bV5RedMask;
            public uint bV5GreenMask;
            public uint bV5BlueMask;
            public uint bV5AlphaMask;
            public uint bV5CSType;
            public int bV5EndpointsRedX, bV5EndpointsRedY, bV5EndpointsRedZ;
            public int bV5EndpointsGreenX, bV5EndpointsGreenY, bV5EndpointsGreenZ;
            public int bV5EndpointsBlueX, bV5EndpointsBlueY, bV5EndpointsBlueZ;
            public uint bV5GammaRed;
            public uint bV5GammaGreen;
            public uint bV5GammaBlue;
            public uint bV5Intent;
            public uint bV5ProfileData;
            public uint bV5ProfileSize;
            public uint bV5Reserved;

            /// <summary>A 32-bit top-down (negative height) BGRA bitmap header.</summary>
            public BITMAPV5HEADER(int width, int height, ushort bitCount) : this()
            {
                // GDI recognises the V5 layout by this size; the ": this()" call has zeroed every
                // other field.
                bV5Size = (uint)Marshal.SizeOf(typeof(BITMAPV5HEADER));
                bV5Width = width;
                // Used as given: a negative height makes the first row the top one.
                bV5Height = height;
                bV5Planes = 1;
                bV5BitCount = bitCount;
                // With bit fields, the masks below place each channel, so a 32-bit pixel reads as
                // 0xAARRGGBB: 0x80FF0000 is half-transparent red.
                bV5Compression = 3; // BI_BITFIELDS
                bV5RedMask = 0x00FF0000;
                bV5GreenMask = 0x0000FF00;
                bV5BlueMask = 0x000000FF;
                bV5AlphaMask = 0xFF000000;
            }
        }

        [DllImport("user32.dll", EntryPoint = "GetWindowRect")]
        private static extern bool GetWindowRectNative(IntPtr hwnd, out RECT rect);

        /// <summary>
        /// The outer rectangle in screen coordinates, frame included.
        /// </summary>
        public static RECT GetWindowRect(IntPtr hwnd)
        {
            RECT rect;
            GetWindowRectNative(hwnd, out rect);
            return rect;
        }

        /// <summary>
        /// Client coordinates, so Left and Top are 0 and Right and Bottom give the size.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern bool GetClientRect(IntPtr hwnd, ref RECT rect);

        [DllImport("user32.dll", EntryPoint = "AdjustWindowRectEx")]
        private static extern bool AdjustWindowRectExNative(ref RECT rect, WS style, bool menu, WS_EX exStyle);

        /// <summary>The window rectangle that has the given client rectangle.</summary>
        public static RECT AdjustWindowRectEx(RECT clientRect, WS style, bool menu, WS_EX exStyle)
        {
            // clientRect is a copy; the native call moves its edges outward by the frame, so Left
            // and Top decrease and Right and Bottom increase.
            AdjustWindowRectExNative(ref clientRect, style, menu, exStyle);
            return clientRect;
        }

        /// <summary>
        /// After a successful call the system owns the region, so the caller must not delete it.
        /// </summary>
        [DllImport("user32.dll", EntryPoint = "SetWindowRgn")]
        public static extern int SetWindowRegion(IntPtr hwnd, IntPtr region, int redraw);

        [DllImport("gdi32.dll")]
        public static extern bool DeleteObject(IntPtr gdiObject);

        [DllImport("gdi32.dll", EntryPoint = "CreateRectRgn")]
        public static extern IntPtr CreateRectangleRegion(int left, int top, int right, int bottom);

        /// <summary>
        /// The last two values are the width and height of the ellipse that rounds the corners.
        /// </summary>
        [DllImport("gdi32.dll", EntryPoint = "CreateRoundRectRgn")]
        public static extern IntPtr CreateRoundedRectangleRegion(int left, int top, int right, int bottom, int widthEllipse, int heightEllipse);

        /// <summary>
        /// The destination must already be an existing region; it is overwritten with the result.
        /// </summary>
        [DllImport("gdi32.dll", EntryPoint = "CombineRgn")]
        public static extern int CombineRegion(IntPtr destination, IntPtr source1, IntPtr source2, RGN mode);

        /// <summary>
        /// bits receives the pixel memory, which belongs to the bitmap and is freed with it by
        /// DeleteObject.
        /// </summary>
        [DllImport("gdi32.dll")]
        public static extern IntPtr CreateDIBSection(IntPtr hdc, ref BITMAPV5HEADER header, uint usage, out IntPtr bits, IntPtr section, uint offset);

        /// <summary>
        /// With 1 plane and 1 bit per pixel this gives the monochrome mask an icon needs.
        /// </summary>
        [DllImport("gdi32.dll")]
        public static extern IntPtr CreateBitmap(int width, int height, uint planes, uint bitsPerPixel, IntPtr bits);

        [DllImport("user32.dll")]
        public static extern bool ShowWindow(IntPtr hwnd, SHOWWINDOW command);

        [DllImport("user32.dll")]
        public static extern bool EnableWindow(IntPtr hwnd, bool enable);

        [DllImport("user32.dll")]
        public static extern bool IsIconic(IntPtr hwnd);

        [DllImport("user32.dll")]
        public static extern bool IsZoomed(IntPtr hwnd);

        [DllImport("user32.dll")]
        public static extern bool IsChild(IntPtr parent, IntPtr hwnd);

        [DllImport("user32.dll")]
        public static extern bool SetForegroundWindow(IntPtr hwnd);

        [DllImport("user32.dll")]
        public static extern int GetForegroundWindow();

        [DllImport("user32.dll")]
        public static extern IntPtr SetFocus(IntPtr hwnd);

        [DllImport("user32.dll")]
        public static extern IntPtr GetFocus();

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        public static extern IntPtr FindWindow(string className, string windowName);

        [DllImport("user32.dll")]
        public static extern IntPtr GetWindow(IntPtr hwnd, GetWindowCmd command);

        [DllImport("user32.dll")]
        private static extern IntPtr GetAncestor(IntPtr hwnd, uint flags);

        /// <summary>The top owner window of the window (GA_ROOTOWNER).</summary>
        public static IntPtr GetRootowner(IntPtr hwnd)
        {
            return GetAncestor(hwnd, 3);
        }

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        public static extern IntPtr SendMessage(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam);

        /// <summary>
        /// HandleRef keeps its wrapper object alive until the call returns.
        /// </summary>
        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        public static extern IntPtr SendMessage(HandleRef hwnd, int msg, IntPtr wParam, IntPtr lParam);

        /// <summary>
        /// The same string gives the same message number in every process of the session.
        /// </summary>
        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        public static extern uint RegisterWindowMessage(string message);

        [DllImport("user32.dll")]
        public static extern int GetWindowLong(IntPtr hwnd, int index);

        [DllImport("user32.dll")]
        public static extern int SetWindowLong(IntPtr hwnd, int index, int value);

        [DllImport("user32.dll", EntryPoint = "GetWindowLong")]
        private static extern int GetWindowLong32(IntPtr hwnd, GWL index);

        [DllImport("user32.dll", EntryPoint = "GetWindowLongPtr")]
        private static extern IntPtr GetWindowLongPtr64(IntPtr hwnd, GWL index);

        public static IntPtr GetWindowLongPtr(IntPtr hwnd, GWL index)
        {
            // 32-bit user32 exports no GetWindowLongPtr, so there GetWindowLong is called and its
            // int widened.
            return IntPtr.Size > 4 ? GetWindowLongPtr64(hwnd, index) : new IntPtr(GetWindowLong32(hwnd, index));
        }

        /// <summary>
        /// The caller picks this or the 32-bit SetClassLong by process bitness; the getters below
        /// come in the same pair.
        /// </summary>
        [DllImport("user32.dll", EntryPoint = "SetClassLongPtr")]
        public static extern IntPtr SetClassLongPtr64(HandleRef hwnd, int index, IntPtr value);

        [DllImport("user32.dll", EntryPoint = "SetClassLong")]
        public static extern uint SetClassLongPtr32(HandleRef hwnd, int index, uint value);

        [DllImport("user32.dll", EntryPoint = "GetClassLongPtr")]
        public static extern IntPtr GetClassLongPtr64(HandleRef hwnd, int index);

        [DllImport("user32.dll", EntryPoint = "GetClassLong")]
        public static extern uint GetClassLongPtr32(HandleRef hwnd, int index);

        [DllImport("user32.dll")]
        public static extern bool SetLayeredWindowAttributes(IntPtr hwnd, uint colorKey, byte alpha, uint flags);

        [DllImport("user32.dll")]
        private static extern short GetKeyState(int virtualKey);

        public static bool IsKeyPressed(VK key)
        {
            // Bit 15 of GetKeyState is set while the key is down, and bit 0 is the toggle: -127
            // (0xFF81) gives true, 1 gives false. The state is the thread's view as of its last
            // message, not the live key.
            return (GetKeyState((int)key) & 0x8000) != 0;
        }

        public static bool IsKeyPressed(VirtualKeyStates key)
        {
            return (GetKeyState((int)key) & 0x8000) != 0;
        }

        /// <summary>The screen position of the mouse cursor, written into <paramref name="point"/> (POINT is a class, so it is handed over by value).</summary>
        public static bool GetCursorPos(ref POINT point)
        {
            // The ref is only for the call shape; the object itself is filled, so point must not
            // be null.
            return GetCursorPos(point);
        }

        [DllImport("user32.dll", EntryPoint = "GetCursorPos")]
        private static extern bool GetCursorPos([In, Out] POINT point);

        [DllImport("user32.dll")]
        public static extern bool GetCursorInfo(ref CURSORINFO info);

        [DllImport("user32.dll")]
        public static extern IntPtr CopyIcon(IntPtr icon);

        [DllImport("user32.dll")]
        public static extern bool GetIconInfo(IntPtr icon, out ICONINFO_Unmanaged info);

        /// <summary>
        /// The parameterless IconHandle constructor lets the marshaller wrap the returned handle.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern IconHandle CreateIconIndirect([In] ref ICONINFO info);

        [DllImport("user32.dll")]
        public static extern bool DestroyIcon(IntPtr icon);

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        private static extern int GetClassName(IntPtr hwnd, StringBuilder name, int count);

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        private static extern int GetWindowText(IntPtr hwnd, StringBuilder text, int count);

        public static string GetWindowClassName(IntPtr hwnd)
        {
            var name = new StringBuilder(256);
            // A result of 0 stands for both failure and an empty name, and both give string.Empty.
            return GetClassName(hwnd, name, name.Capacity) > 0 ? name.ToString() : string.Empty;
        }

        public static string GetWindowTitle(IntPtr hwnd)
        {
            // A longer title is cut to 511 characters plus the terminator.
            var text = new StringBuilder(512);
            return GetWindowText(hwnd, text, text.Capacity) > 0 ? text.ToString() : string.Empty;
        }

        /// <summary>The window handle with its class and title, for traces.</summary>
        public static string DescribeWindow(IntPtr hwnd)
        {
            try
            {
                // {0:x8} pads to at least eight hex digits: handle 0x1234 prints "00001234";
                // larger 64-bit values print in full.
                return string.Format("{0:x8} {1} \"{2}\"", hwnd.ToInt64(), GetWindowClassName(hwnd), GetWindowTitle(hwnd));
            }
            catch (Exception)
            {
                // No user32 (Mono without Windows): the handle alone.
                return string.Format("{0:x8}", hwnd.ToInt64());
            }
        }

        /// <summary>Writes a window message to the verbose trace, marked with a source letter.</summary>
        public static void TraceMessage(char source, IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam)
        {
            // Checking the level first keeps the argument array and boxing off the path when
            // verbose tracing is off.
            if (LogInfrastructure.TraceLevel >= System.Diagnostics.TraceLevel.Verbose)
            {
                Log.Verbose(source, " msg=0x", msg.ToString("x4"), " hwnd=", hwnd, " w=", wParam, " l=", lParam);
            }
        }

        /// <summary>The signed x coordinate in an lParam.</summary>
        public static int GetXLParam(long lParam) => Loword(lParam);

        /// <summary>The signed y coordinate in an lParam.</summary>
        public static int GetYLParam(long lParam) => Hiword(lParam);

        [StructLayout(LayoutKind.Sequential)]
        private struct ANIMATIONINFO
        {
            public int cbSize;
            public int iMinAnimate;
        }

        [DllImport("user32.dll", SetLastError = true)]
        private static extern bool SystemParametersInfo(uint action, uint param, ref ANIMATIONINFO info, uint winIni);

        /// <summary>The system setting "animate windows when minimizing and maximizing".</summary>
        public static bool MinMaxAnimation
        {
            get
            {
                var info = new ANIMATIONINFO { cbSize = Marshal.SizeOf(typeof(ANIMATIONINFO)) };
                // uiParam has to be the structure size; if the call fails, iMinAnimate stays 0 and
                // the getter reports false.
                SystemParametersInfo(0x0048 /* SPI_GETANIMATION */, (uint)info.cbSize, ref info, 0);
                return info.iMinAnimate != 0;
            }
            set
            {
                var info = new ANIMATIONINFO { cbSize = Marshal.SizeOf(typeof(ANIMATIONINFO)), iMinAnimate = value ? 1 : 0 };
                // winIni 0 neither saves the change to the user profile nor broadcasts it, so it
                // lasts only for the session.
                SystemParametersInfo(0x0049 /* SPI_SETANIMATION */, (uint)info.cbSize, ref info, 0);
            }
        }
    }

    /// <summary>A GDI bitmap handle, deleted when released.</summary>
    public class BitmapHandle : SafeHandleZeroOrMinusOneIsInvalid
    {
        /// <summary>
        /// Handles 0 and -1 count as invalid, so a failed create is never passed to ReleaseHandle.
        /// </summary>
        public BitmapHandle() : base(true)
        {
        }

        /// <summary>
        /// Takes ownership of an existing handle: disposing this object deletes the bitmap.
        /// </summary>
        public BitmapHandle(IntPtr handle) : base(true)
        {
            SetHandle(handle);
        }

        /// <summary>
        /// Called at most once, on Dispose or finalization.
        /// </summary>
        protected override bool ReleaseHandle()
        {
            return Native.DeleteObject(handle);
        }
    }

    /// <summary>An icon or cursor handle, destroyed when released.</summary>
    public class IconHandle : SafeHandleZeroOrMinusOneIsInvalid
    {
        public IconHandle() : base(true)
        {
        }

        protected override bool ReleaseHandle()
        {
            return Native.DestroyIcon(handle);
        }
    }
}
