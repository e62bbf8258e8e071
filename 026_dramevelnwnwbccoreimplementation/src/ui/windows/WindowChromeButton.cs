using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace dramevel.nw.nwbc.core.implementation.ui.windows
{        
    /// <summary>
    /// WindowChromeButton extends the Button base control with an icon shape and
    /// brushes for the standard, hover and pressed states of that icon.
    /// </summary>
    public class WindowChromeButton : Button
    {
        #region Properties

        /// <summary>
        /// Allows setting the icon on the WindowChromeButton control. The different Icon brushes
        /// for each state are combined with this shape to generate the complete image.
        /// </summary>
        public Geometry IconShapeGeometry
        {
            get { return (Geometry)GetValue(IconShapeGeometryProperty); }
            set { SetValue(IconShapeGeometryProperty, value); }
        }

        /// <summary>
        /// IconShapeBrushHover and IconShapeBrushStandard allow setting different
        /// fills for hover and non-hover cases. Hover is typically a brighter background
        /// to support the hover state, and non-hover is typically a darker background that
        /// has a stronger tone-on-tone contrast for the decorative icon in the middle. The approach
        /// of having icons be darker or lighter depending on context is consistent
        /// with the approach in Windows 7.
        /// </summary>
        public Brush IconShapeBrushHover
        {
            get { return (Brush)GetValue(IconShapeBrushHoverProperty); }
            set { SetValue(IconShapeBrushHoverProperty, value); }
        }

        
        /// <summary>
        /// IconShapeBrushHover and IconShapeBrushStandard allow setting different
        /// fills for hover and non-hover cases. Hover is typically a brighter background
        /// to support the hover state, and non-hover is typically a darker background that
        /// has a stronger tone-on-tone contrast for the decorative icon in the middle. The approach
        /// of having icons be darker or lighter depending on context is consistent
        /// with the approach in Windows 7.
        /// </summary>
        public Brush IconShapeBrushStandard
        {
            get { return (Brush)GetValue(IconShapeBrushStandardProperty); }
            set { SetValue(IconShapeBrushStandardProperty, value); }
        }


        /// <summary>
        ///  IconShapeBrushDown support fills the background when the mouse button is pressed on the
        /// icon. This provides immediate visual feedback to the user.
        /// </summary>
        public Brush IconShapeBrushDown
        {
            get { return (Brush)GetValue(IconShapeBrushDownProperty); }
            set { SetValue(IconShapeBrushDownProperty, value); }
        }

        #endregion Properties
        #region Fields
        
        /// <summary>
        /// This has no default value, so no icon is drawn until a geometry is assigned.
        /// </summary>
        public static readonly DependencyProperty IconShapeGeometryProperty =
           DependencyProperty.Register(
               "IconShapeGeometry",
               typeof(Geometry),
               typeof(WindowChromeButton),
               new UIPropertyMetadata(null));

        /// <summary>
        /// Defaults to Transparent, so an unset hover brush hides the icon fill instead of falling
        /// back to another brush.
        /// </summary>
        public static readonly DependencyProperty IconShapeBrushHoverProperty =
           DependencyProperty.Register(
               "IconShapeBrushHover",
               typeof(Brush),
               typeof(WindowChromeButton),
               new UIPropertyMetadata(Brushes.Transparent));

        /// <summary>
        /// Also defaults to Transparent: the icon stays invisible in its normal state until this
        /// brush is set.
        /// </summary>
        public static readonly DependencyProperty IconShapeBrushStandardProperty =
           DependencyProperty.Register(
               "IconShapeBrushStandard",
               typeof(Brush),
               typeof(WindowChromeButton),
               new UIPropertyMetadata(Brushes.Transparent));


        /// <summary>
        /// Defaults to Transparent, so without this brush a pressed button gives no fill feedback.
        /// </summary>
        public static readonly DependencyProperty IconShapeBrushDownProperty =
           DependencyProperty.Register(
               "IconShapeBrushDown",
               typeof(Brush),
               typeof(WindowChromeButton),
               new UIPropertyMetadata(Brushes.Transparent));
        #endregion Fields
    }  
}
