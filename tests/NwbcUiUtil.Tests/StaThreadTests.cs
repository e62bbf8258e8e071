/*
 * Exercises StaThread: Run blocks and returns the delegate's result from the worker thread, while
 * BeginRun queues work and returns a TaskState. Exceptions thrown in a task come back to the
 * caller. Late workers let repeated requests run once, and threads can call each other back
 * without locking up. Each test creates its own thread.
 */
using System;
using System.Threading;
using dramevel.nw.nwbc.uiutil.api;
using Xunit;

namespace NwbcUiUtil.Tests
{
    public class StaThreadTests
    {
        [Fact]
        public void RunExecutesOnTheThreadAndGivesTheResult()
        {
            var thread = new StaThread("Test");
            // The delegate checks that it runs on the worker thread and returns its apartment
            // state. The test thread itself is not the worker, as the assertion below shows.
            object result = thread.Run((state, args) => thread.IsSameThread() ? Thread.CurrentThread.GetApartmentState().ToString() : "other");
            Assert.Equal("STA", result);
            Assert.False(thread.IsSameThread());
        }

        [Fact]
        public void BeginRunQueuesInOrderAndRaisesFinished()
        {
            var thread = new StaThread("Test");
            var order = new System.Collections.Generic.List<int>();
            var finished = new ManualResetEvent(false);
            // This task gets the extra arguments 100 and "later". The task queued next without
            // them still runs first, giving the order 1 then 2.
            TaskState late = thread.BeginRun((state, args) => order.Add(2), 100, "later");
            thread.BeginRun(new Task((state, args) => order.Add(1)));
            late.Finished += (sender, e) => finished.Set();
            Assert.True(finished.WaitOne(5000));
            Assert.True(late.IsFinished);
            Assert.Equal(new[] { 1, 2 }, order);
        }

        [Fact]
        public void ResultGivesBackTheTaskException()
        {
            var thread = new StaThread("Test");
            // The exception thrown inside the task is rethrown when Result is read, and it is also
            // rethrown directly from Run.
            TaskState state = thread.BeginRun(new TaskWithFutureResult((s, a) => { throw new TaskInterruptedException(); }));
            Assert.Throws<TaskInterruptedException>(() => state.Result);
            Assert.Throws<TaskInterruptedException>(() => thread.Run((s, a) => { throw new TaskInterruptedException(); }));
        }

        [Fact]
        public void LateWorkerRunsOnlyTheLastRequestPerKey()
        {
            var thread = new StaThread("Test");
            int runs = 0, otherRuns = 0;
            // Five requests with the same key and title within the 100 ms window produce a single
            // run. The request with another title runs once on its own.
            for (int i = 0; i < 5; i++)
            {
                thread.GetLateWorker("worker", 100).DoLater((s, a) => Interlocked.Increment(ref runs), "title");
            }
            thread.GetLateWorker("worker", 100).DoLater((s, a) => Interlocked.Increment(ref otherRuns), "other");
            // Sleeping long enough lets both delayed requests fire before the counts are read.
            Thread.Sleep(1000);
            Assert.Equal(1, runs);
            Assert.Equal(1, otherRuns);
        }

        [Fact]
        public void RunBetweenTwoThreadsThatCallEachOtherBackDoesNotDeadlock()
        {
            var a = new StaThread("A");
            var b = new StaThread("B");
            // A waits in Run for B, and B calls back into A. The result "back" shows that A serves
            // the nested call while it is blocked.
            Assert.Equal("back", a.Run((s, x) => b.Run((s2, x2) => a.Run((s3, x3) => "back"))));
        }

        [Fact]
        public void IdleWaitRunsTheWorkQueuedOnTheWaitingThread()
        {
            var thread = new StaThread("Test");
            // The queued task targets the thread that is currently busy, so it can only finish if
            // IdleWaitUntilFinished runs queued work while waiting. The counter gives up after 40
            // checks so the test cannot hang.
            object done = thread.Run((s, a) =>
            {
                TaskState queued = thread.BeginRun((s2, a2) => { });
                int ticks = 0;
                queued.IdleWaitUntilFinished(() => queued.IsFinished || ++ticks > 40);
                return queued.IsFinished;
            });
            Assert.Equal(true, done);
        }
    }
}
