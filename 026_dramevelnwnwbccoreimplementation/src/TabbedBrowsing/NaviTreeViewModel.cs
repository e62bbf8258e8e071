using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.sapgui_com.api;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.implementation;
using System;
using System.Linq;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing
{
    /// <summary>
    /// Represents an element in a tree, on a specific node in the tree hierarchy.
    /// This is a class to hold the view related information that is separate from the Node
    /// object.
    /// </summary>
    public partial class NaviTreeViewModel : NavigateTreeViewItemViewModel
    {
        #region context class

        private readonly Node _navNode;
        internal bool _childrenLoaded = false;
        #endregion

        #region API Methods

        /// <summary>
        /// Ctor for NaviTreeViewModel
        /// </summary>
        /// <param name="navNode">The node represented by this view model.</param>
        public NaviTreeViewModel(Node navNode)
            : base(null)
        {
            // The root is filled at once, but each child made below loads its own children only
            // when it is expanded.
            _navNode = navNode;
            IsFirstLevel = true;
            HasNavigationTarget = true;
            IsEnabled = !navNode.IsDisabled;

            LoadMyChildren();
        }
        #endregion

        #region public API
        /// <summary>
        /// Ctor for NaviTreeViewModel
        /// </summary>
        /// <param name="navNode">The node represented by this view model.</param>
        /// <param name="parent">The parent view model. Null for the root node.</param>
        public NaviTreeViewModel(Node navNode, NaviTreeViewModel parent)
            : base(parent)
        {
            _navNode = navNode;
            // The child constructor defers loading; LoadChildren fills it when the node is
            // expanded.
            IsEnabled = !navNode.IsDisabled;
        }

        /// <summary>
        /// Loads the children of this node. Called when the node is expanded in a lazy, on-demand fashion.
        /// </summary>
        protected override void LoadChildren()
        {
            LoadMyChildren();
        }

        internal void LoadMyChildren()
        {
            // The flag is set only after a load, so a node without children is checked again on
            // every expansion.
            if (!_childrenLoaded && NavNode != null && NavNode.HasChildren)
            {
                // FilterFlags.All passes every child to the tree, including disabled ones, which
                // show as disabled through IsEnabled.
                foreach (Node node in NavNode.FilterChildren(FilterFlags.All))
                {
                    NaviTreeViewModel StructTreeViewItem = new NaviTreeViewModel(node, this);
                    Children.Add(StructTreeViewItem);
                }

                _childrenLoaded = true;
            }

        }

        #endregion

        #region Properties
        /// <summary>
        /// A flag used to emphasize this node, e.g. to trigger usage of a different icon, or different text decoration
        /// </summary>
        public Boolean IsEmphasized
        {
            get
            {
                return NavNode.IsEmphasized;
            }
        }
        #endregion

        #region Properties
        /// <summary>
        /// Defines if this node is disabled
        /// </summary>
        public Boolean IsDisabled
        {
            get
            {
                return NavNode.IsDisabled;
            }
        }
        #endregion

        #region Implementation Methods

        /// <summary>
        /// Display text.
        /// </summary>
        public string Title
        {
            get
            {
                return NavNode.DisplayName;
            }
        }

        public Node NavNode
        {
            get
            {
                return _navNode;
            }
        }

        /// <summary>
        /// The string representation of this view model.
        /// </summary>
        /// <returns></returns>
        public override String ToString()
        {

            // The selection marker is appended only to the string form, so Title and what is bound
            // to it stay clean.
            if (IsHighlighted)
                return Title + " " + Translation.Get(NwbcTextID.SH_SELECTED_TREE_ITEM);
            else
                return Title;
        }

        #endregion
    }
}
