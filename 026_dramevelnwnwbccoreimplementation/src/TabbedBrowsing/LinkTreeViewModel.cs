using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.sapgui_com.api;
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
    class LinkTreeViewModel : NavigateTreeViewItemViewModel
    {
        #region context class

        private readonly Link _link;
        private bool _childrenLoaded = false;
        #endregion

        #region API Methods

        /// <summary>
        /// Ctor for LinkTreeViewModel
        /// </summary>
        /// <param name="link">The link represented by this view model.</param>
        public LinkTreeViewModel(Link link)
            : base(null)
        {
            // _link must be set before LoadMyChildren, which reads it.
            _link = link;
            LoadMyChildren();
            IsFirstLevel = true;
            IsEnabled = !link.IsDisabled;
            HasNavigationTarget = false;

            if (HasChildren)
            {
                // A top-level link with children starts expanded and loads its grandchildren
                // eagerly, so two levels are ready before the user clicks.
                IsExpanded = true;

                foreach (NavigateTreeViewItemViewModel child in Children)
                {
                    if (child is LinkTreeViewModel)
                    {
                        (child as LinkTreeViewModel).LoadMyChildren();
                    }
                }
            }

        }
        #endregion

        #region public API
        /// <summary>
        /// Display text.
        /// </summary>
        public string Title
        {
            get
            {
                return _link.DisplayName;
            }
        }

        /// <summary>
        /// The string representation of this view model.
        /// </summary>
        /// <returns></returns>
        public override String ToString()
        {
            return Title;
        }
        #endregion

        #region Implementation Methods

        /// <summary>
        /// Ctor for LinkTreeViewModel sets also the parent class reference
        /// </summary>
        /// <param name="link">The link represented by this view model.</param>
        /// <param name="parent">The parent view model. Null for the root node.</param>
        public LinkTreeViewModel(Link link, LinkTreeViewModel parent)
            : base(parent)
        {
            _link = link;
            // Unlike the root constructor, this one loads nothing; the children come later through
            // LoadChildren when the node expands.
            IsEnabled = !link.IsDisabled;
        }

        /// <summary>
        /// Loads the children of this node. Called when the node is expanded in a lazy, on-demand fashion.
        /// </summary>
        protected override void LoadChildren()
        {
            LoadMyChildren();
        }

        private void LoadMyChildren()
        {

            // Empty or null links set no flag, so a link that gains children later can still load
            // them on the next expansion.
            if (!_childrenLoaded && _link != null && _link.Children.Count > 0)
            {
                foreach (Link link in _link.Children)
                {
                    LinkTreeViewModel StructTreeViewItem = new LinkTreeViewModel(link, this);
                    Children.Add(StructTreeViewItem);

                }

                _childrenLoaded = true;
            }

        }

        public Node NavNode
        {
            get
            {
                return _link.Node;
            }
        }

        public Link Link
        {
            get
            {
                return _link;
            }
        }

        #endregion
    }
}
