namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
    /// <summary>
    /// Parameterless callback raised when a side panel's width changes.
    /// </summary>
    internal delegate void SidePanelWidthChangedHandler();
}
