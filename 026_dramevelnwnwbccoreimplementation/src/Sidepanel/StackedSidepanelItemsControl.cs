using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using dramevel.nw.nwbc.core.implementation.FocusHandling;

namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
    /// <summary>
    /// Stacks the canvas containers of the side panels (one per panel model, the selected one
    /// shown), like <see cref="TabbedBrowsing.StackedCanvasContainer"/> does for tabs. A panel keeps
    /// its container (cached on the model) when it moves to another window.
    /// </summary>
    public class StackedSidepanelItemsControl : Selector
    {
        private object _initItem;

        public StackedSidepanelItemsControl()
        {
            Loaded += (sender, e) => NWBCFocusManager.AddNavigationGroup(this, ItemsType.TabsCanvasItem);
        }

        internal PanelCanvasContainer VisibleCanvasContainer =>
            SelectedItem != null ? ItemContainerGenerator.ContainerFromItem(SelectedItem) as PanelCanvasContainer
            : Items.Count > 0 ? ItemContainerGenerator.ContainerFromIndex(0) as PanelCanvasContainer : null;

        internal void SetContainerVisibility(PanelCanvasContainer container, Visibility visibility)
        {
            if (container != null)
            {
                container.Visibility = visibility;
            }
        }

        protected override bool IsItemItsOwnContainerOverride(object item)
        {
            _initItem = item;
            return item is PanelCanvasContainer;
        }

        protected override DependencyObject GetContainerForItemOverride()
        {
            var model = _initItem as SidePanelModel;
            _initItem = null;
            if (model == null)
            {
                // The separator between node and local panels.
                return new ContentPresenter();
            }

            return SidePanelModel.GetCachedPanelCanvasContainer(model) ?? new PanelCanvasContainer(model) { Visibility = Visibility.Hidden };
        }
    }
}
