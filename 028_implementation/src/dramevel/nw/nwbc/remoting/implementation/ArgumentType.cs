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
        SapShortcut,

        /// <summary>
        /// The names the URL handler uses for the same two values (the number goes over the pipe).
        /// </summary>
        ExternalUrl = SapNwbcUrl,
        SapShortcutFile = SapShortcut
    }
}
