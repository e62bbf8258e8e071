using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows;
using System.Windows.Media;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.util.win32;

namespace dramevel.nw.nwbc.core.implementation.Taskbar.api
{
    public class TabbedThumbnailEventArgs : EventArgs
    {
        public TabbedThumbnailEventArgs(TabbedThumbnail thumbnail)
        {
            TabbedThumbnail = thumbnail;
        }

        public TabbedThumbnail TabbedThumbnail { get; }

        /// <summary>Set by a handler to keep the taskbar from doing its default (e.g. closing).</summary>
        public bool Cancel { get; set; }
    }

    public class TabbedThumbnailBitmapRequestedEventArgs : TabbedThumbnailEventArgs
    {
        public TabbedThumbnailBitmapRequestedEventArgs(TabbedThumbnail thumbnail) : base(thumbnail)
        {
        }
    }

    /// <summary>
    /// The taskbar preview of one tab of a shell window: the window it shows, its title and its bitmap. The taskbar
    /// raises the events (activate, close, minimize, maximize, bitmap request).
    /// </summary>
    public class TabbedThumbnail : IDisposable
    {
        public TabbedThumbnail(IntPtr parentWindowHandle, IntPtr windowHandle)
        {
            ParentWindowHandle = parentWindowHandle;
            WindowHandle = windowHandle;
            CurrentBitmap = new CompressedBitmap();
        }

        public IntPtr ParentWindowHandle { get; set; }

        public IntPtr WindowHandle { get; set; }

        /// <summary>True while the preview stands for a tab whose canvas window does not exist yet.</summary>
        public bool IsDummy { get; set; }

        public string Title { get; set; }

        /// <summary>Where the bitmap sits inside the window when the taskbar peeks at it.</summary>
        public Vector PeekOffset { get; set; }

        public CompressedBitmap CurrentBitmap { get; }

        public event EventHandler<TabbedThumbnailEventArgs> TabbedThumbnailActivated;
        public event EventHandler<TabbedThumbnailEventArgs> TabbedThumbnailClosed;
        public event EventHandler<TabbedThumbnailEventArgs> TabbedThumbnailMaximized;
        public event EventHandler<TabbedThumbnailEventArgs> TabbedThumbnailMinimized;
        public event EventHandler<TabbedThumbnailBitmapRequestedEventArgs> TabbedThumbnailBitmapRequested;

        /// <summary>The shown bitmap is outdated: the taskbar asks for a new one.</summary>
        public void InvalidatePreview()
        {
            TabbedThumbnailBitmapRequested?.Invoke(this, new TabbedThumbnailBitmapRequestedEventArgs(this));
        }

        public void Dispose()
        {
            CurrentBitmap.Dispose();
        }
    }

    /// <summary>The previews shown on the taskbar, in their order, and the active one.</summary>
    public class TabbedThumbnailManager
    {
        private readonly List<TabbedThumbnail> _thumbnails = new List<TabbedThumbnail>();

        public TabbedThumbnail ActiveTab { get; private set; }

        public void AddThumbnailPreview(TabbedThumbnail preview)
        {
            if (!_thumbnails.Contains(preview))
            {
                _thumbnails.Add(preview);
            }
        }

        /// <summary>The preview now shows another window (its WindowHandle) instead of the one registered under oldWindowHandle.</summary>
        public void ReassignThumbnailPreview(TabbedThumbnail preview, IntPtr oldWindowHandle)
        {
            AddThumbnailPreview(preview);
        }

        public void RemoveThumbnailPreview(TabbedThumbnail preview)
        {
            _thumbnails.Remove(preview);
            if (ActiveTab == preview)
            {
                ActiveTab = null;
            }
        }

        public void SetActiveTab(TabbedThumbnail preview)
        {
            ActiveTab = preview;
        }

        /// <summary>Moves the preview before insertBefore (null: to the end).</summary>
        public void SetTabOrder(TabbedThumbnail preview, TabbedThumbnail insertBefore)
        {
            _thumbnails.Remove(preview);
            int index = insertBefore == null ? -1 : _thumbnails.IndexOf(insertBefore);
            _thumbnails.Insert(index < 0 ? _thumbnails.Count : index, preview);
        }
    }

