/*
 * Parameterless callbacks: one reports whether an action may run, the other runs it.
 */
namespace dramevel.nw.nwbc.core.implementation
{
    public delegate bool CanExecuteHandler();

    public delegate void ExecuteHandler();


}
