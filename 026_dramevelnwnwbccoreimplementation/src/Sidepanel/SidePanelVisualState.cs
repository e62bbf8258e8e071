namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
    /// <summary>
    /// Visual state of a side panel: open, collapsed or closed.
    /// </summary>
    internal enum SidePanelVisualState
    {
        Open,
        Collapsed,
        Closed,
        // Other names of the open state in the shell's files.
        Opened = Open,
        Loaded = Open,
        Visible = Open
    }
}    
