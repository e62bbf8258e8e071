/*
 * Full-screen, topmost, transparent window that shows the graph view of the screens. It is created
 * once and then shown or hidden by fading Opacity. The graph control and thumbnails appear only
 * once it is fully visible, and they are hidden as soon as hiding starts. Holding Ctrl turns on
 * mouse-wheel handling in the graph control.
 */
using System;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Animation;
using dramevel.nw.nwbc.core.implementation.FocusHandling;
using dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerControls;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.win32;

namespace dramevel.nw.nwbc.core.implementation.ScreenManager
{
	/// <summary>
	/// Interaction logic for ScreenManagerWindow.xaml
	/// </summary>

	public partial class ScreenManagerWindow
	{
		SolidColorBrush _backgroundBrush;

		/// <summary>
		/// The window covers the primary screen from the origin. It starts at Opacity 0, so the
		/// first ShowWindow fades it in from invisible.
		/// </summary>
		public ScreenManagerWindow()
		{
			WindowStartupLocation = WindowStartupLocation.Manual;
			Left = 0;
			Top = 0;
			Width = SystemParameters.PrimaryScreenWidth;
			Height = SystemParameters.PrimaryScreenHeight;
			Topmost = true;
			WindowStyle = WindowStyle.None;
			AllowsTransparency = true;
			ResizeMode = ResizeMode.CanResize;
			ShowInTaskbar = true;
			InitializeComponent();
			GraphViewerControl.Visibility = Visibility.Collapsed;
			Background = Brushes.Transparent;
			Loaded += SetBlurBehind;

			Opacity = 0.0;
			Title = Translation.Get(NwbcTextID.SH_TUTORIAL_WINDOWMANAGER_TITEL);
		}

		/// <summary>
		/// The resource lookup waits until the window's source is initialized; the inner grid gets
		/// the dark brush while the window background stays transparent.
		/// </summary>
		protected override void OnSourceInitialized(EventArgs e)
		{
			using (new Footprint())
			{
				_backgroundBrush = (SolidColorBrush) FindResource("ContentBackGroundColorDark");
				_backGroundGrid.Background = _backgroundBrush;
			}
			base.OnSourceInitialized(e);
		}

		protected override void OnPreviewKeyDown(System.Windows.Input.KeyEventArgs e)
		{
			// Mouse-wheel handling stays on only while either Ctrl key is held, and the matching
			// key-up turns it off again.
			if ((e.Key == System.Windows.Input.Key.LeftCtrl) || (e.Key == System.Windows.Input.Key.RightCtrl))
			{
				GraphViewerControl.MouseWheelActive = true;
			}

			base.OnPreviewKeyDown(e);
		}

		protected override void OnPreviewKeyUp(System.Windows.Input.KeyEventArgs e)
		{
			if ((e.Key == System.Windows.Input.Key.LeftCtrl) || (e.Key == System.Windows.Input.Key.RightCtrl))
			{
				GraphViewerControl.MouseWheelActive = false;
			}

			base.OnPreviewKeyUp(e);
		}

		void SetBlurBehind(object sender, RoutedEventArgs e)
		{
			if (UiUtil.IsOSVistaOrNewer)
			{
				GlassHelper.SetBlurBehind(this, new Thickness(0));
			}
		}

		void OnScreenManagerWindowActivated(object sender, EventArgs e)
		{
		}

		/// <summary>
		/// Fades from 1 to 0 over 100 ms, or jumps to 0. Hide is called 100 ms later in both cases.
		/// </summary>
		internal void HideWindow(bool animated)
		{
			if (animated)
			{
				var fadeOutAnimation = new DoubleAnimation(1.0, 0.0, TimeSpan.FromMilliseconds(100))
				{
					AccelerationRatio = 0.8,
					RepeatBehavior = new RepeatBehavior(1.0)
				};
				fadeOutAnimation.Completed += (a, b) =>
				{
					GraphViewerControl.Visibility = Visibility.Collapsed;
					// Removing the animation is needed, because the finished animation would
					// otherwise keep overriding the Opacity set next.
					BeginAnimation(OpacityProperty, null);
					Opacity = 0.0;

					UI.Thread.BeginRun((c, d) => Hide(), 100, "Delay Hide");
				};
				BeginAnimation(OpacityProperty, fadeOutAnimation);

				Thumbnail.ShowHideAllThumbnails(false, false, 0);
			}
			else
			{
				BeginAnimation(OpacityProperty, null);
				GraphViewerControl.Visibility = Visibility.Collapsed;
				Opacity = 0.0;

				Thumbnail.ShowHideAllThumbnails(false, false, 0);

				UI.Thread.BeginRun((a, b) => Hide(), 100, "Delay Hide");
			}
		}

		/// <summary>
		/// Position and size are reapplied on each show to match the primary screen. Show is called
		/// right after the fade starts, and the graph, thumbnails and keyboard focus follow when
		/// the 150 ms fade completes.
		/// </summary>
		internal void ShowWindow(bool animated)
		{
			Left = 0;
			Top = 0;
			Width = SystemParameters.PrimaryScreenWidth;
			Height = SystemParameters.PrimaryScreenHeight;

			if (animated)
			{
				var fadeInAnimation = new DoubleAnimation(0, 1, TimeSpan.FromMilliseconds(150))
				{
					DecelerationRatio = 0.8,
					RepeatBehavior = new RepeatBehavior(1.0)
				};
				fadeInAnimation.Completed += (a, b) =>
				{
				    BeginAnimation(OpacityProperty, null);
					Opacity = 1.0;
					GraphViewerControl.Visibility = Visibility.Visible;

					Thumbnail.ShowHideAllThumbnails(true, true, 10);

                    NWBCFocusManager.KeyboardFocus(this);
                };
				BeginAnimation(OpacityProperty, fadeInAnimation);
				Show();
			}
			else
			{
				BeginAnimation(OpacityProperty, null);
				Opacity = 1.0;
				GraphViewerControl.Visibility = Visibility.Visible;
				Thumbnail.ShowHideAllThumbnails(true, true, 0);

				Show();

                NWBCFocusManager.KeyboardFocus(this);
            }
		}

		/// <summary>
		/// Builds a region inset from the given size. For 800 by 600, the region call receives 10,
		/// 10, 790 and 590.
		/// </summary>
		internal virtual void SetWindowRegions(HwndSource hwndSource, int width, int height)
		{
			using (var footprint = new Footprint())
			{
				var size = new Native.SIZE(width, height);
				var rectangle = new Native.RECT(0, 0, size);

				var hrgn = Native.CreateRectangleRegion(rectangle.Left + 10, rectangle.Top + 10,
					rectangle.Width - 10, rectangle.Height - 10);

				Native.SetWindowRegion(hwndSource.Handle, hrgn, 1);

				footprint.SetResult(rectangle);
			}
		}

		void ScreenManagerWindow_OnDeactivated(object sender, EventArgs e)
		{
        }
    }
}
