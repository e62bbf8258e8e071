namespace dramevel.nw.nwbc.uiutil.api
{
    public partial class StaThread
    {
        /// <summary>Queues the task with a description for the trace, and returns at once.</summary>
        public TaskState BeginRun(Task task, string description)
        {
            return BeginRun(task, 0, description);
        }

        /// <summary>Queues the task, which gets <paramref name="args"/>, and returns at once.</summary>
        public TaskState BeginRun(Task task, object[] args)
        {
            var state = new TaskState(ToFuture(task), null, args);
            Post(state);
            return state;
        }
    }
}
