namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
    /// <summary>
    /// Gives an item a settable integer position used for ordering.
    /// </summary>
    internal interface ISortIndex
    {
        int SortIndex { get; set; }
    }
}
