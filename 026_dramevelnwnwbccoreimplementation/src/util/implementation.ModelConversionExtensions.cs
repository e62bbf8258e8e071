/*
 * Maps between the shell's UI containers and their view models, either by walking up to the owning
 * ShellWindow or by scanning every window in ShellWindow.__openShellWindows. Tab lookups go
 * through each window's tabbed container, using its items control's ItemContainerGenerator to map
 * a container to its item or an item to its container, or by searching the view model's Tabs.
 * Side-panel lookups do the same with the side-panel view model and container. Every fetch method
 * returns null on null input or when nothing matches, so calls can be chained, as FetchViewModel
 * does. The node helpers classify nodes into tab types.
 */
using System.Linq;
using System.Windows;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.Sidepanel;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.model;
using dramevel.nw.nwbc.httpruntime.navigation.core;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.util
{
    /// <summary>
    /// Extension methods to allow for inter-model conversion.
    /// </summary>
    internal static class ModelConversionExtensions
    {
        #region Fetch Methods


        /// <summary>
        /// Fetch the TabModel from the individual systems that contain it (CanvasContainers, ShellWindows, SidePanels, etc.)
        /// May return null if the model cannot be found, but it should usually already exist at the time requested.
        /// If this returns null, chances are the object being passed in doesn't exist in any of the registered containers
        /// </summary>
        internal static TabModel FetchTab(this MainCanvasContainer canvasContainer)
        {
            if (canvasContainer == null)
            {
                return null;
            }
            // The container must have a ShellWindow ancestor; a container without one yields null.
            ShellWindow shellWindow = canvasContainer.Ancestor<ShellWindow>();
            if (shellWindow == null)
            {
                return null;
            }
            // ItemContainerGenerator.ItemFromContainer maps the generated container back to its
            // data item; for a container this items control did not generate, the result is not a
            // TabModel and the as cast yields null.
            object model = shellWindow._tabbedContainer._canvasItemsContainer.ItemContainerGenerator.ItemFromContainer(canvasContainer);
            return model as TabModel;
        }

        /// <summary>
        /// Same lookup as the MainCanvasContainer overload for any canvas container type; a
        /// MainCanvasContainer argument binds to the more specific overload.
        /// </summary>
        internal static TabModel FetchTab(this CanvasContainerBase canvasContainer)
        {
            if (canvasContainer == null)
            {
                return null;
            }
            ShellWindow shellWindow = canvasContainer.Ancestor<ShellWindow>();
            if (shellWindow == null)
            {
                return null;
            }
            object model = shellWindow._tabbedContainer._canvasItemsContainer.ItemContainerGenerator.ItemFromContainer(canvasContainer);
            return model as TabModel;
        }

        /// <summary>
        /// Returns the tab currently selected in the window that holds the container, which need
        /// not be the container's own tab.
        /// </summary>
        internal static TabModel FetchSelectedTab(this CanvasContainerBase canvasContainer)
        {
            if (canvasContainer == null)
            {
                return null;
            }
            ShellWindow shellWindow = canvasContainer.Ancestor<ShellWindow>();
            if (shellWindow == null)
            {
                return null;
            }
            object model = shellWindow._tabbedContainer._canvasItemsContainer.SelectedItem;
            return model as TabModel;

        }

        internal static TabModel FetchTab(this WindowId windowId)
        {
            if (windowId == null)
            {
                return null;
            }
            // Windows are searched in the order of __openShellWindows and the first match wins;
            // tabs are matched with WindowId's == operator.
            foreach (var shellWindow in ShellWindow.__openShellWindows)
            {
                TabModel candidate = shellWindow._tabbedContainer.ViewModel.Tabs.FirstOrDefault(tab => tab.WindowId == windowId);
                if (candidate != null)
                {
                    return candidate;
                }
            }
            return null;
        }

        /// <summary>
        /// Fetch a live TabModel with the specified Node
        /// </summary>
        internal static TabModel FetchTab(this Node node)
        {
            if (node == null)
            {
                return null;
            }
            foreach (var shellWindow in ShellWindow.__openShellWindows)
            {
                TabbedViewModel viewModel = shellWindow._tabbedContainer.ViewModel;
                foreach (var tabModel in viewModel.Tabs)
                {
                    // Matches by node Id rather than by reference, so a different Node instance
                    // with the same Id still finds the tab; every tab's navigation context must
                    // carry a node.
                    if (tabModel.NavigationContext.Node.Id == node.Id)
                    {
                        return tabModel;
                    }
                }

            }
            return null;
        }

        /// <summary>
        /// Fetch a live TabModel with the specified session id
        /// </summary>
        internal static TabModel FetchTab(this SessionId sessionId)
        {
            if (sessionId == null)
            {
                return null;
            }
            foreach (var shellWindow in ShellWindow.__openShellWindows)
            {
                TabModel candidate = shellWindow._tabbedContainer.ViewModel.Tabs.FirstOrDefault(tab => tab.SessionId == sessionId);
                if (candidate != null)
                {
                    return candidate;
                }
            }
            return null;
        }


        /// <summary>
        /// Fetch a live SidePanelModel model with the specified sessionid
        /// </summary>
        internal static SidePanelModel FetchSidepanel(this SessionId sessionId)
        {
            if (sessionId == null)
            {
                return null;
            }
            // For each window, each SidePanelModel is resolved to its container through
            // FetchPanelCanvasContainer, which scans the windows again, and the container's
            // session id is compared; other entries in the collection are skipped.
            foreach (IContainSidePanel shellWindow in ShellWindow.__openShellWindows)
            {
                SidepanelCollection collection = shellWindow.GetSidePanelViewModel().SidePanelModels;
                foreach (var model in collection)
                {
                    if (model is SidePanelModel)
                    {
                        SidePanelModel panelModel = (SidePanelModel)model;
                        PanelCanvasContainer container = panelModel.FetchPanelCanvasContainer();
                        // A missing container, session info or session just means no match for
                        // this panel rather than an exception.
                        if (container != null && container.SessionInfo != null && container.SessionInfo.Session != null && container.SessionInfo.Session.Id == sessionId)
                        {
                            return panelModel;
                        }
                    }
                }

            }
            return null;
        }

        /// <summary>
        /// Fetch the PanelCanvasContainer that corrisponds to the given SidePanelModel.
        /// </summary>
        internal static PanelCanvasContainer FetchPanelCanvasContainer(this SidePanelModel sidePanelModel)
        {
            if (sidePanelModel == null)
            {
                return null;
            }
            foreach (IContainSidePanel window in ShellWindow.__openShellWindows)
            {
                SidepanelCollection collection = window.GetSidePanelViewModel().SidePanelModels;
                // Only the first window whose collection holds the model is used; a missing
                // container or items control there returns null without trying other windows.
                if (collection.Contains(sidePanelModel))
                {
                    SidepanelContainer container = window.GetSidePanelContainer();
                    if (container != null && container._canvasItemsContainer != null)
                    {
                        // ItemContainerGenerator.ContainerFromItem returns null when no container
                        // has been generated for the item yet.
                        DependencyObject candidate = container._canvasItemsContainer.ItemContainerGenerator.ContainerFromItem(sidePanelModel);
                        return candidate as PanelCanvasContainer;
                    }
                    return null;
                }
            }
            return null;
        }

        /// <summary>
        /// Fetch the PopupWindow corrisponding to the specified session. This may return null if no PopupWindow is associated
        /// with the given session, OR if that PopupWindow no longer exists.
        /// </summary>
        internal static PopupWindow TryFindPopupWindow(this SessionId sessionId)
        {
            if (sessionId == null)
            {
                return null;
            }
            foreach (var candidate in PopupWindow.OPEN_PopupWindows)
            {
                // Whether a popup window belongs to the session is left to
                // NavigationController.IsSameSession.
                if (NavigationController.IsSameSession(candidate, sessionId))
                {
                    return candidate;
                }
            }
            return null;
        }

        /// <summary>
        /// Return the UiElement of the MainCanvasContainer
        /// This method is dependent on correct containership associated to the shell window.
        /// </summary>
        internal static MainCanvasContainer FetchCanvasContainer(this TabModel tab)
        {
            if (tab == null)
            {
                return null;
            }
            foreach (var window in ShellWindow.__openShellWindows)
            {
                // Each link is null-checked before use, and only the window whose Tabs holds this
                // exact tab is asked for the container.
                if (window._tabbedContainer != null && window._tabbedContainer.ViewModel != null && window._tabbedContainer.ViewModel.Tabs.Contains(tab) && window._tabbedContainer._canvasItemsContainer != null)
                {
                    DependencyObject candidate = window._tabbedContainer._canvasItemsContainer.ItemContainerGenerator.ContainerFromItem(tab);
                    return candidate as MainCanvasContainer;
                }
            }
            return null;
        }

        /// <summary>
        /// Fetch the TabbedContainer's ViewModel that contains this TabModel
        /// </summary>
        internal static TabbedViewModel FetchViewModel(this TabModel tab)
        {
            if (tab == null)
            {
                return null;
            }
            else
            {
                // Needs no null check in between, because both extension methods accept null and
                // return null, so a tab without a generated container ends in null.
                ShellWindow window = tab.FetchCanvasContainer().FetchShellWindow();
                if (window != null)
                {
                    return window._tabbedContainer.ViewModel;
                }
            }
            return null;
        }


        internal static ShellWindow FetchShellWindow(this MainCanvasContainer canvasContainer)
        {
            if (canvasContainer == null)
            {
                return null;
            }
            return canvasContainer.Ancestor<ShellWindow>();
        }
        #endregion

        #region Utility methods
        /// <summary>
        /// Syntax sugar for windowId != null && windowId._id.IsSet()
        /// </summary>
        internal static bool IsSet(this WindowId windowId)
        {
            // False both for a null window id and for one whose _id is not set.
            return windowId != null && windowId._id.IsSet();
        }
        #endregion

        #region Node Methods

        /// <summary>
        /// Turn a node type into a TabType.
        /// </summary>
        public static TabType? ToTabType(this Node node)
        {
            if (node == null)
            {
                return null;
            }
            // Checked in order: index page, then new-tab page, then service map; the special pages
            // are recognised by == against the runtime's nodes, and a node matching none of them
            // becomes WEBDYNPRO.
            if (FederatedRuntime.INSTANCE.GetIndexPageNode() == node)
            {
                return TabType.SPECIAL_PAGE__INDEX_PAGE;
            }
            if (FederatedRuntime.INSTANCE.GetNewTabPageNode() == node)
            {
                return TabType.SPECIAL_PAGE__NEW_TAB_PAGE;
            }
            // Either the canvas application type or the IsServiceMap flag marks a service map.
            if (node.CanvAppType == CanvasAppType.SERVICE_MAP || node.IsServiceMap)
            {
                return TabType.SPECIAL_PAGE__SERVICE_MAP_PAGE;
            }
            return TabType.WEBDYNPRO;
        }

        /// <summary>
        /// True if the node was created synthetically (quick launch, mutable, synthetic or OBN node)
        /// </summary>
        public static bool IsSyntheticNode(this Node node)
        {
            if (node == null)
            {
                return false;
            }
            // Recognised by fixed Id prefixes or by being an ObnNode, e.g. an Id of "QL:42" counts
            // as synthetic while "42" does not; the prefixes are compared case-sensitively.
            return node.Id.StartsWith("QL:") || node.Id.StartsWith("mutable#") || node.Id.StartsWith("SYNTH:") || node is ObnNode;
        }

        #endregion

    }
}
