/*
 * Two base classes give WPF objects attachable behaviors. Behavior<T> holds one associated object
 * at a time: Attach first detaches any earlier object and then calls OnAttached, and Detach calls
 * OnDetaching before clearing the object. AttachableForStyleBehavior lets a style set the attached
 * IsEnabledForStyle property, which creates a TBehavior for each element, keeps it in a private
 * attached property, and attaches or detaches it as the value turns true or false.
 */
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.ui.controls.attachedbehaviors
{
    /// <summary>
    /// A behavior attached to one object of type T: OnAttached/OnDetaching hook the object's events.
    /// </summary>
    public abstract class Behavior<T> where T : DependencyObject
    {
        protected T AssociatedObject { get; private set; }

        public void Attach(T associatedObject)
        {
            // Attaching again, even to the same object, first runs OnDetaching for the old object,
            // so its hooks are removed before new ones are added.
            if (AssociatedObject != null)
            {
                Detach();
            }
            AssociatedObject = associatedObject;
            OnAttached();
        }

        public void Detach()
        {
            if (AssociatedObject != null)
            {
                OnDetaching();
                // The object is cleared only after OnDetaching, so the override can still reach
                // it; a second Detach does nothing.
                AssociatedObject = null;
            }
        }

        protected virtual void OnAttached()
        {
        }

        protected virtual void OnDetaching()
        {
        }
    }

    /// <summary>
    /// A behavior that a style can switch on: setting the attached property IsEnabledForStyle to true attaches a new
    /// TBehavior to the element, false detaches it.
    /// </summary>
    public abstract class AttachableForStyleBehavior<TComponent, TBehavior> : Behavior<TComponent>
        where TComponent : DependencyObject
        where TBehavior : AttachableForStyleBehavior<TComponent, TBehavior>, new()
    {
        public static readonly DependencyProperty IsEnabledForStyleProperty =
            DependencyProperty.RegisterAttached("IsEnabledForStyle", typeof(bool), typeof(AttachableForStyleBehavior<TComponent, TBehavior>),
                new FrameworkPropertyMetadata(false, OnIsEnabledForStyleChanged));

        /// <summary>
        /// Holds each element's own behavior instance, so every element gets a separate TBehavior
        /// and the change handler can find it to detach.
        /// </summary>
        private static readonly DependencyProperty InstanceProperty =
            DependencyProperty.RegisterAttached("Instance", typeof(TBehavior), typeof(AttachableForStyleBehavior<TComponent, TBehavior>));

        public static bool GetIsEnabledForStyle(DependencyObject element)
        {
            return (bool)element.GetValue(IsEnabledForStyleProperty);
        }

        public static void SetIsEnabledForStyle(DependencyObject element, bool value)
        {
            element.SetValue(IsEnabledForStyleProperty, value);
        }

        private static void OnIsEnabledForStyleChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            TComponent component = sender as TComponent;
            // An element that is not a TComponent is ignored: the property stays set, but no
            // behavior is made.
            if (component == null)
            {
                return;
            }
            TBehavior existing = (TBehavior)sender.GetValue(InstanceProperty);
            // The instance check stops a repeated true from making a second behavior, and makes a
            // false with no instance do nothing.
            if ((bool)e.NewValue && existing == null)
            {
                TBehavior behavior = new TBehavior();
                sender.SetValue(InstanceProperty, behavior);
                behavior.Attach(component);
            }
            else if (!(bool)e.NewValue && existing != null)
            {
                existing.Detach();
                sender.ClearValue(InstanceProperty);
            }
        }
    }
}
