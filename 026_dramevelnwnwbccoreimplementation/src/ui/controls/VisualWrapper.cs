/*
 * Hosts at most one visual as its only child. The setter detaches the old visual before attaching
 * the new one, so the tree holds a single child.
 */
using System.Windows;
using System.Windows.Media;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>An element that shows one visual (a HostVisual drawn on another UI thread).</summary>
    public class VisualWrapper : FrameworkElement
    {
        private Visual _child;

        public Visual Child
        {
            get => _child;
            set
            {
                if (_child != null)
                {
                    RemoveVisualChild(_child);
                }

                _child = value;
                if (_child != null)
                {
                    AddVisualChild(_child);
                }
            }
        }

        protected override int VisualChildrenCount => _child == null ? 0 : 1;

        /// <summary>
        /// The index is ignored, because the count is 0 or 1.
        /// </summary>
        protected override Visual GetVisualChild(int index) => _child;
    }
}
