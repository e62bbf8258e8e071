using System;

namespace dramevel.nw.nwbc.runtime.implementation
{
    /// <summary>The menus a navigation node belongs to; <see cref="model.api.runtime.Node.FilterChildren"/> picks children by them.</summary>
    [Flags]
    public enum FilterFlags
    {
        None = 0,
        OnlyFavorites = 1,
        OnlyInvisibleServerNodes = 2,
        ShowFavorites = 4,
        ShowWorkcenters = 8,
        NODE_ON_DEF_MENU = 16,
        NODE_ON_WORK_CENTERS = 32,
        NODE_ON_END = 64,
        All = ~0,
    }
}
