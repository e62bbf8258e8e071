namespace dramevel.nw.nwbc.remoting.implementation
{
    /// <summary>
    /// This enum represents a Command or Shortcut parameter type
    /// </summary>
    public enum ArgumentType
    {
        /// <summary>
        /// Not marked serializable, unlike the other enums here.
        /// </summary>
        SapNwbcUrl,
        SapShortcut
    }
}
