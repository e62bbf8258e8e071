namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenmanagerLogic
{
    /// <summary>
    /// Vertical alignment choices: top, center or bottom of the space.
    /// </summary>
    public enum VerticalJustification { top, center, bottom }
}