    public class TaskbarManager
    {
        public static TaskbarManager Instance { get; } = new TaskbarManager();

        public TabbedThumbnailManager TabbedThumbnail { get; } = new TabbedThumbnailManager();
    }

    internal static class TabbedThumbnailNativeMethods
    {
        internal static bool GetClientSize(IntPtr hwnd, out System.Drawing.Size size)
        {
            var rect = new Native.RECT();
            bool ok = Native.GetClientRect(hwnd, ref rect);
            size = new System.Drawing.Size(rect.Width, rect.Height);
            return ok;
        }

        internal static Rectangle GetWindowRectangle(IntPtr hwnd)
        {
            Native.RECT rect = Native.GetWindowRect(hwnd);
            return Rectangle.FromLTRB(rect.Left, rect.Top, rect.Right, rect.Bottom);
        }
    }

    internal static class TabbedThumbnailScreenCapture
    {
        /// <summary>Border widths of the window (window size minus client size, split evenly, caption on top).</summary>
        internal static Thickness GetWindowBorderSize(IntPtr hwnd)
        {
            Rectangle window = TabbedThumbnailNativeMethods.GetWindowRectangle(hwnd);
            System.Drawing.Size client;
            TabbedThumbnailNativeMethods.GetClientSize(hwnd, out client);
            double side = (window.Width - client.Width) / 2.0;
            double bottom = side;
            double top = window.Height - client.Height - bottom;
            return new Thickness(side, top, side, bottom);
        }

        /// <summary>The bottom part of the window (the canvas area below the tab strip) of the given height in pixels.</summary>
        internal static Bitmap NwbcGrabWindowBitmap(IntPtr hwnd, int height)
        {
            Rectangle window = TabbedThumbnailNativeMethods.GetWindowRectangle(hwnd);
            Thickness border = GetWindowBorderSize(hwnd);
            int width = window.Width - (int)(border.Left + border.Right);
            if (width <= 0 || height <= 0)
            {
                return null;
            }
            var bitmap = new Bitmap(width, height);
            using (Graphics graphics = Graphics.FromImage(bitmap))
            {
                graphics.CopyFromScreen(window.Left + (int)border.Left, window.Bottom - (int)border.Bottom - height, 0, 0, bitmap.Size);
            }
            return bitmap;
        }
    }

    /// <summary>What the taskbar shows for a tab: its preview, the window it belongs to and whether it is the active tab.</summary>
    internal class TaskbarData : IDisposable
    {
        internal TaskbarData(TabModel tab, TabbedThumbnail thumbnail, IntPtr handle, ShellWindow shellWindow)
        {
            Tab = tab;
            Thumbnail = thumbnail;
            Handle = handle;
            ShellWindow = shellWindow;
        }

        public TabModel Tab { get; }

        public TabbedThumbnail Thumbnail { get; }

        /// <summary>Handle of the tab's canvas window (zero until it exists).</summary>
        public IntPtr Handle { get; set; }

        public ShellWindow ShellWindow { get; }

        public bool Active { get; set; }

        /// <summary>Set when the window was resized: the preview bitmap must be grabbed again.</summary>
        public bool NeedRefresh { get; set; }

        public ImageSource IconSource { get; set; }

        public string Title
        {
            get { return Thumbnail.Title; }
            set { Thumbnail.Title = value; }
        }

        public void RegisterShellWndResizeEvent()
        {
            ShellWindow.SizeChanged += OnShellWindowSizeChanged;
        }

        public void UnregisterShellWndResizeEvent()
        {
            ShellWindow.SizeChanged -= OnShellWindowSizeChanged;
        }

        private void OnShellWindowSizeChanged(object sender, SizeChangedEventArgs e)
        {
            NeedRefresh = true;
        }

        public void Dispose()
        {
            UnregisterShellWndResizeEvent();
        }
    }
}
