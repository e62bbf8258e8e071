namespace dramevel.nw.nwbc.remoting.implementation
{
    /// <summary>The kind of start command one process hands another: a link (sap-nwbc:// or URL) or a GUI shortcut file.</summary>
    public enum StartupType
    {
        ExternalURL,
        SAPShortcut,
    }
}
