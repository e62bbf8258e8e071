namespace dramevel.nw.nwbc.uiutil.api
{
    /// <summary>The UI thread of the shell: windows and their controls are made and changed on it.</summary>
    public static class UI
    {
        public static readonly StaThread Thread = new StaThread("UI");
    }
}
