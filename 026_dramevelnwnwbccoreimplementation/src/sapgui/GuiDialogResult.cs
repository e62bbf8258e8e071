namespace dramevel.nw.nwbc.core.implementation.sapgui
{
    /// <summary>
    /// Outcome of a GUI dialog: cancel, ok, or one of two failures.
    /// </summary>
    public enum GuiDialogResult
    {
        Cancel,
        Ok,
        SavingError,
        ServiceNotFound
    }
}
