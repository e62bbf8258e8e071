/*
 * Drives CEF's message loop from outside when CEF runs with an external message pump. A timer
 * firing about every 33 ms, and any immediate pump request from CEF, each queue
 * Cef.DoMessageLoopWork onto the task scheduler passed in. Settings.Init passes the scheduler of
 * the thread that called it.
 */
using CefSharp;
using System;
using System.Threading.Tasks;
using System.Windows.Threading;

namespace dramevel.nw.nwbc.browser.chromium.Handler
{
    public class BrowserProcessHandler : IBrowserProcessHandler, IDisposable
    {

        private System.Timers.Timer _timer;        
        private readonly TaskFactory _factory;
        /// <summary>
        /// Intervals in milliseconds: 16 ms is about 60 ticks a second and 33 ms about 30.
        /// </summary>
        protected const int SixtyTimesPerSecond = 16;
        protected const int ThirtyTimesPerSecond = 33;

        public BrowserProcessHandler(TaskScheduler scheduler)
        {
            _factory = new TaskFactory(scheduler);

            _timer = new System.Timers.Timer
            {
                Interval = ThirtyTimesPerSecond,
                AutoReset = true
            };
            _timer.Start();
            _timer.Elapsed += TimerTick;
        }

        private void TimerTick(object sender, EventArgs e)
        {
            // Elapsed is raised on a thread-pool thread, so the work is handed to _factory to run
            // on the scheduler's thread.
            _factory.StartNew(() => Cef.DoMessageLoopWork());
        }

        public void OnScheduleMessagePumpWork(long delay)
        {
            // Only immediate requests (delay 0 or less) pump here. Positive delays are left to the
            // next timer tick, at most about 33 ms later.
            if (delay <= 0)
            {
                _factory.StartNew(() => Cef.DoMessageLoopWork());
            }
        }

        public void OnContextInitialized()
        {
        }

        public void Dispose()
        {
            if (_timer != null)
            {
                _timer.Stop();
                _timer.Dispose();
                _timer = null;
            }
        }
    }
}
