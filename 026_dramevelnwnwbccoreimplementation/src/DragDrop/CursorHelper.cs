/*
 * Builds a WPF drag cursor that shows a snapshot of a FrameworkElement with the current system
 * cursor drawn over it. Create renders the element and the captured system cursor into one bitmap
 * through CaptureScreen and CaptureCursor. GetBitmapPixels then supplies the pixels, which are
 * copied into a top-down 32-bit DIB section, and CreateCursor turns that into a Win32 icon handle
 * and a WPF Cursor exposed by the Cursor property. The element, size and hotspot offset stay in
 * fields so UpdateCursorEffects and CreateNewCursor can rebuild, and exceptions go to
 * DebugUtil.IgnoreException instead of propagating.
 */
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.win32;
using static dramevel.nw.nwbc.util.win32.Native;

using System;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Color = System.Windows.Media.Color;
using Point = System.Windows.Point;
using Size = System.Windows.Size;

namespace dramevel.nw.nwbc.core.implementation.DragDrop
{
    internal class CursorHelper: IDisposable
    {
        private IconHandle _iconHandle;
        /// <summary>
        /// Address of the DIB section's pixel memory, returned by CreateDIBSection; Create copies
        /// the rendered pixels to it.
        /// </summary>
        private IntPtr _ppvBits = IntPtr.Zero;
        private Cursor _ghostCursor;
        /// <summary>
        /// Size used for every rebuild; UpdateCursorEffects reuses it, so a constructor or
        /// CreateNewCursor must have set it first.
        /// </summary>
        private Size _size;
        /// <summary>
        /// Assigned at the start of Create; CaptureScreen and CreateCursor read its FlowDirection
        /// and ActualWidth to place the hotspot.
        /// </summary>
        private FrameworkElement _visual;
        private BitmapHandle _dibSectionHandle;
        private int _width;
        private int _height;
        /// <summary>
        /// Hotspot offset from the cursor's top-left corner; constructors that take no offset leave
        /// it at (0,0).
        /// </summary>
        private Vector _iconOffset;
        private bool _alreadyDisposed;

        public Cursor Cursor
        {
            get { return _ghostCursor; }
        }

        /// <summary>
        /// Rebuilds from the stored element and size, picking up a changed system cursor or element
        /// appearance, and relies on an earlier Create having stored _visual.
        /// </summary>
        public void UpdateCursorEffects()
        {
            Create(_visual, _size);
        }

        /// <summary>
        /// The offset is stored before Create because both CaptureScreen and CreateCursor read
        /// _iconOffset; the size comes from the element's current ActualWidth and ActualHeight.
        /// </summary>
        public Cursor CreateNewCursor(FrameworkElement visual, Vector iconOffset)
        {
            _iconOffset = iconOffset;
            _size = new Size(visual.ActualWidth, visual.ActualHeight);
            Create(visual, _size);
            return Cursor;
        }

        private void Create(FrameworkElement visual, Size desiredCursorSize)
        {
            try
            {
                // Must precede CaptureScreen, which reads _visual.FlowDirection.
                _visual = visual;
                BitmapSource renderBitmap = CaptureScreen(visual, desiredCursorSize);
                // The pixel size can exceed the desired size, since CaptureScreen enlarges the
                // bitmap to fit the cursor image.
                _width = renderBitmap.PixelWidth;
                _height = renderBitmap.PixelHeight;
                var bitmapPixels = GetBitmapPixels(renderBitmap, _width, _height);
                // A negative height asks for a top-down DIB, matching the row order CopyPixels
                // produces; 32 bits per pixel matches the 4-byte stride used by GetBitmapPixels.
                var bitmapHeader = new BITMAPV5HEADER(_width, -_height, 32);
                _dibSectionHandle = new BitmapHandle(Native.CreateDIBSection(IntPtr.Zero, ref bitmapHeader, 0, out _ppvBits, IntPtr.Zero, 0));
                Marshal.Copy(bitmapPixels, 0, _ppvBits, bitmapPixels.Length);
                if (!_dibSectionHandle.IsInvalid && _ppvBits != IntPtr.Zero)
                {
                    CreateCursor(_width, _height, _dibSectionHandle);
                }
            }
            catch (Exception ex)
            {
                // A null bitmap from CaptureScreen also ends here, through the PixelWidth read, so
                // Cursor keeps its earlier value.
                DebugUtil.IgnoreException(ex, "CursorHelper.Create");
            }
        }

