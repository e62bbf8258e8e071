/*
 * A toolbar button built on RadioButton that toggles on click and mirrors its check state into
 * IsCheckedReal, a property meant for binding. Clicks change IsChecked, and its Checked and
 * Unchecked handlers copy the state into IsCheckedReal: a check is copied at once, an uncheck
 * through a delayed BeginRun task. A change to IsCheckedReal from a binding flows back through
 * IsCheckedRealChanged, which sets IsChecked while _isChanging is raised so the handlers do not
 * copy it again. A one-state subclass only ever checks on click, and the automation peer presents
 * both as a button.
 */
using System;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Media;
using System.Diagnostics.CodeAnalysis;

using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.translation.api;
using System.Windows.Data;
using System.Windows.Automation;
using System.Windows.Automation.Peers;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    public class ToolBarToggleRadioButton : RadioButton
    {
        /// <summary>
        /// Per instance. While this instance's IsCheckedRealChanged runs, its own Checked and
        /// Unchecked are ignored.
        /// </summary>
        private bool _isChanging = false;

        public ToolBarToggleRadioButton()
        {
            // These two handlers are the only path from IsChecked to IsCheckedReal, and they are
            // attached before any click can change IsChecked.
            this.Checked += new RoutedEventHandler(RadioButtonExtended_Checked);
            this.Unchecked += new RoutedEventHandler(RadioButtonExtended_Unchecked);

            // The Refilled subscription exists only between Loaded and Unloaded, so an unloaded
            // button is neither refreshed nor referenced by the event.
            Loaded += (a, b) =>
            {
                Translation.Refilled += UpdateToolTip;
            };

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
                // Only a bound tool tip is refreshed; UpdateTarget reads the source again so
                // translated text replaces the text read earlier.
                BindingExpression be = BindingOperations.GetBindingExpression(this, ToolTipProperty);
                if (be != null)
                {
                    be.UpdateTarget();
                }

                be = BindingOperations.GetBindingExpression(this, AutomationProperties.NameProperty);
                if (be != null)
                {
                    be.UpdateTarget();
                }
            }));
        }

        /// <summary>
        /// Unchecked fires both when a click unchecks this button and when its radio group unchecks
        /// it because another member was checked; in either case IsCheckedReal follows only later.
        /// </summary>
        void RadioButtonExtended_Unchecked(object sender, RoutedEventArgs e)
        {
            if (!_isChanging)
            {
                //attention check is necessary to prevent flickering
                UI.Thread.BeginRun(new Task((a, b) => IsCheckedReal = false), 10, "Delay unchecked");
            }
        }

        /// <summary>
        /// Setting IsCheckedReal to true runs IsCheckedRealChanged, which assigns the same true to
        /// IsChecked; since the value does not change, no second Checked event comes back here.
        /// </summary>
        void RadioButtonExtended_Checked(object sender, RoutedEventArgs e)
        {
            if (!_isChanging)
            {
                IsCheckedReal = true;
            }
        }

        #region Di*

        /// <summary>
        /// The bindable copy of the check state; it defaults to false, and because it binds two-way
        /// by default, user clicks are written out to its source.
        /// </summary>
        public bool? IsCheckedReal
        {
            get { return (bool?)GetValue(IsCheckedRealProperty); }
            set { SetValue(IsCheckedRealProperty, value); }
        }

        /// <summary>
        /// Runs after every change of IsCheckedReal, whether it comes from a binding or from the
        /// handlers above. Example: a source sets it to true on an unchecked button, so IsChecked
        /// becomes true and Checked fires synchronously, but the raised flag makes the handler skip
        /// it. Without the flag, an Unchecked raised here would queue another delayed write.
        /// </summary>
        public static void IsCheckedRealChanged(DependencyObject d,
            DependencyPropertyChangedEventArgs e)
        {
            ToolBarToggleRadioButton button = (ToolBarToggleRadioButton)d;
            button._isChanging = true;
            button.IsChecked = (bool)e.NewValue;
            button._isChanging = false;
        }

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
        /// Unlike the geometries, all four icon brushes default to Brushes.Black, so a template
        /// using them shows black until a style sets another brush.
        /// </summary>
        public Brush IconShapeBrush
        {
            get { return (Brush)GetValue(IconShapeBrushProperty); }
            set { SetValue(IconShapeBrushProperty, value); }
        }
        public Brush IconShapeBrushDisabled
        {
            get { return (Brush)GetValue(IconShapeBrushDisabledProperty); }
            set { SetValue(IconShapeBrushDisabledProperty, value); }
        }
        public Brush IconShapeBrushChecked
        {
            get { return (Brush)GetValue(IconShapeBrushCheckedProperty); }
            set { SetValue(IconShapeBrushCheckedProperty, value); }
        }
        public Brush IconShapeBrushCheckedDisabled
        {
            get { return (Brush)GetValue(IconShapeBrushCheckedDisabledProperty); }
            set { SetValue(IconShapeBrushCheckedDisabledProperty, value); }
        }
        public Geometry IconShapeGeometry
        {
            get { return (Geometry)GetValue(IconShapeGeometryProperty); }
            set { SetValue(IconShapeGeometryProperty, value); }
        }
        public Geometry IconShapeCheckedGeometry
        {
            get { return (Geometry)GetValue(IconShapeCheckedGeometryProperty); }
            set { SetValue(IconShapeCheckedGeometryProperty, value); }
        }
        #endregion

        #region Base Class Override

        /// <summary>
        /// The RadioButton base only checks on a click; this override flips true to false and false
        /// to true, and leaves a null IsChecked unchanged.
        /// </summary>
        protected override void OnToggle()
        {
            if (IsChecked == true)
            {
                IsChecked = false;
            }
            else if (IsChecked == false)
            {
                IsChecked = true;
            }
        }

        #endregion

        #region Dependency Properties

        /// <summary>
        /// BindsTwoWayByDefault makes a binding without an explicit mode write back to its source,
        /// and Journal keeps the value in the WPF navigation journal.
        /// </summary>
        public static readonly DependencyProperty IsCheckedRealProperty =
             DependencyProperty.Register("IsCheckedReal", typeof(bool?), typeof(ToolBarToggleRadioButton), new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault | FrameworkPropertyMetadataOptions.Journal, IsCheckedRealChanged));

        public static readonly DependencyProperty RelativeIconSourceProperty =
            DependencyProperty.Register("RelativeIconSource", typeof(String), typeof(ToolBarToggleRadioButton), new UIPropertyMetadata(string.Empty));

        public static readonly DependencyProperty RelativeIconSourceDisabledProperty =
            DependencyProperty.Register("RelativeIconSourceDisabled", typeof(String), typeof(ToolBarToggleRadioButton), new UIPropertyMetadata(string.Empty));

        public static readonly DependencyProperty RelativeCheckedIconSourceProperty =
            DependencyProperty.Register("RelativeCheckedIconSource", typeof(String), typeof(ToolBarToggleRadioButton), new UIPropertyMetadata(string.Empty));

        public static readonly DependencyProperty RelativeCheckedIconSourceDisabledProperty =
            DependencyProperty.Register("RelativeCheckedIconSourceDisabled", typeof(String), typeof(ToolBarToggleRadioButton), new UIPropertyMetadata(string.Empty));

        public static readonly DependencyProperty IconShapeBrushProperty =
            DependencyProperty.Register("IconShapeBrush", typeof(Brush), typeof(ToolBarToggleRadioButton), new UIPropertyMetadata(System.Windows.Media.Brushes.Black));

        public static readonly DependencyProperty IconShapeBrushDisabledProperty =
            DependencyProperty.Register("IconShapeBrushDisabled", typeof(Brush), typeof(ToolBarToggleRadioButton), new UIPropertyMetadata(System.Windows.Media.Brushes.Black));

        public static readonly DependencyProperty IconShapeBrushCheckedProperty =
            DependencyProperty.Register("IconShapeBrushChecked", typeof(Brush), typeof(ToolBarToggleRadioButton), new UIPropertyMetadata(System.Windows.Media.Brushes.Black));

        public static readonly DependencyProperty IconShapeBrushCheckedDisabledProperty =
            DependencyProperty.Register("IconShapeBrushCheckedDisabled", typeof(Brush), typeof(ToolBarToggleRadioButton), new UIPropertyMetadata(System.Windows.Media.Brushes.Black));

        public static readonly DependencyProperty IconShapeGeometryProperty =
            DependencyProperty.Register("IconShapeGeometry", typeof(Geometry), typeof(ToolBarToggleRadioButton), new UIPropertyMetadata(null));

        public static readonly DependencyProperty IconShapeCheckedGeometryProperty =
            DependencyProperty.Register("IconShapeCheckedGeometry", typeof(Geometry), typeof(ToolBarToggleRadioButton), new UIPropertyMetadata(null));

        #endregion

        #region 3270

        /// <summary>
        /// A plain flag that defaults to false; nothing in this class reads it.
        /// </summary>
        public readonly static DependencyProperty IsCombinedHeaderOnProperty =
            DependencyProperty.Register("IsCombinedHeaderOn", typeof(bool), typeof(ToolBarToggleRadioButton), new UIPropertyMetadata(false));

        public bool IsCombinedHeaderOn
        {
            get { return (bool)GetValue(IsCombinedHeaderOnProperty); }
            set { SetValue(IsCombinedHeaderOnProperty, value); }
        }

        #endregion

        #region Control Automation

        /// <summary>
        /// Returns the peer declared at the end of this file in place of the RadioButton's own
        /// peer.
        /// </summary>
        protected override AutomationPeer OnCreateAutomationPeer()
        {
            return new ToolBarToggleRadioButtonAutomationPeer(this);
        }

        #endregion

    }

    /// <summary>
    /// Overrides the radio button toggle action so the button can only have two states, checked and unchecked
    /// </summary>
    public class ToolBarToggleRadioButtonOneState : ToolBarToggleRadioButton
    {

        #region Base Class Override

        /// <summary>
        /// Clicks only ever check: an unchecked button becomes checked, while a checked or null one
        /// keeps its state, so this variant is unchecked only by its radio group or through
        /// IsCheckedReal.
        /// </summary>
        protected override void OnToggle()
        {
            if (this.IsChecked == false)
            {
                this.IsChecked = true;
            }
        }

        #endregion
    }

    #region Sub Class: ToolBarToggleRadioButtonAutomationPeer

    public class ToolBarToggleRadioButtonAutomationPeer : ToggleButtonAutomationPeer
    {
        public ToolBarToggleRadioButtonAutomationPeer(ToolBarToggleRadioButton owner)
            : base(owner)
        {
        }


        /// <summary>
        /// Together with the next override, this gives UI Automation clients the class name
        /// "Button" and the Button control type for this control.
        /// </summary>
        protected override string GetClassNameCore()
        {
            return "Button";
        }

        protected override AutomationControlType GetAutomationControlTypeCore()
        {
            return AutomationControlType.Button;
        }

    }

    #endregion
}
