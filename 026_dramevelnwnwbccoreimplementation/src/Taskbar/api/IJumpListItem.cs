namespace dramevel.nw.nwbc.core.implementation.Taskbar.api
{
    /// <summary>
    /// A jump list entry whose target is a settable path string.
    /// </summary>
    public interface IJumpListItem
    {
        string Path { get; set; }
    }
}