        internal CursorHelper(FrameworkElement visual)
        {
            _size = new Size(visual.ActualWidth, visual.ActualHeight);
            Create(visual, _size);
        }

        /// <param name="iconOffset">  Location of where the cursor hotspot will be with respect to the 
        ///                           top left corner of the cursor. This is used to properly position the
        ///                           cursor. (i.e. 2,2 means 2 pixels to the right of the top left corner of
        ///                           the cursor will be where the mouse pointer is on the dropping target) </param>
        internal CursorHelper(FrameworkElement visual, Vector iconOffset)
        {
            _iconOffset = iconOffset;
            _size = new Size(visual.ActualWidth, visual.ActualHeight);
            Create(visual, _size);
        }

        /// <param name="desiredCursorSize">   Size of the desired cursor to create </param>
        internal CursorHelper(FrameworkElement visual, Size desiredCursorSize)
        {
            _size = desiredCursorSize;
            Create(visual, _size);
        }

        /// <param name="desiredCursorSize">   Size of the desired cursor to create </param>
        /// <param name="iconOffset">          Location of where the cursor hotspot will be with respect to the 
        ///                                   top left corner of the cursor. This is used to properly position the
        ///                                   cursor. (i.e. 2,2 means 2 pixels to the right of the top left corner of
        ///                                   the cursor will be where the mouse pointer is on the dropping target) </param>
        internal CursorHelper(FrameworkElement visual, Size desiredCursorSize, Vector iconOffset)
        {
            _iconOffset = iconOffset;
            _size = desiredCursorSize;
            Create(visual, _size);
        }

        private void CreateCursor(int width, int height, BitmapHandle dibSectionHandle)
        {
            BitmapHandle monochromeAndMask = null;

            try
            {
                // One plane at one bit per pixel, the same size as the color DIB, serving as the
                // ICONINFO mask while the DIB carries the image.
                monochromeAndMask = new BitmapHandle(Native.CreateBitmap(width, height, 1, 1, IntPtr.Zero));

                // Right-to-left mirrors the offset from the element's right edge: a 100-wide
                // element with offset X 10 gives hotspot 90, while left-to-right gives 10.
                int xHotSpot;
                if (_visual.FlowDirection == FlowDirection.RightToLeft)
                {
                    xHotSpot = (int) _visual.ActualWidth - (int) _iconOffset.X;
                }
                else
                {
                    xHotSpot = (int) _iconOffset.X;
                }

                // fIcon false makes CreateIconIndirect build a cursor that honours these hotspot
                // values.
                var iconInfo = new ICONINFO
                                    {
                                        fIcon = false,
                                        xHotspot = xHotSpot,
                                        yHotspot = (int) _iconOffset.Y,
                                        hbmColor = dibSectionHandle,
                                        hbmMask = monochromeAndMask
                                    };

                // CreateIconIndirect copies the bitmaps into the new icon, which is why the mask
                // can be released in the finally block.
                _iconHandle = Native.CreateIconIndirect(ref iconInfo);

                if (!_iconHandle.IsInvalid)
                {
                    // On an invalid handle no new Cursor is made and the property keeps its
                    // earlier value.
                    _ghostCursor = CursorInteropHelper.Create(_iconHandle);
                }
            }
            finally
            {
                if (monochromeAndMask != null)
                    monochromeAndMask.Dispose();
            }
        }

