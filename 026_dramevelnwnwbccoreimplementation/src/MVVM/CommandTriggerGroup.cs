/*
 * Groups CommandTriggers so that the group can be set as a single trigger. Initializing the group
 * initializes each child once and records it in _initList, so a repeated Initialize, even with
 * another element, reaches only children added since the last call.
 */
using System.Collections.Generic;
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    public sealed class CommandTriggerGroup : FreezableCollection<CommandTrigger>, ICommandTrigger
    {
        readonly HashSet<ICommandTrigger> _initList = new HashSet<ICommandTrigger>();

        void ICommandTrigger.Initialize(FrameworkElement source)
        {
            foreach (ICommandTrigger child in this)
            {
                if (!_initList.Contains(child))
                    InitializeCommandSource(source, child);
            }
        }
        private void InitializeCommandSource(FrameworkElement source, ICommandTrigger child)
        {
            child.Initialize(source);
            _initList.Add(child);
        }
    }
}
