/*
 * Starts and stops the storyboard stored in this control's resources under
 * LoadingNavigationStoryBoard. Play and Stop do not touch the storyboard directly. Each one
 * schedules a one-shot DispatcherTimer on the dispatcher captured at construction, which calls
 * Begin or Stop at Render priority and then stops itself. IsPLaying reflects the last call made,
 * not the storyboard's actual state.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;

using dramevel.nw.nwbc.util.trace;
using System.Windows.Threading;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Interaction logic for LoadingAnimationForBelize.xaml
    /// </summary>
    public partial class LoadingAnimationForBelize : UserControl
    {
        private Storyboard _animation;
        private Dispatcher _dispatcher;
        private bool _isPlaying;

        public LoadingAnimationForBelize()
        {
            InitializeComponent();
            // If the resource is missing or is not a Storyboard, this is null, so Play and Stop do
            // nothing and IsPLaying stays false.
            _animation = this.Resources["LoadingNavigationStoryBoard"] as Storyboard;
            // The dispatcher of the constructing thread; both timers run their callbacks on it.
            _dispatcher = Dispatcher.CurrentDispatcher;
            _isPlaying = false;
        }

        public bool IsPLaying
        {
            get
            {
                return _isPlaying;
            }
        }

        /// <summary>
        /// Stop animation
        /// </summary>
        public void Stop()
        {
            if (_animation != null)
            {
                DispatcherTimer timer = new DispatcherTimer(
                    TimeSpan.FromMilliseconds(1), DispatcherPriority.Render, delegate(object sender, EventArgs args)
                    {
                        _animation.Stop();

                        // signal the timer to be finished
                        DispatcherTimer t = sender as DispatcherTimer;
                        // The timer should still be enabled on its first tick, and stopping it
                        // here makes the callback run only once. The warnings only log states that
                        // are not expected.
                        if (t.IsEnabled)
                        {
                            t.Stop();
                            if (t.IsEnabled)
                            {
                                Log.Warn("Unexpected: timer should be disabled after stop");
                            }
                        }
                        else
                        {
                            Log.Warn("timer is not enabled");
                        }
                    }, _dispatcher);
                timer.Start();
                // Set as soon as the timer is queued, before the storyboard has actually stopped.
                _isPlaying = false;
            }
        }

        /// <summary>
        /// Start animation
        /// </summary>
        public void Play()
        {
            if (_animation != null)
            {
                DispatcherTimer timer = new DispatcherTimer(
                    TimeSpan.FromMilliseconds(1), DispatcherPriority.Render, delegate(object sender, EventArgs args)
                    {
                        _animation.Begin();

                        // signal the timer to be finished
                        DispatcherTimer t = sender as DispatcherTimer;
                        if (t.IsEnabled)
                        {
                            t.Stop();
                            if (t.IsEnabled)
                            {
                                Log.Warn("Unexpected: timer should be disabled after stop");
                            }
                        }
                        else
                        {
                            Log.Warn("timer is not enabled");
                        }
                    }, _dispatcher);
                timer.Start();
                // Likewise set before Begin has run on the dispatcher.
                _isPlaying = true;
            }
        }
    }
}