        /// <summary>
        /// Returns a 96-dpi Pbgra32 bitmap holding the element, drawn at its descendant-bounds
        /// size, with the system cursor placed so its hotspot falls on the icon offset; returns
        /// null on any exception.
        /// </summary>
        private BitmapSource CaptureScreen(FrameworkElement target, Size cursorSize)
        {
            try
            {
                Rect bounds = VisualTreeHelper.GetDescendantBounds(target);

                int xHotSpot = 0;
                int yHotSpot = 0;

                // The hotspot stays (0,0) when no cursor image is captured.
                using (Bitmap cursorBitmap = CaptureCursor(ref xHotSpot, ref yHotSpot))
                {
                    var cursorImageSource = new BitmapImage();

                    if (cursorBitmap != null)
                    {
                        // Saving as PNG into a stream is how the GDI+ Bitmap becomes a WPF
                        // BitmapImage.
                        var cursorImageMemoryStream = new MemoryStream();
                        cursorBitmap.Save(cursorImageMemoryStream, System.Drawing.Imaging.ImageFormat.Png);
                        cursorImageSource.BeginInit();
                        cursorImageSource.StreamSource = cursorImageMemoryStream;
                        cursorImageSource.EndInit();
                    }

                    // Rounded up to whole pixels; in right-to-left the offset counts from the
                    // element's right edge, as in CreateCursor.
                    var iconOffSet = new Point(Math.Ceiling(_iconOffset.X), Math.Ceiling(_iconOffset.Y));
                    iconOffSet.X = (_visual.FlowDirection == FlowDirection.RightToLeft)
                                        ? (_visual.ActualWidth - iconOffSet.X)
                                        : iconOffSet.X;

                    var renderBitmapWidth = cursorSize.Width;
                    var renderBitmapHeight = cursorSize.Height;

                    // Grows only to fit the cursor image: with a desired 50x20, a 32x32 cursor and
                    // offset (2,2), width stays 50 because 34 does not exceed it, and height
                    // becomes 34.
                    if (cursorBitmap != null && (cursorImageSource.Width + iconOffSet.X) > cursorSize.Width)
                    {
                        renderBitmapWidth = (cursorImageSource.Width + iconOffSet.X);
                    }
                    if (cursorBitmap != null && (cursorImageSource.Height + iconOffSet.Y) > cursorSize.Height)
                    {
                        renderBitmapHeight = (cursorImageSource.Height + iconOffSet.Y);
                    }

                    var renderBitmapXOffSet = 0.0;
                    var renderBitmapYOffSet = 0.0;
                    // When the hotspot lies further in than the offset, the cursor image would
                    // start at a negative coordinate, so everything shifts right or down and the
                    // bitmap grows by that much; hotspot 11 with offset 2 gives a shift of 9.
                    if ((iconOffSet.X - xHotSpot) < 0)
                    {
                        renderBitmapXOffSet = xHotSpot - iconOffSet.X;
                        renderBitmapWidth += renderBitmapXOffSet;
                    }
                    if ((iconOffSet.Y - yHotSpot) < 0)
                    {
                        renderBitmapYOffSet = yHotSpot - iconOffSet.Y;
                        renderBitmapHeight += renderBitmapYOffSet;
                    }

                    // Fractional sizes are rounded up to whole pixels.
                    var renderBitmap = new RenderTargetBitmap(((int) Math.Ceiling(renderBitmapWidth)),
                                                              ((int) Math.Ceiling(renderBitmapHeight)),
                                                              96.0,
                                                              96.0,
                                                              PixelFormats.Pbgra32);
                    var dv = new DrawingVisual();
                    using (DrawingContext dc = dv.RenderOpen())
                    {
                        var brush = new VisualBrush(target) {Stretch = Stretch.None};
                        var brush1 = new SolidColorBrush(Color.FromArgb(0xFF, 0x1, 0x1, 0x1));
                        dc.PushOpacityMask(brush1);
                        // Stretch None draws the element unscaled at its bounds size, starting at
                        // the shift origin.
                        dc.DrawRectangle(brush, null, new Rect(new Point(renderBitmapXOffSet, renderBitmapYOffSet),
                                                               bounds.Size));
                        if (cursorBitmap != null)
                        {
                            // Placing the image at offset minus hotspot puts the cursor's hotspot
                            // pixel exactly on the offset point.
                            dc.DrawImage(cursorImageSource, new Rect(new Point(iconOffSet.X - xHotSpot + renderBitmapXOffSet,
                                                                               iconOffSet.Y - yHotSpot + renderBitmapYOffSet),
                                                                     new Size(cursorBitmap.Width, cursorBitmap.Height)));
                        }
                        dc.Pop();
                    }
                    renderBitmap.Render(dv);

                    return renderBitmap;

                }
            }
            catch (Exception exception)
            {
                DebugUtil.IgnoreException(exception, "CaptureScreen");
            }

            return null;
        }

