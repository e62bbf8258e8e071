/*
 * Declares five attached bool properties for UI elements, all defaulting to false and each with
 * static Get and Set accessors. Three are plain flags: their change callbacks do nothing, and
 * their value serves only as stored state, for example IsWhileContextMenuHighlighted set by
 * TreeViewItemBehavior. HasWarning and HasError instead pass any new value from an
 * AdornedElementPlaceholder on to the element it adorns.
 */
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls.attachedbehaviors
{
    public static class UIElementBehavior
    {
        /// <summary>
        /// The registered callback is empty, so setting this flag changes nothing beyond the stored
        /// value.
        /// </summary>
        public static readonly DependencyProperty IsHighlightedProperty =
          DependencyProperty.RegisterAttached("IsHighlighted", typeof(bool), typeof(UIElementBehavior),
              new UIPropertyMetadata(false, OnIsHighlightedChanged));

        public static bool GetIsHighlighted(UIElement uiElement)
        {
            return (bool)uiElement.GetValue(IsHighlightedProperty);
        }

        public static void SetIsHighlighted(UIElement uiElement, bool value)
        {
            uiElement.SetValue(IsHighlightedProperty, value);
        }
        [SuppressMessage("ReSharper", "UnusedParameter.Local")]
        private static void OnIsHighlightedChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
        }

        /// <summary>
        /// Set to true by TreeViewItemBehavior while an item's own context menu is open, and back
        /// to false when it closes or another item's menu opens.
        /// </summary>
        public static readonly DependencyProperty IsWhileContextMenuHighlightedProperty =
                    DependencyProperty.RegisterAttached("IsWhileContextMenuHighlighted", typeof(bool), typeof(UIElementBehavior),
                        new UIPropertyMetadata(false, OnIsWhileContextMenuHighlightedChanged));

        public static bool GetIsWhileContextMenuHighlighted(UIElement uiElement)
        {
            return (bool)uiElement.GetValue(IsWhileContextMenuHighlightedProperty);
        }

        public static void SetIsWhileContextMenuHighlighted(UIElement uiElement, bool value)
        {
            uiElement.SetValue(IsWhileContextMenuHighlightedProperty, value);
        }
        [SuppressMessage("ReSharper", "UnusedParameter.Local")]
        private static void OnIsWhileContextMenuHighlightedChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
        }

        /// <summary>
        /// Like the two flags above, a change runs only an empty callback.
        /// </summary>
        public static readonly DependencyProperty IsUnderlinedOnHoverProperty =
                            DependencyProperty.RegisterAttached("IsUnderlinedOnHover", typeof(bool), typeof(UIElementBehavior),
                                new UIPropertyMetadata(false, OnIsUnderlinedOnHoverChanged));

        public static bool GetIsUnderlinedOnHover(UIElement uiElement)
        {
            return (bool)uiElement.GetValue(IsUnderlinedOnHoverProperty);
        }

        public static void SetIsUnderlinedOnHover(UIElement uiElement, bool value)
        {
            uiElement.SetValue(IsUnderlinedOnHoverProperty, value);
        }
        [SuppressMessage("ReSharper", "UnusedParameter.Local")]
        private static void OnIsUnderlinedOnHoverChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        { }

        /// <summary>
        /// A value set on a placeholder is copied to the adorned element, so true and false both
        /// propagate; setting HasWarning to true on the placeholder around a TextBox also sets it
        /// to true on that TextBox.
        /// </summary>
        public static readonly DependencyProperty HasWarningProperty =
                                    DependencyProperty.RegisterAttached("HasWarning", typeof(bool), typeof(UIElementBehavior),
                                        new UIPropertyMetadata(false, OnHasWarningChanged));

        public static bool GetHasWarning(UIElement uiElement)
        {
            return (bool)uiElement.GetValue(HasWarningProperty);
        }

        public static void SetHasWarning(UIElement uiElement, bool value)
        {
            uiElement.SetValue(HasWarningProperty, value);
        }
        [SuppressMessage("ReSharper", "UnusedParameter.Local")]
        private static void OnHasWarningChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // this is only set on an AdornedElementPlaceholder. We need to assign it to the
            // visual being adorned so that we can see the error. This can only happen because
            // we're using an AdornedElementPlaceholder.
            if (d is AdornedElementPlaceholder)
            {
                // Setting the value on the adorned element runs this callback again, but it stops
                // there unless that element is itself a placeholder; on any other target the value
                // is only stored.
                SetHasWarning((d as AdornedElementPlaceholder).AdornedElement, (bool)e.NewValue);
            }
        }

        /// <summary>
        /// Follows the same forwarding rule as HasWarning, for the error flag.
        /// </summary>
        public static readonly DependencyProperty HasErrorProperty =
                                            DependencyProperty.RegisterAttached("HasError", typeof(bool), typeof(UIElementBehavior),
                                                new UIPropertyMetadata(false, OnHasErrorChanged));

        public static bool GetHasError(UIElement uiElement)
        {
            return (bool)uiElement.GetValue(HasErrorProperty);
        }

        public static void SetHasError(UIElement uiElement, bool value)
        {
            uiElement.SetValue(HasErrorProperty, value);
        }
        [SuppressMessage("ReSharper", "UnusedParameter.Local")]
        private static void OnHasErrorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // this is only set on an AdornedElementPlaceholder. We need to assign it to the
            // visual being adorned so that we can see the error. This can only happen because
            // we're using an AdornedElementPlaceholder.
            if (d is AdornedElementPlaceholder)
            {
                // The cast relies on the property being registered as bool, so NewValue is always
                // a bool here.
                SetHasError((d as AdornedElementPlaceholder).AdornedElement, (bool)e.NewValue);
            }
        }

      }
}
