/*
 * Holds one queued shell command as a method name plus its argument array; both can be reassigned
 * after construction.
 */
using System;

namespace dramevel.nw.nwbc.core.implementation.desktopagent
{
    public class ShellCmdQueueItem
    {
        public ShellCmdQueueItem(String methodName, Object[] args )
        {
            this.MethodName = methodName;
            this.Args = args;
        }

        public Object[] Args { get; set; }
        public String MethodName { get; set; }
    }
}
