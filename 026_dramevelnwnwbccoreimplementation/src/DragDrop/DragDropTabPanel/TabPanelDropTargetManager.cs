/*
 * Handles dropping a dragged tab onto a tab strip. OnDragOver works out the insertion slot
 * `_indexToDropIn` from the pointer's X position, checks that the pointer is close enough
 * vertically and shows a drop marker; OnDragLeave and OnGiveFeedbackTarget remove the marker.
 * OnDropCompleted needs that slot to have been set. It inserts the tab model into the target
 * TabbedViewModel. When the source and target ShellWindow differ, it also moves the tab's canvas
 * and side panels to the target window, re-parents their hosted windows, restores the source
 * window's panel selection and closes the source if it is hidden and empty. Dispose resets the
 * slot to -1.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.Sidepanel;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Views;
using dramevel.nw.nwbc.core.implementation.ui.controls;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.core.implementation.DragDrop.DragDropManager;

namespace dramevel.nw.nwbc.core.implementation.DragDrop.DragDropTabPanel
{
    /// <summary>
    /// TabPanelDropTargetManager
    /// Note: This handles drops for the tab panels
    /// </summary>
    class TabPanelDropTargetManager : DropTargetManager, IDisposable
    {
        #region Dependency Properties

        /// <summary>
        /// Dependency property for IsDropTarget
        /// </summary>
        public static readonly DependencyProperty IsDropTargetProperty =
            DependencyProperty.RegisterAttached("IsDropTarget", typeof (bool),
                typeof (TabPanelDropTargetManager));

        #endregion

        #region Private Fields

        ItemsControl _itemsParentControl;
        /// <summary>
        /// Insertion slot, from 0 to the panel's child count, where the count means append at the
        /// end. -1 means no valid slot, and OnDropCompleted then rejects the drop.
        /// </summary>
        private int _indexToDropIn = -1;
        private Boolean _needRemove = false;
        #endregion
       private int count = 0;
        /// <summary>
        /// Constructor
        /// </summary>
        public TabPanelDropTargetManager()
        {
            Format = "StackPanelFormat";
        }

        #region Implementation of DropTargetManager

        /// <summary>
        /// Drops the item
        /// </summary>
        /// <param name="obj">Object which needs to be dropped</param>
        /// <param name="dropPoint">Drop Point</param>
        /// <returns>True if successfuly dropped, false otherwise</returns>
        public override bool OnDropCompleted(IDataObject obj, Point dropPoint)
        {
            Log.Verbose($"***************************TabPanelDropTargetmanager: Begin Drop Complete Operation ******************************");
            // The element under the "DraggedUi" key is the drag visual. The element from the
            // default extraction supplies the TabModel through its DataContext, with the
            // "DraggedTabModel" data entry used as the fallback.
            var tabPanelDraggedControl = ExtractElement(obj, "DraggedUi");
            var ui = ExtractElement(obj);
            TabbedBrowsingTabItemPanel tabpanelView = TargetUIObject as TabbedBrowsingTabItemPanel;
            TabbedViewModel viewModel = ((FrameworkElement)TargetUIObject).DataContext as TabbedViewModel;
            if (viewModel != null)
            {
                var tabModel = ui.DataContext as TabModel;
                if (tabModel == null)
                {
                    tabModel = obj.GetData("DraggedTabModel") as TabModel;
                }

                // A drop needs both a slot from OnDragOver and a tab model; if either is missing
                // the method returns false below and nothing is queued.
                if (_indexToDropIn != -1 && tabModel != null)
                {
                    // The whole move runs inside this task. The method returns true right after
                    // handing it to BeginRun, so the result does not depend on how the steps
                    // inside turn out.
                    UI.Thread.BeginRun(new Task((TaskState cb, object[] ex) => 
                    {
                        if(tabpanelView != null)tabpanelView.RemoveDropInVisualization(false);
                        // The source window is found from the current drag source's UI object and
                        // the target window from this manager's target. Both resolve to the same
                        // ShellWindow when tabs are reordered within one strip.
                        UIElement topSourcecontainer = DragDropManager.DragDropManager.CurrentDragSourceManager.SourceUIObject;
                        ShellWindow sourceWindow = UiUtil.Ancestor<ShellWindow>(topSourcecontainer);
                        ShellWindow targetwindow = UiUtil.Ancestor<ShellWindow>(TargetUIObject);
                        var sidepanelModelSourceWindow = ((IContainSidePanel)sourceWindow.TabbedContainer).GetSidePanelViewModel();
                        var sidepanelModelTargetWindow = ((IContainSidePanel)targetwindow.TabbedContainer).GetSidePanelViewModel();
                        // Both side panel models are flagged as in a drag for the whole move; the
                        // flags are cleared again at the end of this task.
                        sidepanelModelSourceWindow.IsInDragDropState = true;
                        sidepanelModelTargetWindow.IsInDragDropState = true;
                        Log.Verbose($"*****TabPanelDropTargetmanager: Do Insert tabmodel on Drop ******************************");
                        // The tab is inserted into the target view model before the branch, so in
                        // the cross-window case it already sits in the target strip before its
                        // canvas and panels are moved.
                        viewModel.InsertTabOnDrop(tabModel, _indexToDropIn);
                        if (sourceWindow != targetwindow)
                        {
                            Log.Verbose($"*****TabPanelDropTargetmanager: proceed in a another window ******************************");
                            
                            // The tab's main canvas has its WinForms host and remote browser host
                            // re-parented to the target window, and its taskbar tabs refreshed, so
                            // the hosted content follows the tab.
                            MainCanvasContainer mainCanvasContainer =
                            tabModel.FetchCanvasContainer();

                            if (mainCanvasContainer != null)
                            {
                                if (mainCanvasContainer.WinHost != null)
                                    ((WindowsFormsHostExtended)mainCanvasContainer.WinHost).ChangeParentWindow(targetwindow);
                                if (mainCanvasContainer.RemoteBrowserHost != null)
                                    mainCanvasContainer.RemoteBrowserHost.ParentWindow = targetwindow;
                                mainCanvasContainer.UpdateTaskbarTabs();
                            }
                            
                            // The side panel selected before the drag travels in the data object
                            // as "CurrentSp". A Local panel is swapped for whatever the target
                            // side panel model returns for the same Id, while other panel types
                            // are kept as they are.
                            SidePanelModel prevSidePanelSelection = obj.GetData("CurrentSp") as SidePanelModel;
                            if (prevSidePanelSelection != null)
                            {
                                if (prevSidePanelSelection.Type == PanelType.Local)
                                {
                                    var id = prevSidePanelSelection.Id;
                                    prevSidePanelSelection =
                                        sidepanelModelTargetWindow.GetLocalPanelById(id);
                                }
                            }
                            // Collects the source window's side panels for this canvas, so they
                            // can be moved after the canvas.
                            IList<SidePanelModel> sidePanels = sidepanelModelSourceWindow.GetUniqSidePanelsForCanvas(mainCanvasContainer, true);
                            List<PanelCanvasContainer> panelCanvasses = new List<PanelCanvasContainer>();
                            
                            foreach (SidePanelModel sptemp in sidePanels)
                            {
                                PanelCanvasContainer panelCanvasContainer = null;
                                // Stopped panels (their container was unloaded) get no container fetch or
                                // caching, and they are not re-parented later. They are still
                                // moved to the target by the loop below.
                                if (sptemp.PanelState != PanelState.STOPPED)
                                {
                                    // Containers are fetched and cached here, before
                                    // RemoveNodePanelsOnTabClosing runs below, so that they are
                                    // still in hand for re-parenting once the panels are in the
                                    // target.
                                    panelCanvasContainer = sptemp.FetchPanelCanvasContainer();
                                    SidePanelModel.CachePanelContainer(sptemp, panelCanvasContainer);
                                    panelCanvasses.Add(panelCanvasContainer);
                                }
                            }
                            // The source panels for the canvas are removed inside this using
                            // block, so the source side panel container's suspendable selection
                            // stays suspended while they go.
                            using (new SuspendSelection(((IContainSidePanel)sourceWindow.TabbedContainer).GetSidePanelContainer()._suspendableSelection, sidepanelModelSourceWindow))
                            {
                                sidepanelModelSourceWindow.RemoveNodePanelsOnTabClosing(mainCanvasContainer);
                            }
                            foreach (SidePanelModel sptemp in sidePanels)
                            {
                                // Each moved panel is marked as not releasable, then added to the
                                // target window under the same canvas container.
                                sptemp.CanBeReleased = false;
                                sidepanelModelTargetWindow.AddPanel(sptemp, mainCanvasContainer);
                            }
                            // The target's panel visibility and sort order are refreshed, and its
                            // current navigation node is set to the moved tab's node.
                            sidepanelModelTargetWindow.UpdatePanelsVisibility(mainCanvasContainer);
                            sidepanelModelTargetWindow.UpdateSortOrder();
                            sidepanelModelTargetWindow.CurrentNavigatioNode = tabModel.NavigationContext.Node;
                            // The source window's now current tab gets its panel visibility and
                            // sort order refreshed, and its last selected panel reselected. This
                            // step is skipped when that tab has no canvas container.
                            var crrTabInSrcWindos = sourceWindow.TabbedContainer.ViewModel.CurrentTab.FetchCanvasContainer();
                            //Restore the previous selection of canvas content before dragging 
                            if (crrTabInSrcWindos != null)
                            {
                                sidepanelModelSourceWindow.UpdatePanelsVisibility(crrTabInSrcWindos);
                                sidepanelModelSourceWindow.UpdateSortOrder();
                                SidePanelModel lastSelectedSP = TabbedViewModel.GetLastSelectedPanelForTabModel(sourceWindow.TabbedContainer.ViewModel.CurrentTab, sidepanelModelSourceWindow, crrTabInSrcWindos);
                                if (lastSelectedSP != null)
                                {
                                    sidepanelModelSourceWindow.CurrentPanel = lastSelectedSP;
                                }
                            }
                            // Every local panel of the target window is re-parented to the moved
                            // tab's navigation node.
                            if (sidepanelModelTargetWindow.HasLocalPanels)
                            {
                                foreach (SidePanelModel item in sidepanelModelTargetWindow.LocalPanels)
                                {
                                    item.SetParentNode(tabModel.NavigationContext.Node);
                                }
                            }
                            // Selection order: the carried-over selection if there is one.
                            // Otherwise, when at least one panel was moved, the first entry of the
                            // target's Panels list.
                            if (prevSidePanelSelection != null)
                                sidepanelModelTargetWindow.CurrentPanel = prevSidePanelSelection;
                            else
                            {
                                if (sidePanels.Count > 0)
                                {
                                    sidepanelModelTargetWindow.CurrentPanel = sidepanelModelTargetWindow.Panels[0] as SidePanelModel;
                                }
                            }

                            //Update the parent window for the containers in sidepanel
                            foreach (PanelCanvasContainer panelCanvasContainer in panelCanvasses)
                            {
                                // Only the containers collected above are re-parented, which
                                // excludes panels that were in the STOPPED state.
                                if ((WindowsFormsHostExtended)panelCanvasContainer.WinHost != null)
                                {
                                    ((WindowsFormsHostExtended)panelCanvasContainer.WinHost).ChangeParentWindow(targetwindow);
                                }
                                if (panelCanvasContainer.RemoteBrowserHost != null)
                                    panelCanvasContainer.RemoteBrowserHost.ParentWindow = targetwindow;
                            }
                            //close the previous window if holds no tabs
                            if (sourceWindow.Visibility == Visibility.Hidden && sourceWindow.TabbedContainer.ViewModel.Tabs.Count == 0)
                            {
                                sourceWindow.JustClose(true);
                            }
                        }
                        else
                        {
                            // Within one window, no panels move; only the target's panel
                            // visibility and the canvas's taskbar tabs are refreshed.
                            Log.Verbose($"*****TabPanelDropTargetmanager: proceed in the same window with updating sidepanels******************************");
                            MainCanvasContainer mainCanvasContainer = tabModel.FetchCanvasContainer();

                            sidepanelModelTargetWindow.UpdatePanelsVisibility(mainCanvasContainer);
                            mainCanvasContainer.UpdateTaskbarTabs();
                        }
                        // Tab reordering is handed to BeginRun again from inside this task, rather
                        // than called directly.
                        UI.Thread.BeginRun(new Task((TaskState cb, object[] ex) => 
                        {
                            viewModel.ReOrderTabs();
                        }), 50, "Test");

                        // Both windows are marked as finished loading content; the source is
                        // included because the drag also involved it.
                        targetwindow.TabbedContainer.UpdateSidePanelVisualState();
                        ShellWindow.SetContentLoadingFinished(targetwindow, true);
                        // enable back sources
                        ShellWindow.SetContentLoadingFinished(sourceWindow, true);
                        // This fetches the target side panel model again, the same way
                        // sidepanelModelTargetWindow was obtained, and passes it along with the
                        // target's side panel container to recompute side panel visibility.
                        var tarWinSoruceforTab = ((IContainSidePanel)targetwindow.TabbedContainer).GetSidePanelViewModel();
                        IContainSidePanel sidePanelOwner = targetwindow;
                        SidepanelContainer sidepanelContainer = sidePanelOwner.GetSidePanelContainer();
                        targetwindow.TabbedContainer.GetCanvasContainer().UpdateSidePanelVisibility(sidePanelOwner, sidepanelContainer,tarWinSoruceforTab);
                        // Clears the drag-state flags on the tab and on both side panel models,
                        // which were set at the start of this task.
                        tabModel.IsInDragDropState = false;
                        sidepanelModelSourceWindow.IsInDragDropState = false;
                        sidepanelModelTargetWindow.IsInDragDropState = false;
                    }), 50, "Delay Drop in UI");
                    return true;
                }
                // Reached when the view model exists but there is no slot or no tab model.
                Log.Verbose($"*****TabPanelDropTargetmanager: Error Drop Complete Operation => _indexToDropIn == -1 || tabModel==null ******************************");
                return false;
            }
            // Reached when the target's DataContext is not a TabbedViewModel.
            Log.Verbose($"*****TabPanelDropTargetmanager: Error Drop Complete Operation => viewModel==null ******************************");
            return false;
        }

        /// <summary>
        /// Resets the attached flag to false, and writes it only when it is currently true.
        /// </summary>
        private static void SetIsDroptargetBack(UIElement ui)
        {
            if (GetIsDropTarget(ui))
            {
                SetIsDropTarget(ui, false);
            }
        }

        /// <summary>
        /// Handles the drag over message
        /// </summary>
        /// <param name="dragPosition">Position where drag has been performed</param>
        /// <param name="offsetPoint">Offset Point</param>
        /// <param name="draggedUi">Dragged UI Object</param>
        public override void OnDragOver(Point dragPosition, Point offsetPoint, UIElement draggedUi)
        {
            // Any exception is logged and swallowed, so the drag continues and `_indexToDropIn`
            // keeps whatever value it last held.
            try
            {
                TabbedBrowsingTabItemPanel tabpanel = TargetUIObject as TabbedBrowsingTabItemPanel;
                double distanceFromLeft = 0;
                // The thresholds end up at the midpoint of each child. For three visible 100-wide
                // tabs they are 50, 150 and 250: X = 120 gives slot 1, and X = 260 passes every
                // threshold and gives slot 3.
                int index = 0;
                if (tabpanel != null)
                {
                    for (int i = 0; i < tabpanel.Children.Count; i++)
                    {
                        index = i;
                        double childOffsetX = VisualTreeHelper.GetOffset(tabpanel.Children[i]).X;
                        double childActualWidth = ((FrameworkElement)tabpanel.Children[i]).ActualWidth;

                        //Child out of bounds with the offset
                        if (childOffsetX < 0 && childActualWidth > Math.Abs(childOffsetX))
                        {
                            childActualWidth += childOffsetX;
                        }
                        else if (childOffsetX < 0 && childActualWidth < Math.Abs(childOffsetX))
                        {
                            continue;
                        }

                        //Take half of the received panel as the area to test
                        if (i == 0)
                        {
                            // The first child adds only half its width; every later child adds a
                            // full width. This keeps each threshold at a child's midpoint.
                            distanceFromLeft += childActualWidth / 2d;
                        }
                        else
                        {
                            distanceFromLeft += childActualWidth;
                        }

                        //If the current pointer is over the received panel + half of it, then we take that as the next index
                        if (dragPosition.X <= distanceFromLeft)
                        {
                            var tabPanel = tabpanel.Children[i];
                            Vector tabPanelLocation =
                              VisualTreeHelper.GetOffset(tabpanel.Children[i]);
                            // Even when X matches, the slot is refused (-1) if the vertical gap
                            // between this tab and the dragged visual is more than 10.
                            if (GetSpaceBetween(tabpanel.Children[i] as FrameworkElement, draggedUi as FrameworkElement, dragPosition, tabPanelLocation, (Vector)offsetPoint).Y > 10)
                            {

                                _indexToDropIn = -1;
                                break;
                            }
                            _indexToDropIn = i;
                            break;
                        }

                        //If the index was bigger than the total, then just add to the end
                        if (i == tabpanel.Children.Count - 1 &&
                            dragPosition.X > distanceFromLeft)
                        {
                            // Past the last child's midpoint, the slot is the child count, which
                            // means append at the end. If no branch sets the slot, for example
                            // with no children, it keeps its previous value.
                            _indexToDropIn = tabpanel.Children.Count;
                            break;
                        }
                    }
                    // The marker is drawn for whatever slot resulted, including -1.
                    tabpanel.VisualizeDropInPlace(_indexToDropIn, true);
                }
                else if (TargetUIObject is Grid)
                {
                    // When the target is a Grid, the slot is the end of the ancestor
                    // TabbedContainer's item panel. It is set only when that panel has children,
                    // and is otherwise left unchanged.
                    TabbedContainer tabbedContainer = UiUtil.Ancestor<TabbedContainer>(TargetUIObject);
                    TabbedBrowsingTabItemPanel itemsPanel = tabbedContainer.ItemsPanel;
                    if (itemsPanel != null && itemsPanel.Children.Count > 0)
                    {
                        _indexToDropIn = itemsPanel.Children.Count;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.LogException(ex, "OnDragOver");
            }
        }

        /// <summary>
        /// Returns the gap between f1, placed at f1Offset with its actual size, and the dragged
        /// element f2, whose top-left is dragPosition minus f2Offset. Positive means separated and
        /// negative means overlapping. Example: f1 Y = 0 with height 30, drag Y = 50 and f2Offset.Y
        /// = 5 gives 0 &lt; 45, so diffY = 50 - 30 - 5 = 15.
        /// </summary>
        private static Vector GetSpaceBetween(FrameworkElement f1, FrameworkElement f2,
            Point dragPosition, Vector f1Offset, Vector f2Offset)
        {
            double diffX;
            double diffY;

            // If f1 starts above the dragged element's top, the gap is that top minus f1's bottom.
            // Otherwise it is f1's top minus the dragged element's bottom, found from its Height.
            if (f1Offset.Y < dragPosition.Y - f2Offset.Y)
                diffY = (dragPosition.Y - (f1Offset.Y + f1.ActualHeight)) - f2Offset.Y;
            else
                diffY = f1Offset.Y - dragPosition.Y - (f2.Height - f2Offset.Y);

            // The X gap uses the same rule with the left edges and widths.
            if (f1Offset.X < dragPosition.X - f2Offset.X)
                diffX = (dragPosition.X - (f1Offset.X + f1.ActualWidth)) - f2Offset.X;
            else
                diffX = f1Offset.X - dragPosition.X - (f2.Width - f2Offset.X);

            return new Vector(diffX, diffY);
        }

        /// <summary>
        /// Retreives the visual feedback
        /// </summary>
        /// <param name="obj">Interface for the data</param>
        /// <returns>The visual feedback</returns>
        public override UIElement GetVisualFeedback(IDataObject obj)
        {
            // The "DraggedUi" element becomes CurrentFeedbackUI, and the same element is returned.
            FrameworkElement draggedFeedback = ExtractElement(obj, "DraggedUi");
            
                CurrentFeedbackUI = draggedFeedback;
           
            return draggedFeedback;
        }

        /// <summary>
        /// Returns the top container
        /// </summary>
        /// <returns>The top container</returns>
        public override UIElement GetTopContainer()
        {
            // The top container is the content of ShellWindow.LastUsedShellWindow, so it is not
            // tied to this target's own window.
            return ShellWindow.LastUsedShellWindow.Content as UIElement;
        }

        /// <summary>
        /// Gets the mouse cursor for an effect
        /// </summary>
        /// <param name="effects">The effect</param>
        /// <returns>The cursor to be used</returns>
        public override Cursor GetMouseCursorForEffect(DragDropEffects effects)
        {
            // The arrow cursor is returned whatever the effect.
            return Cursors.Arrow;
        }

        /// <summary>
        /// Could get removed as for now the logic for disabling dragdrop is already in the controller as 
        /// we can't start drag on panels which are not in active window      
        /// </summary>
        
        public override void OnGiveFeedbackTarget()
        {
            // The marker is removed (true) only once the pointer is outside the target, and only
            // when the target is a tab panel backed by a TabbedViewModel.
            count++;
            if (!UiUtil.CheckIfMouseInsideNative(TargetUIObject as FrameworkElement))
            {
                TabbedBrowsingTabItemPanel tabpanel = TargetUIObject as TabbedBrowsingTabItemPanel;
                if (tabpanel != null)
                {
                    TabbedViewModel viewModel = tabpanel.DataContext as TabbedViewModel;
                    if (viewModel != null)
                    {
                        tabpanel.RemoveDropInVisualization(true);
                    }
                }

            }
        }

        /// <summary>
        /// When drag leaves event takes place, we try to remove the drop in visualization if it's applicable
        /// </summary>
        public override void OnDragLeave()
        {
            TabbedViewModel viewModel = ((FrameworkElement)TargetUIObject).DataContext as TabbedViewModel;
            TabbedBrowsingTabItemPanel tabpanel = TargetUIObject as TabbedBrowsingTabItemPanel;
            // Removal happens only when a slot is currently set, which implies a marker may be
            // showing.
            if (viewModel != null && _indexToDropIn != -1 && tabpanel != null)
            {
                tabpanel.RemoveDropInVisualization(true);
            }
        }

        /// <summary>
        ///Drag enter event
        /// </summary>
        public override void OnDragEnter()
        {
            // The base class's enter handling runs first, then the flag is reset for this drag.
            base.OnDragEnter();
            _needRemove = false;
        }
        #endregion

        #region Getter and Setter methods

        /// <summary>
        /// Dependency property getter
        /// </summary>
        /// <param name="depObj">Dependency object</param>
        /// <returns></returns>
        public static bool GetIsDropTarget(DependencyObject depObj)
        {
            // The cast unboxes the stored value, which holds because the property is registered
            // with type bool.
            return (bool)depObj.GetValue(IsDropTargetProperty);
        }

        /// <summary>
        /// Dependency property setter
        /// </summary>
        /// <param name="depObj">Dependency object</param>
        /// <param name="isDropTarget">Boolean flag to indicate whether it is a drop target or not</param>
        public static void SetIsDropTarget(DependencyObject depObj, bool isDropTarget)
        {
            depObj.SetValue(IsDropTargetProperty, isDropTarget);
        }
        #endregion

        #region Implementation of IDisposable

        public override void Dispose()
        {
            // The slot is reset to -1, so OnDropCompleted rejects drops until OnDragOver sets a
            // slot again; then base disposal runs.
            _itemsParentControl = null;
            _indexToDropIn = -1;
            base.Dispose();
        }
        #endregion
    }
}
