/*
 * Exposes icon source and size settings as dependency properties for its markup, and keeps the
 * Background binding of the _tabIconShaped element in step with the current theme. The control
 * subscribes to ThemeManager.CurrentInstance.ThemeChanged while loaded and unsubscribes when
 * unloaded, with _themeChangedEventRegistered guarding both steps so that repeated Loaded or
 * Unloaded events neither add a second handler nor remove one that was never added. On each theme
 * change only that one Background binding is pushed again from its source; no other binding is
 * touched.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
   /// <summary>
    /// Interaction logic for ThemedIcon.xaml
    /// </summary>
    public partial class ThemedIcon : UserControl
    {
        /// <summary>
        /// BitmapIconBase64 Dependency Property
        /// </summary>
        public static readonly DependencyProperty IconBase64Property =
            DependencyProperty.Register("IconBase64", typeof(string), typeof(ThemedIcon),
                new UIPropertyMetadata(""));

        /// <summary>
        /// BitmapIconSrc Dependency Property
        /// </summary>
        public static readonly DependencyProperty IconPathProperty =
            DependencyProperty.Register("IconPath", typeof(string), typeof(ThemedIcon),
                new UIPropertyMetadata(""));

        /// <summary>
        /// GlyphFontSize Dependency Property
        /// </summary>
        public static readonly DependencyProperty FontSizeProperty =
            DependencyProperty.Register("FontSize", typeof(double), typeof(ThemedIcon),
                new UIPropertyMetadata((Double)16));

        /// <summary>
        /// IconWidth Dependency Property
        /// </summary>
        public static readonly DependencyProperty IconWidthProperty =
            DependencyProperty.Register("IconWidth", typeof(double), typeof(ThemedIcon),
                new UIPropertyMetadata((Double)16));

        /// <summary>
        /// IconHeight Dependency Property
        /// </summary>
        public static readonly DependencyProperty IconHeightProperty =
            DependencyProperty.Register("IconHeight", typeof(double), typeof(ThemedIcon),
                new UIPropertyMetadata((Double)16));

        /// <summary>
        /// True only while ThemeChanged is attached to the theme manager, and changed only by the
        /// Loaded and Unloaded handlers; WPF can raise Loaded more than once for the same element,
        /// for example when it is removed from the tree and added back, and this flag keeps the
        /// subscription count at one.
        /// </summary>
        private bool _themeChangedEventRegistered;

        public ThemedIcon()
        {
            InitializeComponent();
            // Subscribing on Loaded and unsubscribing on Unloaded, rather than once in the
            // constructor, lets ThemeManager.CurrentInstance drop its reference when the control
            // leaves the visual tree; while the handler stays attached, the theme manager's event
            // keeps this control reachable.
            Loaded += ThemedIcon_Loaded;
            Unloaded += ThemedIcon_Unloaded;
        }

        void ThemedIcon_Unloaded(object sender, RoutedEventArgs e)
        {
            if (_themeChangedEventRegistered)
            {
                ThemeManager.CurrentInstance.ThemeChanged -= ThemeChanged;
                _themeChangedEventRegistered = false;
            }
        }

        void ThemedIcon_Loaded(object sender, RoutedEventArgs e)
        {
            if (!_themeChangedEventRegistered)
            {
                ThemeManager.CurrentInstance.ThemeChanged += ThemeChanged;
                _themeChangedEventRegistered = true;
            }
        }

        /// <summary>
        /// Called when theme is changed
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ThemeChanged(object sender, EventArgs e)
        {
            // GetBindingExpression returns null when Background on _tabIconShaped is not data
            // bound, so the refresh is skipped then; UpdateTarget re-reads the binding source, so
            // a theme-dependent value is evaluated again even though the source raised no change
            // notification.
            var iconBackgroundbindingExpression = System.Windows.Data.BindingOperations.GetBindingExpression(_tabIconShaped, Panel.BackgroundProperty);
            if(iconBackgroundbindingExpression != null)
            {
                iconBackgroundbindingExpression.UpdateTarget();
            }
        }

        /// <summary>
        /// IconBase64 Property
        /// </summary>
        public string IconBase64
        {
            get
            {
                // Returns the empty string, not null, when the property was never set, because
                // that is its registered default.
                return (string)GetValue(IconBase64Property);
            }
            set
            {
                SetValue(IconBase64Property, value);
            }
        }

        /// <summary>
        /// IconPath Property
        /// </summary>
        public string IconPath
        {
            get
            {
                return (string)GetValue(IconPathProperty);
            }
            set
            {
                SetValue(IconPathProperty, value);
            }
        }

        /// <summary>
        /// FontSize Property
        /// </summary>
        public Double FontSize
        {
            // Reads the FontSize property registered by this class, which is a separate dependency
            // property from the FontSize that Control defines, so it does not inherit the
            // surrounding font size and defaults to 16.
            get
            {
                return (Double)GetValue(FontSizeProperty);
            }
            set
            {
                SetValue(FontSizeProperty, value);
            }
        }

        /// <summary>
        /// IconWidth Property
        /// </summary>
        public Double IconWidth
        {
            // Width and height each default to 16 and are independent of FontSize, so changing one
            // does not rescale the others.
            get
            {
                return (Double)GetValue(IconWidthProperty);
            }
            set
            {
                SetValue(IconWidthProperty, value);
            }
        }

        /// <summary>
        /// IconHeight Property
        /// </summary>
        public Double IconHeight
        {
            get
            {
                return (Double)GetValue(IconHeightProperty);
            }
            set
            {
                SetValue(IconHeightProperty, value);
            }
        }
    }
}
