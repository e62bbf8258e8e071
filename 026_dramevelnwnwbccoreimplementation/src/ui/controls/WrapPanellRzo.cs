using System.Windows;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Wrap-Panel with Reversed-Z-Order for rendering the HitTest-Results of the components correct.
    /// </summary>
    class WrapPanellRzo : WrapPanel
    {
        /// <summary>
        /// Earlier children get higher z-indexes: with 3 children, child 0 gets 3, child 1 gets 2
        /// and child 2 gets 1.
        /// </summary>
        internal void ReverseZOrder()
        {
          for (int i = Children.Count - 1; i >= 0; i--)
          {
            UIElement childObject = Children[i];
            if (null != childObject)
            {
              // Set the z-index (inverse based on index)
              int zIndex = Children.Count - i;
              Panel.SetZIndex(childObject, zIndex);
            }
          }
        }

        protected override Size ArrangeOverride(Size arrangeBounds)
        {
      Size parentSize = base.ArrangeOverride(arrangeBounds);
      // Runs on every arrange so children added or removed since the last pass are layered again.
      ReverseZOrder();
      return parentSize;
    }
  }
}
