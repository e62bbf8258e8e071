/*
 * A toolbar toggle button with the same translation refresh as the push button in this folder,
 * plus icon paths and an outline geometry for the checked state. Its styling values sit in
 * dependency properties that a style or template reads; the class's own code only reaches them
 * through the getters and setters. UpdateToolTip is subscribed to Translation.Refilled on Loaded
 * and unsubscribed on Unloaded, so a refresh reaches only buttons that are currently loaded.
 * Checking and unchecking are left to the ToggleButton base class.
 */
using System;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Media;
using System.Diagnostics.CodeAnalysis;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Automation;

using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.translation.api;
using System.Windows.Automation.Peers;
using dramevel.nw.nwbc.core.implementation.FocusHandling;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    public class ToolBarToggleButton : ToggleButton
    {
        public ToolBarToggleButton()
        {
            // Each Loaded adds one Refilled handler and each Unloaded removes one, which keeps the
            // count balanced as long as the two events alternate.
            Loaded += (a, b) =>
            {
                Translation.Refilled += UpdateToolTip;
            };

            // Removing the handler stops the event from reaching, and from keeping a reference to,
            // a toggle button that has left the tree.
            Unloaded += (a, b) =>
            {
                Translation.Refilled -= UpdateToolTip;
            };
        }

        /// <summary>
        /// Refilled calls this with no arguments; both binding refreshes are wrapped in one Task
        /// and given to UI.Thread.RunOrBeginRun as a single unit.
        /// </summary>
        private void UpdateToolTip()
        {
            // This must be done for both the tool tip and for the accessibility text or the old text will be used.

            UI.Thread.RunOrBeginRun(new Task((a, b) =>
            {
                // A null expression means ToolTip is not data-bound, so there is nothing to
                // re-read and the tool tip stays as it is; otherwise UpdateTarget pulls the
                // current source value into it.
                BindingExpression be = BindingOperations.GetBindingExpression(this, ToolTipProperty);
                if (be != null)
                {
                    be.UpdateTarget();
                }

                // The automation name is an attached property with a separate binding, so it needs
                // its own lookup and its own UpdateTarget call.
                be = BindingOperations.GetBindingExpression(this, AutomationProperties.NameProperty);
                if (be != null)
                {
                    be.UpdateTarget();
                }
            }));
        }

        #region Di*
        /// <summary>
        /// The four icon paths cover unchecked and checked, each in an enabled and a disabled form;
        /// which one is shown is decided outside this class.
        /// </summary>
        public String RelativeIconSource
        {
            get { return (String)GetValue(RelativeIconSourceProperty); }
            set { SetValue(RelativeIconSourceProperty, value); }
        }
        public String RelativeIconSourceDisabled
        {
            get { return (String)GetValue(RelativeIconSourceDisabledProperty); }
            set { SetValue(RelativeIconSourceDisabledProperty, value); }
        }
        public String RelativeCheckedIconSource
        {
            get { return (String)GetValue(RelativeCheckedIconSourceProperty); }
            set { SetValue(RelativeCheckedIconSourceProperty, value); }
        }
        public String RelativeCheckedIconSourceDisabled
        {
            get { return (String)GetValue(RelativeCheckedIconSourceDisabledProperty); }
            set { SetValue(RelativeCheckedIconSourceDisabledProperty, value); }
        }
        /// <summary>
        /// ShapeGeometryChecked is a second outline kept beside ShapeGeometry for the checked
        /// state; both default to null.
        /// </summary>
        public Geometry ShapeGeometry
        {
            get { return (Geometry)GetValue(ShapeGeometryProperty); }
            set { SetValue(ShapeGeometryProperty, value); }
        }
        public Geometry ShapeGeometryChecked
        {
            get { return (Geometry)GetValue(ShapeGeometryCheckedProperty); }
            set { SetValue(ShapeGeometryCheckedProperty, value); }
        }
        
        /// <summary>
        /// There is one fill brush for each look (normal, hover, down and disabled), plus two for
        /// the hover background and its border; all of them default to null.
        /// </summary>
        public Brush ShapeFillBrush
        {
            get { return (Brush)GetValue(ShapeFillBrushProperty); }
            set { SetValue(ShapeFillBrushProperty, value); }           
        }
        public Brush ShapeFillBrushHover
        {
            get { return (Brush)GetValue(ShapeFillBrushHoverProperty); }
            set { SetValue(ShapeFillBrushHoverProperty, value); }
        }
        public Brush ShapeFillBrushDown
        {
            get { return (Brush)GetValue(ShapeFillBrushDownProperty); }
            set { SetValue(ShapeFillBrushDownProperty, value); }
        }
        public Brush ShapeFillBrushDisabled
        {
            get { return (Brush)GetValue(ShapeFillBrushDisabledProperty); }
            set { SetValue(ShapeFillBrushDisabledProperty, value); }
        }
        public Brush ButtonHoverBackgroundFill
        {
            get { return (Brush)GetValue(ButtonHoverBackgroundFillProperty); }
            set { SetValue(ButtonHoverBackgroundFillProperty, value); }
        }

        public Brush ButtonHoverBackgroundBorderColor
        {
            get { return (Brush)GetValue(ButtonHoverBackgroundBorderColorProperty); }
            set { SetValue(ButtonHoverBackgroundBorderColorProperty, value); }
        }
        #endregion

        #region Dependency Properties
        /// <summary>
        /// Each registration uses UIPropertyMetadata with only a default value, so no change
        /// callback runs in this class: the string paths start empty, and the geometries and
        /// brushes start null.
        /// </summary>
        public static readonly DependencyProperty RelativeIconSourceProperty =
            DependencyProperty.Register("RelativeIconSource", typeof(String), typeof(ToolBarToggleButton), new UIPropertyMetadata(string.Empty));

        public static readonly DependencyProperty RelativeIconSourceDisabledProperty =
            DependencyProperty.Register("RelativeIconSourceDisabled", typeof(String), typeof(ToolBarToggleButton), new UIPropertyMetadata(string.Empty));

        public static readonly DependencyProperty RelativeCheckedIconSourceProperty =
            DependencyProperty.Register("RelativeCheckedIconSource", typeof(String), typeof(ToolBarToggleButton), new UIPropertyMetadata(string.Empty));

        public static readonly DependencyProperty RelativeCheckedIconSourceDisabledProperty =
            DependencyProperty.Register("RelativeCheckedIconSourceDisabled", typeof(String), typeof(ToolBarToggleButton), new UIPropertyMetadata(string.Empty));

        public static readonly DependencyProperty ShapeGeometryProperty =
            DependencyProperty.Register("ShapeGeometry", typeof(Geometry), typeof(ToolBarToggleButton), new UIPropertyMetadata(null));

        public static readonly DependencyProperty ShapeGeometryCheckedProperty =
            DependencyProperty.Register("ShapeGeometryChecked", typeof(Geometry), typeof(ToolBarToggleButton), new UIPropertyMetadata(null));           
        
        public static readonly DependencyProperty ShapeFillBrushProperty =
            DependencyProperty.Register("ShapeFillBrush", typeof(Brush), typeof(ToolBarToggleButton), new UIPropertyMetadata(null));

        public static readonly DependencyProperty ShapeFillBrushHoverProperty =
            DependencyProperty.Register("ShapeFillBrushHover", typeof(Brush), typeof(ToolBarToggleButton), new UIPropertyMetadata(null));

        public static readonly DependencyProperty ShapeFillBrushDownProperty =
            DependencyProperty.Register("ShapeFillBrushDown", typeof(Brush), typeof(ToolBarToggleButton), new UIPropertyMetadata(null));

        public static readonly DependencyProperty ShapeFillBrushDisabledProperty =
            DependencyProperty.Register("ShapeFillBrushDisabled", typeof(Brush), typeof(ToolBarToggleButton), new UIPropertyMetadata(null));

        public static readonly DependencyProperty ButtonHoverBackgroundFillProperty =
            DependencyProperty.Register("ButtonHoverBackgroundFill", typeof(Brush), typeof(ToolBarToggleButton), new UIPropertyMetadata(null));

        public static readonly DependencyProperty ButtonHoverBackgroundBorderColorProperty =
            DependencyProperty.Register("ButtonHoverBackgroundBorderColor", typeof(Brush), typeof(ToolBarToggleButton), new UIPropertyMetadata(null));
        #endregion

    }
}
