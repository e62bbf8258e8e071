namespace dramevel.nw.nwbc.core.implementation.Taskbar.api
{
    /// <summary>
    /// Progress bar states, numbered like the ITaskbarList3 progress flags so they can be passed on
    /// directly.
    /// </summary>
    public enum TaskbarProgressBarState
    {
        NoProgress = 0,

        Indeterminate = 0x1,

        Normal = 0x2,

        Error = 0x4,

        Paused = 0x8
    }
}
