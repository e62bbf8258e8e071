using System;
using System.Runtime.ExceptionServices;
using System.Threading;

namespace dramevel.nw.nwbc.uiutil.api
{
    /// <summary>
    /// The state of a task queued on a <see cref="StaThread"/>: finished flag, result or exception, interruption request.
    /// </summary>
    public class TaskState
    {
        private readonly TaskWithFutureResult _task;
        private readonly object[] _args;
        private readonly ManualResetEvent _done = new ManualResetEvent(false);
        private EventHandler _finished;
        private object _result;
        private Exception _exception;

        internal TaskState(TaskWithFutureResult task, string description, object[] args)
        {
            _task = task;
            Description = description;
            _args = args ?? new object[0];
        }

        public string Description { get; private set; }

        /// <summary>Set by the caller to ask a running or queued task to stop; the task checks it itself.</summary>
        public bool IsInterupted { get; set; }

        public bool IsFinished { get; private set; }

        /// <summary>
        /// Waits for the task and gives its return value; an exception the task threw is thrown again here.
        /// </summary>
        public object Result
        {
            get
            {
                _done.WaitOne();
                if (_exception != null)
                {
                    ExceptionDispatchInfo.Capture(_exception).Throw();
                }
                return _result;
            }
        }

        /// <summary>
        /// Raised on the task's thread once the task has run (also when it failed). A handler added after that runs at once.
        /// </summary>
        public event EventHandler Finished
        {
            add
            {
                bool finished;
                lock (this)
                {
                    finished = IsFinished;
                    if (!finished)
                    {
                        _finished += value;
                    }
                }
                if (finished)
                {
                    value(this, EventArgs.Empty);
                }
            }
            remove
            {
                lock (this)
                {
                    _finished -= value;
                }
            }
        }

        /// <summary>
        /// Keeps the calling thread alive (running the work queued on it when it is a StaThread) until
        /// <paramref name="isDone"/> returns true; it is asked about every 50 ms.
        /// </summary>
        public void IdleWaitUntilFinished(Func<bool> isDone)
        {
            while (!isDone())
            {
                StaThread.Idle(50, _done);
            }
        }

        /// <summary>Waits until the task has run; a waiting StaThread keeps running its own queue, so tasks it is sent meanwhile do not deadlock.</summary>
        public void WaitUntilFinished()
        {
            IdleWaitUntilFinished(() => IsFinished);
        }

        internal void Execute()
        {
            try
            {
                _result = _task(this, _args);
            }
            catch (Exception e)
            {
                _exception = e;
                if (!(e is TaskInterruptedException))
                {
                    util.trace.Log.LogException(e, "Task failed: ", Description);
                }
            }
            EventHandler finished;
            lock (this)
            {
                IsFinished = true;
                finished = _finished;
                _finished = null;
            }
            _done.Set();
            if (finished != null)
            {
                finished(this, EventArgs.Empty);
            }
        }
    }
}
