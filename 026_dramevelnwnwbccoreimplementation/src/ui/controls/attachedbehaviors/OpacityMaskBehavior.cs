/*
 * Clips a Border's content to its rounded shape by giving it an opacity mask. The mask is painted
 * from a separate white border that mirrors the target's corner radius, border thickness and
 * rendered size through one-way bindings. Attaching installs the mask and detaching clears it.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.ui.controls.attachedbehaviors
{
    internal class OpacityMaskBehavior : AttachableForStyleBehavior<Border, OpacityMaskBehavior>
    {
        protected override void OnAttached()
        {
            base.OnAttached();

            // White is opaque in an opacity mask, so whatever this border covers stays visible and
            // the area outside its rounded corners becomes transparent.
            var border = new Border
            {
                SnapsToDevicePixels = true, 
                Background = Brushes.White
            };
            if (AssociatedObject != null)
            {
                border.SetBinding(Border.BorderThicknessProperty, new Binding
                {
                    Mode = BindingMode.OneWay, 
                    Path = new PropertyPath("BorderThickness"), 
                    Source = AssociatedObject
                });
                // The outline is also white, so the target's own border band is kept visible in
                // the mask rather than cut out.
                border.BorderBrush = Brushes.White;
            }
            border.SetBinding(Border.CornerRadiusProperty, new Binding
            {
                Mode = BindingMode.OneWay, 
                Path = new PropertyPath("CornerRadius"), 
                Source = AssociatedObject
            });
            // Binding to the actual rendered height and width keeps the mask the same size as the
            // target as layout changes.
            border.SetBinding(FrameworkElement.HeightProperty, new Binding
            {
                Mode = BindingMode.OneWay, 
                Path = new PropertyPath("ActualHeight"), 
                Source = AssociatedObject
            });
            border.SetBinding(FrameworkElement.WidthProperty, new Binding
            {
                Mode = BindingMode.OneWay, 
                Path = new PropertyPath("ActualWidth"), 
                Source = AssociatedObject
            });
            // The mask border is not in the visual tree, so AutoLayoutContent lets the brush
            // measure and arrange it itself.
            var mask = new VisualBrush(border)
            {
                AutoLayoutContent = true, Stretch = Stretch.UniformToFill
            };

            AssociatedObject.OpacityMask = mask;
        }

        /// <summary>
        ///     Tidy up.
        /// </summary>
        protected override void OnDetaching()
        {
            base.OnDetaching();

            // Removing the mask draws the content unclipped again once the behavior is detached.
            AssociatedObject.OpacityMask = null;
        }
    }
}
