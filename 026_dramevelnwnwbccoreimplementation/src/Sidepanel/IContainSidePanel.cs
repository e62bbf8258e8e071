namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
    /// <summary>
    /// Contract for a host of a side panel: it expands, collapses, loads and closes the panel,
    /// exposes its state, view model and container, and raises width-change notices.
    /// </summary>
    internal interface IContainSidePanel
    {
        void ExpandSidePanel(bool reload);
        void CollapseSidePanel();
        void LoadSidePanel ();
        void CloseSidePanel();

        SidePanelVisualState SidePanelState { get; set; }
        SidePanelViewModel GetSidePanelViewModel();
        SidepanelContainer GetSidePanelContainer();
        event SidePanelWidthChangedHandler SidePanelWidthChanged;
    }
}
