/*
 * Provides a drop-down button for window chrome that answers hit tests for the window through
 * INonClientArea. By default the hit test returns the HitTestResult property, HT.CLIENT unless
 * changed, and a subclass can override HitTestCore to compute the result from the point instead.
 * CornerRadius, IsNCMouseOver and IsNCPressed are plain dependency properties that this class
 * stores but never sets itself.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

using dramevel.nw.nwbc.core.implementation.ui.windows;
using static dramevel.nw.nwbc.util.win32.Native;


namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Represents a <see cref="DropDownButton"/> that can be used in a WindowChrome (<see cref="MainWindow"/> and <see cref="MdiChildWindow"/>).
    /// </summary>
    public class WindowChromeDropDownButton : DropDownButton, INonClientArea
    {

        public CornerRadius CornerRadius
        {
            get { return (CornerRadius)GetValue(CornerRadiusProperty); }
            set { SetValue(CornerRadiusProperty, value); }
        }

        public static readonly DependencyProperty CornerRadiusProperty =
            DependencyProperty.Register("CornerRadius", typeof(CornerRadius), typeof(WindowChromeDropDownButton),
            new FrameworkPropertyMetadata(new CornerRadius(0.0d)));

        public HT HitTestResult
        {
            get { return (HT)GetValue(HitTestResultProperty); }
            set { SetValue(HitTestResultProperty, value); }
        }

        /// <summary>
        /// Because the value is a dependency property, markup or a style can set a different HT
        /// value per button without subclassing.
        /// </summary>
        public static readonly DependencyProperty HitTestResultProperty =
            DependencyProperty.Register("HitTestResult", typeof(HT), typeof(WindowChromeDropDownButton),
            new FrameworkPropertyMetadata(HT.CLIENT));

        public bool IsNCMouseOver
        {
            get { return (bool)GetValue(IsNCMouseOverProperty); }
            set { SetValue(IsNCMouseOverProperty, value); }
        }

        public static readonly DependencyProperty IsNCMouseOverProperty =
            DependencyProperty.Register("IsNCMouseOver", typeof(bool), typeof(WindowChromeDropDownButton),
            new FrameworkPropertyMetadata(false));

        public bool IsNCPressed
        {
            get { return (bool)GetValue(IsNCPressedProperty); }
            set { SetValue(IsNCPressedProperty, value); }
        }

        public static readonly DependencyProperty IsNCPressedProperty =
            DependencyProperty.Register("IsNCPressed", typeof(bool), typeof(WindowChromeDropDownButton),
            new FrameworkPropertyMetadata(false));

        /// <summary>
        /// Overriding the default style key makes WPF look up a style keyed by
        /// WindowChromeDropDownButton instead of using the DropDownButton style, so the button's
        /// look comes from that style.
        /// </summary>
        static WindowChromeDropDownButton()
        {
            FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(typeof(WindowChromeDropDownButton),
                new FrameworkPropertyMetadata(typeof(WindowChromeDropDownButton)));
        }

        #region -- INonClientArea --------------------------------------

        /// <summary>
        /// Being an explicit implementation, this is reachable only through an INonClientArea
        /// reference; it forwards to the virtual HitTestCore so subclasses can change the result
        /// without reimplementing the interface.
        /// </summary>
        HT INonClientArea.HitTest(Point point)
        {
            return HitTestCore(point);
        }

        #endregion

        #region -- Protected methods -----------------------------------

        /// <summary>
        /// The point is not used here, so every point inside the button gets the same HitTestResult
        /// value.
        /// </summary>
        protected virtual HT HitTestCore(Point point)
        {
            return this.HitTestResult;
        }

        #endregion

        private Border border;
    }
}
