namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
    /// <summary>
    /// Lets a caller pause selection and later allow it again.
    /// </summary>
    internal interface ISuspendableSelection
    {
        void SuspendSelection();
        void AllowSelection();
    }
}
