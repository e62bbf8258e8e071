namespace dramevel.nw.nwbc.browser
{
    /// <summary>Text size steps of a browser control (the IE zoom command takes the numeric value).</summary>
    public enum FontSize
    {
        Default,
        Small,
        Intermediate,
        Large,
        ExtraLarge
    }

    /// <summary>Security of the shown page; the values are those of the native lock icon (0 unsecure, 1 mixed,
    /// 2 unknown strength, 6 128 bit).</summary>
    public enum SecurityEncryptionLevel
    {
        None = 0,
        Insecure = 1,
        HTTP_OR_FTP = 2,
        Encrypted128Bit = 6,
        Encrypted256Bit = 7
    }

    /// <summary>Where a url is opened that a page asked to open elsewhere.</summary>
    public enum BrowserNavigationMode
    {
        Tab,
        Window,
        TAB = Tab,
        NEW_WINDOW = Window
    }
}
