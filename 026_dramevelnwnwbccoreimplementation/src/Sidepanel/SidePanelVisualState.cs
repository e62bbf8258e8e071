namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
    /// <summary>
    /// Visual state of a side panel: open, collapsed or closed.
    /// </summary>
    internal enum SidePanelVisualState
    {
        Open,
        Collapsed,
        Closed
    }
}    
