/*
 * Wraps one favorite, either a folder or an entry, as a node in the favorites navigation tree. The
 * constructor copies the folder's stored expansion state into the node. Children are built when
 * the node is the root or its parent is expanded; otherwise they wait for the lazy LoadChildren
 * call. Toggling expansion writes the new state back to the folder model, so a rebuilt tree
 * restores it. For SAP GUI entries, Title adds or removes the transaction code depending on the
 * technical-names setting.
 */
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.runtime.implementation.favorites;
using dramevel.nw.nwbc.sapgui_com.api;
using dramevel.nw.nwbc.uiutil.implementation;
using System;
using System.Linq;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing
{
    /// <summary>
    /// This class implements the Favorites-TreeView in the NavigationPane
    /// </summary>
    class FavoritesTreeViewModel : NavigateTreeViewItemViewModel
    {
        #region context class

        private readonly IFavoriteBaseItem _item;
        /// <summary>
        /// Guards LoadMyChildren so that the eager call in the constructor and a later lazy
        /// LoadChildren call never add the same children twice.
        /// </summary>
        private bool _childrenLoaded = false;
        #endregion

        #region API Methods

        /// <summary>
        /// Ctor for FavoritesTreeViewModel
        /// This constructor gets called for the regular favorites tree.
        /// </summary>
        /// <param name="favorite">The favorite represented by this view model.</param>
        /// <param name="parent">The parent view model. Null for the root node.</param>
        /// <param name="isEditableFavorite">Whether the favorite can be edited.</param>
        public FavoritesTreeViewModel(IFavoriteBaseItem favorite,
                                   FavoritesTreeViewModel parent = null,
                                   bool isEditableFavorite = true)
            : base(parent)
        {

            IsFavorite = true;
            IsEnabled = true;

            _item = favorite;
            // Only non-folder favorites navigate; folders are containers.
            HasNavigationTarget = !favorite.IsFolder;
            IsEditableFavorite = isEditableFavorite;

            // update UI if we have to
            if (IsFolder)
            {
                // set expanded status
                IsExpanded = Folder.Expanded;

                // folders cannot be opened in a new window or tab
                CnpTreeOpenInNewWindowNavigateCommandModel.Deactivate();
                CnpTreeOpenInNewTabNavigateCommandModel.Deactivate();

            }

            // the parent is the treeview, we are on top level and we need to have our children loaded
            if (parent == null || parent.IsExpanded)
            {
                // This is set both for the root and for any node whose parent is expanded.
                IsFirstLevel = true;
                // Loading recurses through child constructors. Each child sees this node as its
                // parent and checks its IsExpanded. So expanded folders load their descendants
                // down to the first collapsed folder. That folder still loads its own children,
                // but not its grandchildren.
                LoadMyChildren();
            }

            // These three commands are activated on every node, whether folder or entry.
            FavoritesTreeEditCommandModel.Activate();
            FavoritesTreeDeleteCommandModel.Activate();
            FavoritesTreeAddFolderCommandModel.Activate();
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
                string name = _item.Name;
                if (_item is IFolderItem)
                {
                    IFolderItem itemFolder = _item as IFolderItem;
                    // A type check of IFolderItem means a favorite entry, not a folder; folders
                    // fall through to the plain name. For example, with a name of "Display Order"
                    // and transaction VA03, the tag is " (VA03)".
                    if (itemFolder.Favorite.CanvasAppType == AppManager.AppKind.SAPGUI)
                    {
                        SapguiUrl url = new SapguiUrl(itemFolder.Favorite.Url);
                        string tcode = " (" + url.Transaction + ")";
                        if (HttpRuntime.ShowTechnicalNames)
                        {
                            // This check is case-sensitive, so a name already ending in " (va03)"
                            // would get " (VA03)" appended again.
                            if (!name.Contains(tcode))
                            {
                                return name + tcode;
                            }
                            else
                            {
                                return name;
                            }
                        }
                        else
                        {
                            // Matching is case-insensitive and uses the last occurrence. Substring
                            // drops everything from that point, including any text after the tag,
                            // so "Display Order (VA03)" becomes "Display Order".
                            int tickerPosition = name.LastIndexOf(tcode, StringComparison.InvariantCultureIgnoreCase);

                            if (tickerPosition >= 0)
                            {
                                return name.Substring(0, tickerPosition);
                            }
                            else
                            {
                                return name;
                            }
                        }
                    }
                }
                return name;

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

        public override bool IsEditableFavorite
        {
            get;
            set;
        }

        protected override void OnIsExpandedChanged()
        {
            base.OnIsExpandedChanged();
            if(IsFolder)
            {
                // Persists the state in the folder model, which the constructor reads back into
                // IsExpanded the next time a node for this folder is built.
                Folder.Expanded = IsExpanded;
            }
        }
        #endregion

        #region Implementation Methods

        /// <summary>
        /// Favorite model instance.
        /// </summary>
        public IFavoriteBaseItem Item
        {
            get
            {
                return _item;
            }
        }

        /// <summary>
        /// Favorite model instance.
        /// </summary>
        public IFolderItem FolderItem
        {
            get
            {
                return _item as IFolderItem;
            }
        }

        /// <summary>
        /// Favorite model instance.
        /// </summary>
        public IFolder Folder
        {
            get
            {
                return _item as IFolder;
            }
        }

        public bool IsFolder
        {
            get
            {
                return _item.IsFolder;
            }
        }

        public override bool IsEditableFavoriteFolder
        {
            get
            {
                return IsEditableFavorite && IsFolder;
            }
        }

        public Node NavNode
        {
            get
            {
                // Entries resolve their navigation node through the favorites manager by id;
                // folders have none.
                return IsFolder ? null : FavoritesManager.GetNode(FolderItem.FavoriteId);
            }
        }

        protected override void LoadChildren()
        {
            LoadMyChildren();
        }

        private void LoadMyChildren()
        {
            if (!_childrenLoaded && IsFolder)
            {
                var items = Folder.Items;
                foreach (var item in items)
                {
                    // Each child inherits this node's editability flag, so a non-editable root
                    // makes the whole subtree non-editable.
                    FavoritesTreeViewModel tree = new FavoritesTreeViewModel(item, this, IsEditableFavorite);
                    Children.Add(tree);
                }

                // This is set only for folders. For an entry, the check above fails before any
                // work is done, so the flag is not needed.
                _childrenLoaded = true;
            }
        }

        #endregion
    }
}
