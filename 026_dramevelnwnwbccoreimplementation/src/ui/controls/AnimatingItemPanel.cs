using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// A panel whose children slide to a new place when the layout moves them. A subclass measures
    /// and arranges; <see cref="ProcessNewChild"/> tells where a child first appears.
    /// </summary>
    public abstract class AnimatingItemPanel : Panel
    {
        private readonly Dictionary<UIElement, Point> _positions = new Dictionary<UIElement, Point>();

        /// <summary>Duration of the slide.</summary>
        protected Duration AnimationDuration { get; set; } = new Duration(System.TimeSpan.FromMilliseconds(200));

        /// <summary>The place a new child starts from; by default the place it is given.</summary>
        protected virtual Point ProcessNewChild(UIElement child, Rect providedBounds) => providedBounds.Location;

        protected override void OnVisualChildrenChanged(DependencyObject visualAdded, DependencyObject visualRemoved)
        {
            if (visualRemoved is UIElement removed)
            {
                _positions.Remove(removed);
            }

            base.OnVisualChildrenChanged(visualAdded, visualRemoved);
        }

        /// <summary>Arranges a child and, if it moved, lets it slide from its last place.</summary>
        protected void ArrangeChild(UIElement child, Rect bounds)
        {
            child.Arrange(bounds);
            Point start = _positions.TryGetValue(child, out Point last) ? last : ProcessNewChild(child, bounds);
            _positions[child] = bounds.Location;
            if (start == bounds.Location)
            {
                return;
            }

            var transform = child.RenderTransform as TranslateTransform;
            if (transform == null)
            {
                child.RenderTransform = transform = new TranslateTransform();
            }

            transform.BeginAnimation(TranslateTransform.XProperty, new DoubleAnimation(start.X - bounds.X, 0, AnimationDuration));
            transform.BeginAnimation(TranslateTransform.YProperty, new DoubleAnimation(start.Y - bounds.Y, 0, AnimationDuration));
        }
    }
}
