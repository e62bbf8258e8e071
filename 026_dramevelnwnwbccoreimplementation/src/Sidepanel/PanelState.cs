namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
    /// <summary>
    /// Run state of a panel: not yet set, started, or stopped.
    /// </summary>
    public enum PanelState
    {
        NONE,
        STARTED,
        STOPPED
    }
}
