using System.Windows;
using System.Windows.Automation;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// This class never reads its shape and brush properties. They hold values only for styles and
    /// bindings, with a null default and no change callbacks.
    /// </summary>
    internal class ShapeIconButton : Button
    {
        public static readonly DependencyProperty ShapeGeometryProperty =
           DependencyProperty.Register("ShapeGeometry",
                                       typeof(Geometry),
                                       typeof(ShapeIconButton),
                                       new UIPropertyMetadata(null));

        public static readonly DependencyProperty ShapeFillBrushProperty =
           DependencyProperty.Register("ShapeFillBrush",
                                       typeof(Brush),
                                       typeof(ShapeIconButton),
                                       new UIPropertyMetadata(null));

        /// <summary>
        /// The hover, pressed and disabled brushes are separate values. Nothing here copies them
        /// into ShapeFillBrush; that happens only where a style reads them.
        /// </summary>
        public static readonly DependencyProperty ShapeFillBrushHoverProperty =
           DependencyProperty.Register("ShapeFillBrushHover",
                                       typeof(Brush),
                                       typeof(ShapeIconButton),
                                       new UIPropertyMetadata(null));

        public static readonly DependencyProperty ShapeFillBrushDownProperty =
           DependencyProperty.Register("ShapeFillBrushDown",
                                       typeof(Brush),
                                       typeof(ShapeIconButton),
                                       new UIPropertyMetadata(null));

        public static readonly DependencyProperty ShapeFillBrushDisabledProperty =
           DependencyProperty.Register("ShapeFillBrushDisabled",
                                       typeof(Brush),
                                       typeof(ShapeIconButton),
                                       new UIPropertyMetadata(null));

        /// <summary>
        /// These are also plain stored values with a null default.
        /// </summary>
        public static readonly DependencyProperty ButtonHoverBackgroundFillProperty =
            DependencyProperty.Register("ButtonHoverBackgroundFill",
                                        typeof(Brush),
                                        typeof(ShapeIconButton),
                                        new UIPropertyMetadata(null));

        public static readonly DependencyProperty ButtonHoverBackgroundBorderColorProperty =
            DependencyProperty.Register("ButtonHoverBackgroundBorderColor",
                                        typeof(Brush),
                                        typeof(ShapeIconButton),
                                        new UIPropertyMetadata(null));

        public ShapeIconButton()
        {
            // Subscribes only while the button is loaded. After Unloaded, Translation.Refilled no
            // longer holds a reference to this button and no longer refreshes it.
            Loaded += (sender, args) =>
            {
                Translation.Refilled += UpdateToolTip;
            };
            // Detach handler when unloaded to preventing leaks.
            Unloaded += (sender, args) =>
            {
                Translation.Refilled -= UpdateToolTip;
            };
        }

        void UpdateToolTip()
        {
            // WPF bindings may be updated only on the element's dispatcher thread, so the refresh
            // goes through UI.Thread.RunOrBeginRun rather than running on the thread that raised
            // Refilled.
            UI.Thread.RunOrBeginRun(new Task((state, args) =>
           {
             // Update dynamic tooltips which refer to translated labels.
             BindingExpression bindingExpression = BindingOperations.GetBindingExpression(this, ToolTipProperty);
             // Only bound values are refreshed. A tooltip or name set as a plain value is left as
             // it is, and null means there is no binding.
             if (bindingExpression != null)
             {
                 // UpdateTarget re-reads the source, so a label that changed with the language
                 // shows up without a property-changed notification.
                 bindingExpression.UpdateTarget();
             }
             // Update accessibility labels which refer to translated labels also.
             bindingExpression = BindingOperations.GetBindingExpression(this, AutomationProperties.NameProperty);
             if (bindingExpression != null)
             {
                 bindingExpression.UpdateTarget();
             }
           }));
        }

        /// <summary>
        /// Gets or sets the shape geometry
        /// </summary>
        public Geometry ShapeGeometry
        {
            get { return (Geometry)GetValue(ShapeGeometryProperty); }
            set { SetValue(ShapeGeometryProperty, value); }
        }

        /// <summary>
        /// Gets or sets the shape brush which the shape will be rendered with
        /// </summary>
        public Brush ShapeFillBrush
        {
            get { return (Brush)GetValue(ShapeFillBrushProperty); }
            set { SetValue(ShapeFillBrushProperty, value); }
        }

        /// <summary>
        /// Gets or sets the shape hover brush which will set the ShapeFillBrush value when the IsMouseOver state is true
        /// </summary>
        public Brush ShapeFillBrushHover
        {
            get { return (Brush)GetValue(ShapeFillBrushHoverProperty); }
            set { SetValue(ShapeFillBrushHoverProperty, value); }
        }

        /// <summary>
        /// Gets or sets the button pressed down brush which will set the ShapeFillBrush value when the IsPressed state is true
        /// </summary>
        public Brush ShapeFillBrushDown
        {
            get { return (Brush)GetValue(ShapeFillBrushDownProperty); }
            set { SetValue(ShapeFillBrushDownProperty, value); }
        }

        /// <summary>
        /// Gets or sets the button disabled brush which will set the ShapeFillBrush value when the IsEnabled state is false
        /// </summary>
        public Brush ShapeFillBrushDisabled
        {
            get { return (Brush)GetValue(ShapeFillBrushDisabledProperty); }
            set { SetValue(ShapeFillBrushDisabledProperty, value); }
        }

        /// <summary>
        /// Gets or sets the button background brush which will be set when the IsMouseOver state is true
        /// </summary>
        public Brush ButtonHoverBackgroundFill
        {
            get { return (Brush)GetValue(ButtonHoverBackgroundFillProperty); }
            set { SetValue(ButtonHoverBackgroundFillProperty, value); }
        }

        /// <summary>
        /// Gets or sets the button hover background brush which will be set when the IsMouseOver state is true
        /// </summary>
        public Brush ButtonHoverBackgroundBorderColor
        {
            get { return (Brush)GetValue(ButtonHoverBackgroundBorderColorProperty); }
            set { SetValue(ButtonHoverBackgroundBorderColorProperty, value); }
        }
    }
}
