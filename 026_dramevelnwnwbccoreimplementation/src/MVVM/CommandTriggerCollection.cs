/*
 * A concrete, XAML-creatable collection type for the attached Triggers property.
 */
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    public class CommandTriggerCollection : FreezableCollection<CommandTrigger>
    {
        public CommandTriggerCollection()
        {
        }
    }
}
