using System;

namespace dramevel.nw.nwbc.uiutil.api
{
    /// <summary>
    /// A piece of work run on a <see cref="StaThread"/>. The state is the task's own <see cref="TaskState"/>,
    /// the arguments are the ones given when the task was queued (empty when none).
    /// </summary>
    public delegate void Task(TaskState state, object[] args);

    /// <summary>
    /// A task whose return value becomes <see cref="TaskState.Result"/> (and the value of <see cref="StaThread.Run(TaskWithFutureResult)"/>).
    /// </summary>
    public delegate object TaskWithFutureResult(TaskState state, object[] args);

    /// <summary>
    /// Thrown by a task that notices <see cref="TaskState.IsInterupted"/>; reading the result then gives it back to the caller.
    /// </summary>
    public class TaskInterruptedException : Exception
    {
        public TaskInterruptedException() : base("The task was interrupted.")
        {
        }
    }

    /// <summary>
    /// Collects work for later: each DoLater with the same key replaces the pending one and restarts the delay,
    /// so a burst of requests runs once, after the last one.
    /// </summary>
    public interface ILateWorker
    {
        void DoLater(Task task, string key);
    }
}
