namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerData
{
    /// <summary>
    /// Kinds of screens tracked, from application windows to other programs.
    /// </summary>
    internal enum ScreenType
    {
        ApplicationWindow,
        WorkcenterWindow,
        PopupWindo,
        SapGui,
        Outlook,
        OtherApp
    }
}
