using System.Collections.Specialized;
using System.Windows;
using System.Windows.Controls;
using dramevel.nw.nwbc.core.implementation.FocusHandling;


namespace dramevel.nw.nwbc.core.implementation.ui.controls.attachedbehaviors
{
    /// <summary>
    /// Represents a ListView attached property to handle in the ListView preselection of an item by listening to collection changes.
    /// </summary>
    public class ListViewFocusItemExtension
    {
        #region - DependencyProperties -------------------------------------------------------------

        /// <summary>
        /// Gets or sets the FocusItem attached property.
        /// This property listen to collection changes and memorize the new item to preselect (and exittab to).
        /// </summary>
        public static readonly DependencyProperty FocusItemProperty =
            DependencyProperty.RegisterAttached("FocusItem",
            typeof(object),
            typeof(ListViewFocusItemExtension), new PropertyMetadata(null, OnFocusItemsChanged));

        #endregion
        #region - Methods --------------------------------------------------------------------------

        /// <summary>
        /// Sets value of FocusItem attached property for specified Target.
        /// </summary>
        /// <param name="element">Target listview.</param>
        /// <param name="value">The value the specified target should get.</param>
        public static void SetFocusItem(DependencyObject element, INotifyCollectionChanged value)
        {
            element.SetValue(FocusItemProperty, value);
        }

        /// <summary>
        /// Gets the value of FocusItem attached property for specified Target.
        /// </summary>
        /// <returns>Returns the item that was set by having a collection changed event.</returns>
        public static object GetFocusItem(DependencyObject element)
        {
            return element.GetValue(FocusItemProperty);
        }

        /// <summary>
        /// This method preselect an item in a listview.
        /// </summary>
        /// <param name="d"></param>
        /// <param name="e"></param>
        private static void OnFocusItemsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // Setting a different non-null item moves focus to it. Setting the same value again
            // raises no change, so focus does not move.
            ListView list = d as ListView;

            // The value is ignored when it is cleared to null, or when the property is attached to
            // anything other than a ListView.
            if ((null != e.NewValue) && (null != list))
            {
                // Only realized containers exist. An item whose container has not been generated,
                // for example one scrolled out of view under virtualization, gets no focus.
                var lvi = list.ItemContainerGenerator.ContainerFromItem(e.NewValue);
                if (null != lvi)
                {
					NWBCFocusManager.KeyboardFocus(lvi as IInputElement);
                }
            }
        }


        #endregion
    }
}
