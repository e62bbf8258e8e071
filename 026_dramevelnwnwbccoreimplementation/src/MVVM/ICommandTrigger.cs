using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    /// <summary>
    /// Contract for binding a command trigger to a source element through Initialize.
    /// </summary>
    public interface ICommandTrigger
    {
        void Initialize(FrameworkElement source);
    }
}
