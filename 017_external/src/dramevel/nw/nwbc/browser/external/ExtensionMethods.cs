using dramevel.nw.nwbc.util.win32;
using System;
using System.Windows.Forms;
using System.Windows.Threading;

namespace dramevel.nw.nwbc.browser.external
{
    public static class ExtensionMethods
    {
        /// <summary>Extension method to execute the given function synchronously with given timeout on the dispatcher thread</summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="dispatcher">The dispatcher to use</param>
        /// <param name="action">The action to execute</param>
        /// <param name="timeout">The max amount of time to wait for the action to complete</param>
        /// <param name="defaultResult">The default return value</param>
        /// <returns>The result of the method called or defaultResult</returns>
        public static T InvokeWithTimeout<T>(this Dispatcher dispatcher, Func<T> action, TimeSpan timeout, T defaultResult)
        {
            var result = dispatcher.InvokeAsync(action, DispatcherPriority.Send);
            // Blocks the calling thread for at most the timeout; a dispatcher busy or blocked on
            // this thread will hit the timeout.
            if (result.Wait(timeout) == DispatcherOperationStatus.Completed)
            {
                return result.Result;
            }
            // Abort only cancels an operation still queued; one already running keeps running, and
            // its result is dropped.
            result.Abort();
            return defaultResult;
        }

        /// <summary>
        /// Begins an asynchronous call to invoke the given function and timer to execute it after
        /// the specified time.  Will not wait for method completion.
        /// </summary>
        /// <param name="action">the function to invoke</param>
        /// <param name="millisToDelay">the number of milliseconds to delay before invoking the given timer</param>
        public static void BeginInvokeWithDelay(this Dispatcher dispatcher, Action action, int millisToDelay)
        {
            // Stopping first makes the timer fire once, and an exception from the action leaves it
            // stopped.
            EventHandler timerFunction = delegate (object sender, EventArgs args)
            {
                ((DispatcherTimer)sender).Stop();
                action();
            };

            // Passing the dispatcher makes the tick run on that dispatcher's thread, whatever
            // thread calls this.
            DispatcherTimer timer = new DispatcherTimer(
                TimeSpan.FromMilliseconds(millisToDelay),
                DispatcherPriority.Normal,
                timerFunction,
                dispatcher);

            timer.Start();
        }

        /// <summary>
        /// Null and empty both count as not set; whitespace counts as set.
        /// </summary>
        public static Boolean IsSet(this string s)
        {
            return s != null && s.Length > 0;
        }
        
        public static bool HasFocus(this Control control)
        {
            IntPtr focusedControl = Native.GetFocus();
            // Reading Handle creates the control's window if it has none yet.
            return focusedControl == control.Handle || Native.IsChild(control.Handle, focusedControl);
        }
    }
}