        /// <summary>
        /// Captures the visible system cursor as a GDI+ Bitmap and writes its hotspot to x and y;
        /// returns null and leaves x and y untouched when the cursor is hidden or its icon info
        /// cannot be read.
        /// </summary>
        private Bitmap CaptureCursor(ref int x, ref int y)
        {
            var cursorinfo = new CURSORINFO();
            cursorinfo.cbSize = Marshal.SizeOf(cursorinfo);

            ICONINFO_Unmanaged iconinfo;

            if (Native.GetCursorInfo(ref cursorinfo))
            {
                // 1 is the CURSOR_SHOWING flag; a hidden cursor yields null.
                if (cursorinfo.flags == 1)
                {
                    // Works on a copy so destroying it here cannot affect the live system cursor.
                    IntPtr hicon = Native.CopyIcon(cursorinfo.hCursor);
                    if (Native.GetIconInfo(hicon, out iconinfo))
                    {
                        x = iconinfo.xHotspot;
                        y = iconinfo.yHotspot;
                        // GetIconInfo hands back its own copies of the mask and color bitmaps, and
                        // the pointer was copied above: this method releases all three.
                        Native.DeleteObject(iconinfo.hbmMask);
                        Native.DeleteObject(iconinfo.hbmColor);

                        // Icon.FromHandle does not take ownership, so the handle is destroyed
                        // after ToBitmap has produced an independent bitmap.
                        var icon = Icon.FromHandle(hicon);
                        Bitmap bitmap = icon.ToBitmap();
                        Native.DestroyIcon(hicon);
                        return bitmap;
                    }
                    Native.DestroyIcon(hicon);
                }
            }
            return null;
        }

        /// <summary>
        /// Converts the premultiplied Pbgra32 render to Bgra32 and copies all rows, Int32Rect.Empty
        /// meaning the whole image; a 40x30 bitmap gives stride 160 and a 4800-byte buffer.
        /// </summary>
        private static byte[] GetBitmapPixels(BitmapSource renderBitmap, int width, int height)
        {
            var stride = 4 * width;
            var convertedBitmap = new FormatConvertedBitmap();

            convertedBitmap.BeginInit();
            convertedBitmap.DestinationFormat = PixelFormats.Bgra32;
            convertedBitmap.Source = renderBitmap;
            convertedBitmap.EndInit();
            var pixels = new byte[stride * height];
            convertedBitmap.CopyPixels(Int32Rect.Empty, pixels, stride, 0);
            return pixels;
        }

        ~CursorHelper()
        {
            Dispose(false);
        }

        /// <summary>
        /// The _alreadyDisposed flag turns repeated calls into no-ops; the DIB section handle is
        /// released only on the explicit Dispose path, since the finalizer passes false.
        /// </summary>
        protected virtual void Dispose(bool isDisposing)
        {
            if (_alreadyDisposed)
                return;

            if (isDisposing)
            {
                if (_dibSectionHandle != null)
                    _dibSectionHandle.Dispose();
            }

            _alreadyDisposed = true;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
