namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
    /// <summary>
    /// Origin of a panel, as one of three named panel sources.
    /// </summary>
    public enum PanelType
    {
        Local,
        NavigationNode,
        Epcm
    }
}
