using System.Collections.Generic;
using dramevel.nw.nwbc.core.implementation.MVVM;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
{
    /// <summary>Base of the tree items of the navigation pane (navigation, links, favourites).</summary>
    public abstract class NavigateTreeViewItemViewModel : TreeViewItemViewModel
    {
        protected NavigateTreeViewItemViewModel(NavigateTreeViewItemViewModel parent) : base(parent)
        {
        }

        /// <summary>Set for the items at the top of the tree.</summary>
        public bool IsFirstLevel { get; protected set; }

        /// <summary>Set for items that open something when chosen (not for folders).</summary>
        public bool HasNavigationTarget { get; protected set; }

        /// <summary>The commands the item's menu offers.</summary>
        public List<CommandModel> AllCommands { get; } = new List<CommandModel>();

        /// <summary>True for a favourite the user may edit.</summary>
        public virtual bool IsEditableFavorite { get; set; }

        public virtual bool IsEditableFavoriteFolder => false;
    }
}
