using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerData;

namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerControls
{
    /// <summary>
    /// The picture of a window in a graph node: the last screenshot of its screen. The thumbnails
    /// that are shown are kept by window handle, so the graph can hide one while its window closes.
    /// </summary>
    internal class Thumbnail : Image
    {
        internal static readonly Dictionary<IntPtr, Thumbnail> ALL_OPEN_THUMBNAILS = new Dictionary<IntPtr, Thumbnail>();

        private IntPtr _handle;

        public Thumbnail()
        {
            Stretch = System.Windows.Media.Stretch.Uniform;
            SetBinding(SourceProperty, new Binding("CurrentScreenshot.ScreenBitmap"));
            DataContextChanged += (sender, e) => Register(e.NewValue as Screen);
        }

        private void Register(Screen screen)
        {
            Release();
            if (screen != null && screen.Handle != IntPtr.Zero)
            {
                _handle = screen.Handle;
                ALL_OPEN_THUMBNAILS[_handle] = this;
            }
        }

        /// <summary>
        /// Shows the picture (true) or hides it (false, while the node slides or the window fades);
        /// the callers name the first argument <c>hide</c> and pass true to show. The close overlay
        /// dims the picture.
        /// </summary>
        internal void OnThumbnailShowHideThumbnails(bool hide, bool showCloseOverlay)
        {
            Visibility = hide ? Visibility.Visible : Visibility.Hidden;
            Opacity = showCloseOverlay ? 0.5 : 1.0;
        }

        /// <summary>Shows (after a delay in ms) or hides the pictures of all graph nodes while the window manager fades in or out.</summary>
        internal static void ShowHideAllThumbnails(bool show, bool updateLayout, int delay)
        {
            foreach (Thumbnail thumbnail in new List<Thumbnail>(ALL_OPEN_THUMBNAILS.Values))
            {
                if (delay > 0)
                {
                    var timer = new System.Windows.Threading.DispatcherTimer { Interval = TimeSpan.FromMilliseconds(delay) };
                    timer.Tick += (sender, e) =>
                    {
                        timer.Stop();
                        thumbnail.ShowHide(show, updateLayout);
                    };
                    timer.Start();
                }
                else
                {
                    thumbnail.ShowHide(show, updateLayout);
                }
            }
        }

        private void ShowHide(bool show, bool updateLayout)
        {
            if (updateLayout)
            {
                UpdateDWMLayout();
            }

            OnThumbnailShowHideThumbnails(show, false);
        }

        /// <summary>Takes a new picture size after the node was laid out again.</summary>
        internal void UpdateDWMLayout() => InvalidateMeasure();

        internal void Release()
        {
            if (_handle != IntPtr.Zero && ALL_OPEN_THUMBNAILS.TryGetValue(_handle, out Thumbnail shown) && shown == this)
            {
                ALL_OPEN_THUMBNAILS.Remove(_handle);
            }

            _handle = IntPtr.Zero;
        }
    }
}
