using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using dramevel.nw.nwbc.core.implementation.DragDrop.DragDropManager;
using dramevel.nw.nwbc.core.implementation.Sidepanel;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.core.implementation.ui.controls;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.DragDrop.DragDropTabPanel
{
    /// <summary>
    /// The drag source of the tab strip: a tab is dragged by its header. The data carry the header (under the format of
    /// <see cref="TabPanelDropTargetManager"/>), its picture as the feedback ("DraggedUi"), its tab model ("DraggedTabModel") and
    /// the side panel selected in the source window ("CurrentSp"). A tab dropped into another window leaves this window's strip.
    /// </summary>
    internal class TabPanelDragSourceManager : DragSourceManager
    {
        private CursorHelper _cursor;

        public TabPanelDragSourceManager()
        {
            Format = "StackPanelFormat";
        }

        /// <summary>The tab header under the mouse: the child of the strip's panel the element is in.</summary>
        public override FrameworkElement TryGetDraggable(UIElement originalEventSource)
        {
            DependencyObject element = originalEventSource;
            while (element != null && !(VisualTreeHelper.GetParent(element) is TabbedBrowsingTabItemPanel))
            {
                element = VisualTreeHelper.GetParent(element);
            }

            return element as FrameworkElement;
        }

        public override bool IsDraggable(UIElement draggedObject) => (draggedObject as FrameworkElement)?.DataContext is TabModel;

        public override DataObject CreateDataObject(UIElement draggedUi, bool setByFormat, Point offsetPoint)
        {
            DataObject data = base.CreateDataObject(draggedUi, setByFormat, offsetPoint);
            data.SetData("DraggedUi", GetVisualFeedback(data));
            data.SetData("DraggedTabModel", ((FrameworkElement)draggedUi).DataContext);
            SidePanelModel currentPanel = SourceWindow?.TabbedContainer == null ? null
                : ((IContainSidePanel)SourceWindow.TabbedContainer).GetSidePanelViewModel()?.CurrentPanel;
            if (currentPanel != null)
            {
                data.SetData("CurrentSp", currentPanel);
            }

            return data;
        }

        public override void StartDrag(UIElement draggedObject, DragDropEffects finalEffects)
        {
            _isDragging = true;
            App.CurrentApp.IsInDragDropState = true;
            ((TabModel)((FrameworkElement)draggedObject).DataContext).IsInDragDropState = true;
            _cursor = new CursorHelper((FrameworkElement)draggedObject, (Vector)Mouse.GetPosition(draggedObject));
        }

        /// <summary>
        /// A tab dropped into another window (<paramref name="optional"/> is the drop target) leaves this window's strip; its
        /// canvas container stays cached for the target's strip. A window left without tabs is hidden, and the drop target
        /// closes it. Without a drop the tab is no longer in drag and drop.
        /// </summary>
        public override void EndDrag(UIElement draggedObject, DragDropEffects finalEffects, Point offset, IDataObject obj, object optional, bool? dropCompleteFailed)
        {
            _isDragging = false;
            App.CurrentApp.IsInDragDropState = false;
            _cursor?.Dispose();
            _cursor = null;
            var tab = (TabModel)((FrameworkElement)draggedObject).DataContext;
            ShellWindow sourceWindow = SourceWindow;
            if (dropCompleteFailed != false)
            {
                tab.IsInDragDropState = false;
            }
            else if (sourceWindow != null && (optional as UIElement)?.Ancestor<ShellWindow>() != sourceWindow)
            {
                TabbedViewModel tabs = sourceWindow.TabbedContainer.ViewModel;
                tabs.SwitchToNextBestTab(tab);
                tabs.Tabs.Remove(tab);
                if (tabs.Tabs.Count == 0)
                {
                    sourceWindow.Visibility = Visibility.Hidden;
                }
            }
        }

        private ShellWindow SourceWindow => SourceUIObject?.Ancestor<ShellWindow>();

        public override UIElement GetTopContainer() => SourceWindow?.Content as UIElement;

        /// <summary>Outside the drop targets the cursor shows the dragged tab.</summary>
        public override Cursor GetMouseCursorForEffect(DragDropEffects effects) => _cursor?.Cursor;
    }
}
