/*
 * A toolbar push button that keeps its icon paths, outline geometry and brushes in dependency
 * properties for a style or template to read. It also pulls its bound tool tip and automation name
 * again whenever Translation.Refilled fires. The constructor ties that subscription to the
 * control's lifetime: the handler is added on Loaded and removed on Unloaded, so only loaded
 * buttons react. UpdateToolTip does not touch the bindings directly but passes the refresh to
 * UI.Thread.RunOrBeginRun.
 */
using System;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Media;
using System.Diagnostics.CodeAnalysis;
using System.Windows.Data;
using System.Windows.Automation;
using System.Windows.Controls.Primitives;
using System.Windows.Automation.Peers;

using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.core.implementation.FocusHandling;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    public class ToolBarButton : Button
    {
        public ToolBarButton()
        {
            // The subscription is made on Loaded rather than in the constructor body, so a button
            // that is never loaded never holds one; each Loaded adds a handler and the matching
            // Unloaded removes it.
            Loaded += (a, b) =>
            {
                Translation.Refilled += UpdateToolTip;
            };

            // Without this removal the Refilled event would keep the unloaded button referenced
            // through UpdateToolTip and keep refreshing it.
            Unloaded += (a, b) =>
            {
                Translation.Refilled -= UpdateToolTip;
            };
        }
        private void UpdateToolTip()
        {
            // This must be done for both the tool tip and for the accessibility text or the old text will be used.

            UI.Thread.RunOrBeginRun(new Task((a, b) =>
            {
                // GetBindingExpression returns null when ToolTip is set directly or not at all, so
                // only a bound tool tip is refreshed; UpdateTarget reads the source again, so text
                // that the source now returns in the new language is shown.
                BindingExpression be = BindingOperations.GetBindingExpression(this, ToolTipProperty);
                if (be != null)
                {
                    be.UpdateTarget();
                }

                // AutomationProperties.Name is an attached property with its own binding on this
                // button, so it needs its own lookup; null means the name is not bound and is left
                // alone.
                be = BindingOperations.GetBindingExpression(this, AutomationProperties.NameProperty);
                if (be != null)
                {
                    be.UpdateTarget();
                }
            }));
        }

        #region Di*
        /// <summary>
        /// These wrappers only read and write the registered properties, so values can come from
        /// styles, triggers or bindings; no other code in this class uses them.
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

        public Geometry ShapeGeometry
        {
            get { return (Geometry)GetValue(ShapeGeometryProperty); }
            set { SetValue(ShapeGeometryProperty, value); }
        }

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
        /// Both icon path properties default to an empty string, while every geometry and brush
        /// property below defaults to null, so a template must cope with the unset case.
        /// </summary>
        public static readonly DependencyProperty RelativeIconSourceProperty =
            DependencyProperty.Register("RelativeIconSource", typeof(String), typeof(ToolBarButton), new UIPropertyMetadata(string.Empty));

        public static readonly DependencyProperty RelativeIconSourceDisabledProperty =
            DependencyProperty.Register("RelativeIconSourceDisabled", typeof(String), typeof(ToolBarButton), new UIPropertyMetadata(string.Empty));

        public static readonly DependencyProperty ShapeGeometryProperty =
            DependencyProperty.Register("ShapeGeometry", typeof(Geometry), typeof(ToolBarButton), new UIPropertyMetadata(null));

        public static readonly DependencyProperty ShapeFillBrushProperty =
            DependencyProperty.Register("ShapeFillBrush", typeof(Brush), typeof(ToolBarButton), new UIPropertyMetadata(null));

        public static readonly DependencyProperty ShapeFillBrushHoverProperty =
            DependencyProperty.Register("ShapeFillBrushHover", typeof(Brush), typeof(ToolBarButton), new UIPropertyMetadata(null));

        public static readonly DependencyProperty ShapeFillBrushDownProperty =
            DependencyProperty.Register("ShapeFillBrushDown", typeof(Brush), typeof(ToolBarButton), new UIPropertyMetadata(null));

        public static readonly DependencyProperty ShapeFillBrushDisabledProperty =
            DependencyProperty.Register("ShapeFillBrushDisabled", typeof(Brush), typeof(ToolBarButton), new UIPropertyMetadata(null));

        public static readonly DependencyProperty ButtonHoverBackgroundFillProperty =
            DependencyProperty.Register("ButtonHoverBackgroundFill", typeof(Brush), typeof(ToolBarButton), new UIPropertyMetadata(null));

        public static readonly DependencyProperty ButtonHoverBackgroundBorderColorProperty =
            DependencyProperty.Register("ButtonHoverBackgroundBorderColor", typeof(Brush), typeof(ToolBarButton), new UIPropertyMetadata(null));
        #endregion

    }
}
