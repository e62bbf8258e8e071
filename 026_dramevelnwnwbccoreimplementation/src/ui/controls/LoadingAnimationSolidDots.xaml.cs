/*
 * Plays and stops the loading storyboard taken from the control's resources. Each start or stop
 * goes through a one-shot DispatcherTimer on the dispatcher captured at construction. Play and
 * Stop change the IsPLaying flag at once, while the storyboard call itself runs on the timer tick
 * about a millisecond later, at Render priority. When the storyboard resource was not found, both
 * methods do nothing and the flag stays false.
 */
using dramevel.nw.nwbc.util.trace;
using System;
using System.Windows.Media.Animation;
using System.Windows.Threading;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Interaction logic for LoadingAnimationSolidDots.xaml
    /// </summary>
    public partial class LoadingAnimationSolidDots : LoadingAnimationControl
    {
        private Storyboard _animation;
        /// <summary>
        /// Taken in the constructor, so the timer callbacks run on the dispatcher of the thread
        /// that created the control.
        /// </summary>
        private Dispatcher _dispatcher;
        private bool _isPlaying;

        public LoadingAnimationSolidDots()
        {
            InitializeComponent();
            // This is null when the resource is missing or is not a Storyboard, and then Play and
            // Stop do nothing.
            this._animation = Resources["LoadingNavigationStoryBoard"] as Storyboard;
            this._dispatcher = Dispatcher.CurrentDispatcher;
            this._isPlaying = false;
        }

        public override bool IsPLaying
        {
            get { return _isPlaying; }
        }

        public override void Stop()
        {
            if (null != this._animation)
            {
                // The handler stops the storyboard and then stops its own timer, so the timer
                // fires once. It logs a warning if the timer was not running, or is still running
                // after Stop.
                DispatcherTimer stopTimer = new DispatcherTimer(TimeSpan.FromMilliseconds(1), DispatcherPriority.Render, (sender, args) =>
                {
                    _animation.Stop();

                    DispatcherTimer timer = sender as DispatcherTimer;
                    if (timer.IsEnabled)
                    {
                        timer.Stop();
                        if (timer.IsEnabled)
                        {
                            Log.Warn("Unexpected: timer should be disabled after stop");
                        }
                    }
                    else
                    {
                        Log.Warn("timer is not enabled");
                    }
                }, this._dispatcher);
                stopTimer.Start();
                // The flag changes before the storyboard actually stops, so IsPLaying reports the
                // requested state rather than the current one.
                this._isPlaying = false;
            }

        }

        public override void Play()
        {
            if (null != this._animation)
            {
                // Begin is deferred to the timer tick on the captured dispatcher, the same way
                // Stop defers its storyboard call.
                DispatcherTimer delayPlayTimer = new DispatcherTimer(TimeSpan.FromMilliseconds(1), DispatcherPriority.Render, (sender, args) =>
                {
                    _animation.Begin();

                    DispatcherTimer timer = sender as DispatcherTimer;
                    if (timer.IsEnabled)
                    {
                        timer.Stop();
                        if (timer.IsEnabled)
                        {
                            Log.Warn("Unexpected: timer should be disabled after stop");
                        }
                    }
                    else
                    {
                        Log.Warn("timer is not enabled");
                    }
                }, this._dispatcher);
                delayPlayTimer.Start();
                // Set before Begin has run, as in Stop.
                this._isPlaying = true;
            }
        }
    }
}
