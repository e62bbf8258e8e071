/*
 * Gives each item of the navigation pane its own set of six command models, built in the
 * constructor and collected in AllCommands for the item's menu. The three navigation commands
 * resolve the item's node through TargetNode and hand it, with their fixed navigation mode, to the
 * app's navigation controller. The three favourite commands act only on editable
 * FavoritesTreeViewModel items and work through the app's favourites manager, saving after each
 * change it makes. TargetNode checks the item against three concrete item types in turn and yields
 * null for any other item.
 */
using System.Collections.Generic;
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation.favorites;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
{
    /// <summary>Base of the tree items of the navigation pane (navigation, links, favourites).</summary>
    public abstract class NavigateTreeViewItemViewModel : TreeViewItemViewModel
    {
        private bool _isInEditMode;

        /// <summary>
        /// AllCommands ends up in this order: navigate, new window, new tab, rename, delete, new
        /// folder.
        /// </summary>
        protected NavigateTreeViewItemViewModel(NavigateTreeViewItemViewModel parent) : base(parent)
        {
            CnpTreeItemNavigateCommandModel = new NavigateNodeCommandModel(this, LsapiNavMode.Default, Translation.Get(NwbcTextID.SH_NAVIGATE));
            CnpTreeOpenInNewWindowNavigateCommandModel = new NavigateNodeCommandModel(this, LsapiNavMode.NewWindow, Translation.Get(NwbcTextID.SH_OPEN_NEW_WINDOW));
            CnpTreeOpenInNewTabNavigateCommandModel = new NavigateNodeCommandModel(this, LsapiNavMode.TabInsert, Translation.Get(NwbcTextID.SH_NAVIGATE));
            FavoritesTreeEditCommandModel = new FavoriteCommandModel(this, FavoriteCommandModel.Kind.Edit, Translation.Get(NwbcTextID.SH_RENAME));
            FavoritesTreeDeleteCommandModel = new FavoriteCommandModel(this, FavoriteCommandModel.Kind.Delete, Translation.Get(NwbcTextID.SH_DELETE_BUTTON));
            FavoritesTreeAddFolderCommandModel = new FavoriteCommandModel(this, FavoriteCommandModel.Kind.AddFolder, Translation.Get(NwbcTextID.SH_NEW_FOLDER));
            // Only the three navigation commands are activated here; the favourite commands go
            // into AllCommands as they were built.
            foreach (var command in new CommandModel[] { CnpTreeItemNavigateCommandModel, CnpTreeOpenInNewWindowNavigateCommandModel, CnpTreeOpenInNewTabNavigateCommandModel })
            {
                command.Activate();
                AllCommands.Add(command);
            }
            AllCommands.Add(FavoritesTreeEditCommandModel);
            AllCommands.Add(FavoritesTreeDeleteCommandModel);
            AllCommands.Add(FavoritesTreeAddFolderCommandModel);
        }

        /// <summary>Set for the items at the top of the tree.</summary>
        public bool IsFirstLevel { get; protected set; }

        /// <summary>Set for items that open something when chosen (not for folders).</summary>
        public bool HasNavigationTarget { get; protected set; }

        /// <summary>Set for the items of the favourites tree.</summary>
        public bool IsFavorite { get; protected set; }

        /// <summary>The commands the item's menu offers.</summary>
        public List<CommandModel> AllCommands { get; } = new List<CommandModel>();

        /// <summary>True for a favourite the user may edit.</summary>
        public virtual bool IsEditableFavorite { get; set; }

        public virtual bool IsEditableFavoriteFolder => false;

        /// <summary>Set while the item's title is edited in place (the favourite's rename).</summary>
        public bool IsInEditMode
        {
            get { return _isInEditMode; }
            set
            {
                // Raising the change only on a real change keeps the in-place editor from reacting
                // to repeated sets of the same value.
                if (_isInEditMode != value)
                {
                    _isInEditMode = value;
                    SendPropertyChanged("IsInEditMode");
                }
            }
        }

        /// <summary>Opens the item's node in the current tab, a new tab or a new window.</summary>
        public CommandModel CnpTreeItemNavigateCommandModel { get; }

        public CommandModel CnpTreeOpenInNewWindowNavigateCommandModel { get; }

        public CommandModel CnpTreeOpenInNewTabNavigateCommandModel { get; }

        /// <summary>Renames, deletes a favourite, or adds a folder under a favourites folder.</summary>
        public CommandModel FavoritesTreeEditCommandModel { get; }

        public CommandModel FavoritesTreeDeleteCommandModel { get; }

        public CommandModel FavoritesTreeAddFolderCommandModel { get; }

        /// <summary>The node the item opens (null for folders).</summary>
        internal Node TargetNode =>
            (this as NaviTreeViewModel)?.NavNode ?? (this as FavoritesTreeViewModel)?.NavNode ?? (this as LinkTreeViewModel)?.NavNode;

        /// <summary>
        /// One instance per navigation mode; it keeps the item, not its node, so it always acts on
        /// the node the item resolves at that moment.
        /// </summary>
        private class NavigateNodeCommandModel : CommandModel
        {
            private readonly NavigateTreeViewItemViewModel _item;
            private readonly LsapiNavMode _mode;

            public NavigateNodeCommandModel(NavigateTreeViewItemViewModel item, LsapiNavMode mode, string description) : base(description)
            {
                _item = item;
                _mode = mode;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                // Folders and items whose TargetNode is null stay disabled even when the command
                // is active.
                e.CanExecute = IsActive && _item.HasNavigationTarget && _item.TargetNode != null;
                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                // The node is read again on execution, so an item that lost its node between query
                // and execute does nothing.
                Node node = _item.TargetNode;
                if (node != null)
                {
                    // Each run builds a fresh NavigationContext carrying this command's mode
                    // (Default, NewWindow or TabInsert).
                    App.Current.NavigationController.Navigate(new NavigationContext(node) { NavigationMode = _mode });
                }
            }
        }

        /// <summary>
        /// One instance per Kind; the same class serves rename, delete and new folder, branching on
        /// _kind in both methods.
        /// </summary>
        private class FavoriteCommandModel : CommandModel
        {
            internal enum Kind { Edit, Delete, AddFolder }

            private readonly NavigateTreeViewItemViewModel _item;
            private readonly Kind _kind;

            public FavoriteCommandModel(NavigateTreeViewItemViewModel item, Kind kind, string description) : base(description)
            {
                _item = item;
                _kind = kind;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                var favorite = _item as FavoritesTreeViewModel;
                // For an editable favourite that is not a folder, Edit and Delete are enabled but
                // AddFolder is not; for a non-favourite item all three are disabled.
                e.CanExecute = IsActive && favorite != null && favorite.IsEditableFavorite && (_kind != Kind.AddFolder || favorite.IsFolder);
                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                // Execution checks only the item's type; the editable and folder conditions are
                // checked by OnQueryEnabled.
                var favorite = _item as FavoritesTreeViewModel;
                if (favorite == null)
                {
                    return;
                }
                FavoritesManager manager = App.Current.FavoritesManager;
                switch (_kind)
                {
                    case Kind.Edit:
                        // Rename makes no manager call here; it only switches the item into
                        // in-place editing.
                        favorite.IsInEditMode = true;
                        break;
                    case Kind.Delete:
                        // A folder item is removed as its Folder, any other favourite as its
                        // FolderItem; the favourites are saved only when Remove returns true.
                        if (manager.Remove(favorite.IsFolder ? (IFavoriteBaseItem)favorite.Folder : favorite.FolderItem))
                        {
                            manager.Save();
                        }
                        break;
                    case Kind.AddFolder:
                        // A folder is added only when Folder is a Folder; it gets the translated
                        // default name and is saved right away.
                        if (favorite.Folder is Folder folder)
                        {
                            manager.AddFolder(Translation.Get(NwbcTextID.SH_NEW_FOLDER), folder);
                            manager.Save();
                        }
                        break;
                }
            }
        }
    }
}
