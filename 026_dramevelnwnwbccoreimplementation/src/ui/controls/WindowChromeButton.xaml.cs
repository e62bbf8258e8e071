/*
 * Button that carries extra appearance settings as dependency properties: an icon geometry, icon
 * brushes for the standard, hover and pressed states, and a hover background. The class only
 * stores these values, so they can be set in XAML, styled and bound; nothing in this class reads
 * them itself.
 */
using System.Windows;
using System.Windows.Media;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    public class WindowChromeButton : Button
    {
        /// <summary>
        /// The default is null, so IconShapeGeometry returns null until a geometry is assigned.
        /// </summary>
        public static readonly DependencyProperty IconShapeGeometryProperty =
             DependencyProperty.Register("IconShapeGeometry",
                                            typeof(Geometry),
                                            typeof(WindowChromeButton),
                                            new UIPropertyMetadata(null));

        /// <summary>
        /// The registered name must match the CLR property name below so that XAML and bindings
        /// resolve to the same property; all brush defaults are Transparent.
        /// </summary>
        public static readonly DependencyProperty IconShapeBrushHoverProperty =
             DependencyProperty.Register("IconShapeBrushHover",
                                            typeof(Brush),
                                            typeof(WindowChromeButton),
                                            new UIPropertyMetadata(Brushes.Transparent));

        public static readonly DependencyProperty IconShapeBrushStandardProperty =
             DependencyProperty.Register("IconShapeBrushStandard",
                                            typeof(Brush),
                                            typeof(WindowChromeButton),
                                            new UIPropertyMetadata(Brushes.Transparent));

        public static readonly DependencyProperty IconShapeBrushDownProperty =
             DependencyProperty.Register("IconShapeBrushDown",
                                            typeof(Brush),
                                            typeof(WindowChromeButton),
                                            new UIPropertyMetadata(Brushes.Transparent));

        /// <summary>
        /// BackgroundHover is separate from the inherited Background, which keeps its own value.
        /// </summary>
        public static readonly DependencyProperty BackgroundHoverProperty =
             DependencyProperty.Register("BackgroundHover",
                                            typeof(Brush),
                                            typeof(WindowChromeButton),
                                            new UIPropertyMetadata(Brushes.Transparent));

        /// <summary>
        /// Each wrapper only forwards to GetValue and SetValue; logic placed here would be skipped
        /// when XAML or bindings set the property directly.
        /// </summary>
        public Geometry IconShapeGeometry
        {
            get { return (Geometry)GetValue(IconShapeGeometryProperty); }
            set { SetValue(IconShapeGeometryProperty, value); }
        }

        public Brush IconShapeBrushHover
        {
            get { return (Brush)GetValue(IconShapeBrushHoverProperty); }
            set { SetValue(IconShapeBrushHoverProperty, value); }
        }

        public Brush IconShapeBrushStandard
        {
            get { return (Brush)GetValue(IconShapeBrushStandardProperty); }
            set { SetValue(IconShapeBrushStandardProperty, value); }
        }

        /// <summary>
        /// Reading an unset brush returns the registered Transparent default, not null.
        /// </summary>
        public Brush IconShapeBrushDown
        {
            get { return (Brush)GetValue(IconShapeBrushDownProperty); }
            set { SetValue(IconShapeBrushDownProperty, value); }
        }

        public Brush BackgroundHover
        {
            get { return (Brush)GetValue(BackgroundHoverProperty); }
            set { SetValue(BackgroundHoverProperty, value); }
        }
    }
}
