/*
 * Hosts one MainCanvasContainer per tab as a WPF Selector, so tab items are layered and shown by
 * z-order and visibility rather than swapped in and out. WPF asks IsItemItsOwnContainerOverride
 * about an item and then calls GetContainerForItemOverride, so the item is passed between the two
 * through the _initItem field. A TabModel's cached container is reused when there is one;
 * otherwise a new hidden container is built. Callers then raise a container with
 * SetContainersIndex, which also makes it visible.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.FocusHandling;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing
{
    /// <summary>
    /// This class is used to stack the MainCanvasContainer 
    /// </summary>
    public class StackedCanvasContainer : Selector
    {
        //objects using to count the current numbers
        static int instanceCounter = 0;
        private int instanceNumber;

        /// <summary>
        /// Default Constructor 
        /// </summary>
        public StackedCanvasContainer()
        {
            // Each new instance takes the next value of the shared static counter, so the first
            // instance gets 1 and the third gets 3.
            instanceCounter++;
            instanceNumber = instanceCounter;

            Loaded += (sender, e) =>
            {
                // The focus manager registers the container as a tab-canvas navigation group once
                // it is loaded into the visual tree.
                NWBCFocusManager.AddNavigationGroup(this, ItemsType.TabsCanvasItem);
            };
        }

        internal bool IsOnceLoaded;

        public MainCanvasContainer VisibleCanvasContainer
        {
            get
            {
                // The selected item's container is returned first; with no selection the first
                // item's container is the fallback, and null means there are no items.
                // ContainerFromItem and ContainerFromIndex return null for containers that have
                // not been generated yet.
                if (this.SelectedItem != null)
                {
                    return this.ItemContainerGenerator.ContainerFromItem(SelectedItem) as MainCanvasContainer;
                }
                if (this.Items.Count > 0)
                {
                    return this.ItemContainerGenerator.ContainerFromIndex(0) as MainCanvasContainer;
                }
                return null;
            }
        }

        public MainCanvasContainer GetItemsContainer(object dataItem)
        {
            return this.ItemContainerGenerator.ContainerFromItem(dataItem) as MainCanvasContainer;
        }

        public void SetContainerVisibility(MainCanvasContainer container, Visibility visibility)
        {
            MainCanvasContainer canvasContainer = container as MainCanvasContainer;
            if (canvasContainer != null)
            {
                canvasContainer.Visibility = visibility;
            }
        }

        public void SetContainersIndex(MainCanvasContainer container, int PanelIndex)
        {
            MainCanvasContainer iContainer = container as MainCanvasContainer;
            if(iContainer !=null)
            {
                // A higher ZIndex draws this container above its siblings in the items panel,
                // which is how the active tab is brought to the front.
                Panel.SetZIndex(container as UIElement, PanelIndex);

                if (iContainer.Visibility != Visibility.Visible)
                {
                    iContainer.Visibility = Visibility.Visible;
                }
            }
        }

        protected override void PrepareContainerForItemOverride(
            DependencyObject element,
            object item)
        {
            base.PrepareContainerForItemOverride(element, item);
           
        }

        /// <summary>
        /// Holds the item from the most recent IsItemItsOwnContainerOverride call until
        /// GetContainerForItemOverride uses it.
        /// </summary>
        object _initItem;

        protected override DependencyObject GetContainerForItemOverride()
        {
            MainCanvasContainer generated = null;

            // A container cached on the TabModel is reused, so the tab keeps its existing visual
            // content.
            if (_initItem != null && _initItem is TabModel)
            {
                generated = TabModel.GetCachedContainer(_initItem as TabModel);
            }

            if (generated == null && _initItem is TabModel)
            {
                generated = new MainCanvasContainer(_initItem as TabModel);
                // New containers start hidden; SetContainersIndex makes them visible later.
                generated.Visibility = Visibility.Hidden;
            }

            // The item is cleared so that a later generation cannot pick up a stale item.
            _initItem = null;

            return generated;
        }

        protected override bool IsItemItsOwnContainerOverride(object item)
        {
            bool result= (item is MainCanvasContainer);
            // The item is recorded here because GetContainerForItemOverride is given no item.
            _initItem = item;

            return result;
        }
    }
}
