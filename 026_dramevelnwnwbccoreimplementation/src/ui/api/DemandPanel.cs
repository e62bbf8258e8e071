namespace dramevel.nw.nwbc.core.implementation.ui.api
{
    /// <summary>
    /// Handler for selected nodes.
    /// </summary>
    public delegate void NodeSelectedHandler(object sender, NodeSelectedArgs args);
}
