namespace dramevel.nw.nwbc.core.implementation.FocusHandling
{
    /// <summary>
    /// Focus handling targets; MainCanvas is only an alias that shares WinHost's value.
    /// </summary>
    public enum FocusHandlingMode { WinHost, LShape, RemoteBrowserHost, MainCanvas = WinHost } ;
}
