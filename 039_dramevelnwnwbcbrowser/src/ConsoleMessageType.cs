namespace dramevel.nw.nwbc.browser
{
    /// <summary>The level of a message a page wrote to the browser console.</summary>
    public enum ConsoleMessageType
    {
        Log,
        Info,
        Warning,
        Error
    }
}
