using System.Windows.Controls;
using System.Windows;
using System.Windows.Automation.Peers;
using static dramevel.nw.nwbc.util.win32.Native;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.ui.controls.attachedbehaviors
{
    /// <summary>
    /// Adds IsLite Behavior to the Button from the Framework
    /// </summary>
    public static class ButtonBehavior
    {
        /// <summary>
        /// Indicates if the Button is Lite or not
        /// </summary>
        public static readonly DependencyProperty IsLiteProperty =
            DependencyProperty.RegisterAttached("IsLite", typeof(bool), typeof(ButtonBehavior),
                new UIPropertyMetadata(false, OnIsLiteChanged));
        /// <summary>
        /// The accessors are typed to Button, so in XAML the attached property can only be set on
        /// buttons. A style can read it in a trigger.
        /// </summary>
        public static bool GetIsLite(Button button)
        {
            return (bool)button.GetValue(IsLiteProperty);
        }

        public static void SetIsLite(Button button, bool value)
        {
            button.SetValue(IsLiteProperty, value);
        }
        private static void OnIsLiteChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {

        }
    }
}
