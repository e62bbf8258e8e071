namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    /// <summary>
    /// Base of the shell's view models: a data model whose command models are switched on while its view is shown.
    /// </summary>
    public abstract class ViewModel : DataModel
    {
        internal virtual void ActivateCommands()
        {
        }

        internal virtual void DeactivateCommands()
        {
        }
    }
}
