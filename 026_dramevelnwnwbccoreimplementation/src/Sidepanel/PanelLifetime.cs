namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
    /// <summary>
    /// How long a panel lives: unset, one canvas session, or until closed.
    /// </summary>
    internal enum PanelLifetime
    {
        NONE,
        CANVAS_SESSON,
        UNTIL_CLOSED
    }
}
