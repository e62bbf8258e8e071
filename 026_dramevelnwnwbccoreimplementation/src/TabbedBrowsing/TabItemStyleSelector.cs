using System.Windows;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing
{
    /// <summary>
    /// A style selector for tab items
    /// </summary>
    class TabItemStyleSelector : StyleSelector
    {
        #region StyleSelector members

        /// <summary>
        /// Select a style for an item based on its type and properties
        /// </summary>
        /// <param name="item">The item being styled</param>
        /// <param name="container">The container instance</param>
        /// <returns>The style for the tab item</returns>
        public override System.Windows.Style SelectStyle(object item, DependencyObject container)
        {
            // If the item is a tab model, return the special tab item style
            if (item is TabModel)
            {
                // FindResource searches up from the container through its ancestors to the
                // application resources and throws if no "_tabItemStyle" is found; the cast
                // assumes the container is a FrameworkElement, which holds for generated tab item
                // containers.
                return ((FrameworkElement)container).FindResource("_tabItemStyle") as Style;
            }

            // All other items get no style
            return null;
        }

        #endregion
    }
}
