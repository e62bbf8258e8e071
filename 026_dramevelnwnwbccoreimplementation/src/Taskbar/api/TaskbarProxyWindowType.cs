namespace dramevel.nw.nwbc.core.implementation.Taskbar.api
{
    /// <summary>
    /// Two uses of a taskbar proxy window: tabbed thumbnail or thumbnail toolbar.
    /// </summary>
    internal enum TaskbarProxyWindowType
    {
        TabbedThumbnail,
        ThumbnailToolbar
    }
}
