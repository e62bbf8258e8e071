/*
 * Shows the children of one node as tree items. SetTag records the node when the tag is a Node,
 * and it has to be called before Activate, because loading reads ParentNode.Id. Activate
 * subscribes to runtime content changes and loads only while the list is empty; after that, every
 * content change reloads it. A load looks up the current node by id, filters its children, sets
 * their icons through NewTabPageViewModel.SetIcon, wraps each child in a NaviTreeViewModel, and
 * swaps the list in on the dispatcher. Deactivate unsubscribes, and UnloadViewModel also clears
 * the list.
 */
namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
{
    using dramevel.nw.nwbc.model.api.runtime;
    using dramevel.nw.nwbc.model.runtime;
    using dramevel.nw.nwbc.util;
    using dramevel.nw.nwbc.util.trace;
    using System;
    using System.Collections.Generic;
    using dramevel.nw.nwbc.runtime.implementation;
    using dramevel.nw.nwbc.uiutil.implementation;
    using System.Threading.Tasks;
    using dramevel.nw.nwbc.core.implementation.LogonPad.ViewModels;

    public class ServiceMapViewModel : CanvasViewModel
    {
        private RangeObservableCollection<NaviTreeViewModel> _navigateItemModels = new RangeObservableCollection<NaviTreeViewModel>();

        public ServiceMapViewModel()
        {
        }

        /// <summary>
        /// Any runtime content change reloads the whole child list on a thread-pool thread.
        /// </summary>
        void OnContentChanged(object sender, EventArgs e)
        {
            Task.Run(async () => await LoadNavTreeChildrenForNode(this.ParentNode));
        }
        public Node ParentNode { get; set; }

        public RangeObservableCollection<NaviTreeViewModel> NavigateItemModels { get { return _navigateItemModels; } }
        /// <summary>
        /// Tags of other types, and null, leave ParentNode unchanged.
        /// </summary>
        public override void SetTag(Object tag)
        {
            base.SetTag(tag);
            if (tag != null)
            {
                if (tag is Node)
                {
                    this.ParentNode = tag as Node;
                }
            }
        }

        /// <summary>
        /// The IsActive check keeps repeated activation from adding the content handler more than
        /// once.
        /// </summary>
        internal override void Activate()
        {
            if (!IsActive)
            {
                base.Activate();

                FederatedRuntime.INSTANCE.RuntimeContentChanged += OnContentChanged;
                if (_navigateItemModels.Count == 0)
                {
                    Task.Run(async () => await LoadNavTreeChildrenForNode(this.ParentNode));
                }
            }
        }

        /// <summary>
        /// The node is found again by id so that the current runtime version is used rather than
        /// the tagged instance. When it is not found or has no children, the shown list is left as
        /// it was.
        /// </summary>
        private async Task LoadNavTreeChildrenForNode(Node parentNode)
        {
            List<NaviTreeViewModel> navTreeChildren;
            try
            {
                var realnode = await RuntimeServices.Nodes.FindNodeById(parentNode.Id);
                if (realnode != null && realnode.HasChildren)
                {
                    navTreeChildren = new List<NaviTreeViewModel>();
                    foreach (var node in realnode.FilterChildren(FilterFlags.NODE_ON_END | FilterFlags.NODE_ON_WORK_CENTERS | FilterFlags.NODE_ON_DEF_MENU))
                    {
                        // TabType.None is passed, so only an icon from the settings or a default
                        // for that type is added.
                        NewTabPageViewModel.SetIcon(node, TabType.None);
                        var treeItem = await NaviTreeViewModel.Create(node, false);
                        navTreeChildren.Add(treeItem);
                    }

                    System.Windows.Application.Current.Dispatcher.Invoke(new System.Action(() =>
                    {
                        this._navigateItemModels.Clear();
                        this._navigateItemModels.AddRange(navTreeChildren);
                    }));
                }

            }
            catch (Exception ex)
            {
                // Exceptions are logged with the parent's name, and the list keeps its previous
                // contents.
                Log.LogException(ex, "Failed to load ServiceMap for Node: " + ParentNode.DisplayName);
            }

        }

        internal override void Deactivate()
        {
            base.Deactivate();

            FederatedRuntime.INSTANCE.RuntimeContentChanged -= OnContentChanged;

        }

        internal override void UnloadViewModel()
        {
            base.UnloadViewModel();
            this.Deactivate();
            // Clears the list, so a later Activate finds it empty and loads it again.
            _navigateItemModels.Clear();
            FederatedRuntime.INSTANCE.RuntimeContentChanged -= OnContentChanged;
        }

        /// <summary>
        /// This view has no commands of its own, so there is nothing to switch.
        /// </summary>
        internal override void DeactivateCommands()
        {
        }

        internal override void ActivateCommands()
        {
        }
    }
}
