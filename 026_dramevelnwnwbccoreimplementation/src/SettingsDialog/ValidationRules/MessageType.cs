namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules
{
    /// <summary>
    /// Kind of a validation message, from error to information or none.
    /// </summary>
    public enum MessageType
    {
        Error,
        Warning,
        Success,
        None,
        Information
    }
}
