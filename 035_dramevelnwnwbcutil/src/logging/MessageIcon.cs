namespace dramevel.nw.nwbc.util.logging
{
    /// <summary>The icon of a message shown through <see cref="IMessageBox"/>.</summary>
    public enum MessageIcon
    {
        Information,
        Warning,
        Error,
        Success
    }
}
