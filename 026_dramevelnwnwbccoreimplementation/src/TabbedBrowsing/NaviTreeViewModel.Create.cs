using System.Threading.Tasks;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing
{
    public partial class NaviTreeViewModel
    {
        /// <summary>A first-level entry for a node (the service map lists them); its children load now or when it is expanded.</summary>
        internal static Task<NaviTreeViewModel> Create(Node navNode, bool loadChildren)
        {
            var item = new NaviTreeViewModel(navNode, null) { IsFirstLevel = true, HasNavigationTarget = true };
            if (loadChildren)
            {
                item.LoadMyChildren();
            }

            return Task.FromResult(item);
        }
    }
}
