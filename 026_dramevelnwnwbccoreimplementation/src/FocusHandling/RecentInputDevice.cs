namespace dramevel.nw.nwbc.core.implementation.FocusHandling
{
    /// <summary>
    /// Which kind of input device was used last, or None.
    /// </summary>
    public enum RecentInputDevice { Keyboard, Mouse, Stylus, None };
}
