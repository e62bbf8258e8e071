namespace dramevel.nw.nwbc.core.implementation.Taskbar.api
{
    /// <summary>
    /// Which built-in jump list category to show: none, recent or frequent.
    /// </summary>
    public enum JumpListKnownCategoryType { Neither, Recent, Frequent }
}
