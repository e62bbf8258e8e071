namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing
{
    /// <summary>
    /// Navigation stages of a tab, from uninitialized through triggered to stopped.
    /// </summary>
    internal enum TabState
    {
        Uninitialized,
        ReadyToNavigate,
        NavigationTriggered,
        NavigationStopped
    }
}
