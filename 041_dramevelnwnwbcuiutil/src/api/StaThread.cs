using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.uiutil.api
{
    /// <summary>
    /// A single-threaded-apartment thread with a WinForms message loop that runs queued tasks one after another.
    /// Windows and controls made by a task live on this thread. The thread is started on first use and is a
    /// background thread, so it never keeps the process alive. Without a display (Mono without X) the thread
    /// runs its queue without a message loop.
    /// </summary>
    public partial class StaThread
    {
        [ThreadStatic] private static StaThread _current;
        private static readonly Dictionary<string, StaThread> _named = new Dictionary<string, StaThread>();

        private readonly string _name;
        private readonly Queue<TaskState> _queue = new Queue<TaskState>();
        private readonly AutoResetEvent _queued = new AutoResetEvent(false);
        private readonly Dictionary<string, LateWorker> _lateWorkers = new Dictionary<string, LateWorker>();
        private readonly HashSet<System.Threading.Timer> _timers = new HashSet<System.Threading.Timer>();
        private Thread _thread;
        private Control _messageLoop;

        public StaThread(string name)
        {
            _name = name;
        }

        public string Name
        {
            get { return _name; }
        }

        /// <summary>The thread of the given name (e.g. a backend service), made on first use.</summary>
        public static StaThread Fetch(string name)
        {
            lock (_named)
            {
                StaThread thread;
                if (!_named.TryGetValue(name ?? "", out thread))
                {
                    thread = new StaThread(name);
                    _named.Add(name ?? "", thread);
                }
                return thread;
            }
        }

        /// <summary>True when the caller runs on this thread.</summary>
        public bool IsSameThread()
        {
            return _current == this;
        }

        /// <summary>Runs the task on this thread and waits for it; on this thread itself it runs at once.</summary>
        public object Run(Task task)
        {
            return Run(ToFuture(task));
        }

        /// <summary>Runs the task on this thread, waits for it and gives its result (or throws its exception).</summary>
        public object Run(TaskWithFutureResult task)
        {
            var state = new TaskState(task, null, null);
            if (IsSameThread())
            {
                state.Execute();
            }
            else
            {
                Post(state);
                state.WaitUntilFinished();
            }
            return state.Result;
        }

        /// <summary>Queues the task, after <paramref name="delay"/> ms when given, and returns at once.</summary>
        public TaskState BeginRun(Task task, int delay = 0, string description = null)
        {
            return BeginRun(ToFuture(task), delay, description);
        }

        public TaskState BeginRun(TaskWithFutureResult task, int delay = 0, string description = null)
        {
            var state = new TaskState(task, description, null);
            if (description != null)
            {
                Log.Verbose("Queue task on thread ", _name, ": ", description, " (delay ", delay, " ms)");
            }
            if (delay > 0)
            {
                System.Threading.Timer timer = null;
                timer = new System.Threading.Timer(delegate
                {
                    lock (_timers)
                    {
                        _timers.Remove(timer);
                    }
                    timer.Dispose();
                    Post(state);
                }, null, Timeout.Infinite, Timeout.Infinite);
                lock (_timers)
                {
                    _timers.Add(timer); // keeps the timer from being collected before it fires
                }
                timer.Change(delay, Timeout.Infinite);
            }
            else
            {
                Post(state);
            }
            return state;
        }

        /// <summary>Runs the task at once when called on this thread, else queues it.</summary>
        public TaskState RunOrBeginRun(Task task)
        {
            return RunOrBeginRun(ToFuture(task));
        }

        public TaskState RunOrBeginRun(TaskWithFutureResult task)
        {
            if (!IsSameThread())
            {
                return BeginRun(task);
            }
            var state = new TaskState(task, null, null);
            state.Execute();
            return state;
        }

        /// <summary>The late worker of this thread with the given name (one per name), delaying its work by <paramref name="delay"/> ms.</summary>
        public ILateWorker GetLateWorker(string name, int delay)
        {
            lock (_lateWorkers)
            {
                LateWorker worker;
                if (!_lateWorkers.TryGetValue(name, out worker))
                {
                    worker = new LateWorker(this, name, delay);
                    _lateWorkers.Add(name, worker);
                }
                return worker;
            }
        }

        /// <summary>
        /// Lets the calling thread do its queued work for up to <paramref name="milliseconds"/> ms or until
        /// <paramref name="done"/> is set: a StaThread runs its queue and pumps its messages, any other thread just waits.
        /// </summary>
        internal static void Idle(int milliseconds, WaitHandle done)
        {
            StaThread current = _current;
            if (current == null)
            {
                done.WaitOne(milliseconds);
                return;
            }
            if (current._messageLoop != null)
            {
                Application.DoEvents();
            }
            current.RunQueued();
            WaitHandle.WaitAny(new[] { current._queued, done }, milliseconds);
            current.RunQueued();
        }

        private static TaskWithFutureResult ToFuture(Task task)
        {
            return (state, args) =>
            {
                task(state, args);
                return null;
            };
        }

        private void Post(TaskState state)
        {
            EnsureStarted();
            lock (_queue)
            {
                _queue.Enqueue(state);
            }
            _queued.Set();
            Control messageLoop = _messageLoop;
            if (messageLoop != null)
            {
                try
                {
                    messageLoop.BeginInvoke(new MethodInvoker(RunQueued));
                }
                catch (InvalidOperationException)
                {
                    // The loop is gone (thread ended); the task stays queued.
                }
            }
        }

        private void EnsureStarted()
        {
            lock (_queue)
            {
                if (_thread != null)
                {
                    return;
                }
                var started = new ManualResetEvent(false);
                _thread = new Thread(() => Loop(started)) { Name = _name, IsBackground = true };
                _thread.SetApartmentState(ApartmentState.STA);
                _thread.Start();
                started.WaitOne();
            }
        }

        private void Loop(ManualResetEvent started)
        {
            _current = this;
            try
            {
                var control = new Control();
                IntPtr handle = control.Handle;
                _messageLoop = control;
            }
            catch (TypeInitializationException e)
            {
                // No display for WinForms (Mono without X): run the queue without a message loop.
                Log.Verbose("StaThread ", _name, " runs without a message loop: ", e.InnerException != null ? e.InnerException.Message : e.Message);
            }
            started.Set();
            if (_messageLoop != null)
            {
                RunQueued();
                Application.Run();
            }
            else
            {
                while (true)
                {
                    _queued.WaitOne();
                    RunQueued();
                }
            }
        }

        private void RunQueued()
        {
            while (true)
            {
                TaskState state;
                lock (_queue)
                {
                    if (_queue.Count == 0)
                    {
                        return;
                    }
                    state = _queue.Dequeue();
                }
                state.Execute();
            }
        }

        private class LateWorker : ILateWorker
        {
            private readonly StaThread _thread;
            private readonly string _name;
            private readonly int _delay;
            private readonly Dictionary<string, int> _generation = new Dictionary<string, int>();

            internal LateWorker(StaThread thread, string name, int delay)
            {
                _thread = thread;
                _name = name;
                _delay = delay;
            }

            public void DoLater(Task task, string key)
            {
                int generation;
                lock (_generation)
                {
                    _generation.TryGetValue(key ?? "", out generation);
                    _generation[key ?? ""] = ++generation;
                }
                _thread.BeginRun((state, args) =>
                {
                    lock (_generation)
                    {
                        if (_generation[key ?? ""] != generation)
                        {
                            return; // a later DoLater with this key replaced it
                        }
                    }
                    task(state, args);
                }, _delay, _name + ": " + key);
            }
        }
    }

    public static class StaThreadExtensions
    {
        /// <summary>The background thread of the named service: work for one service runs one piece after another.</summary>
        public static StaThread FetchThread(this string name)
        {
            return StaThread.Fetch(name);
        }
    }
}
