/*
 * Wraps the "LoadingAnimationBoard" storyboard from the control's resources. Play and Stop never
 * touch the storyboard directly: each schedules a one-shot timer on the dispatcher captured at
 * construction, and that timer's tick begins or stops the storyboard. The playing flag changes
 * when the call is made, not when the tick runs.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using dramevel.nw.nwbc.util.trace;
using System.Windows.Threading;
using System;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Interaction logic for LoadingAnimationForBelizeSingle.xaml
    /// </summary>
    public partial class LoadingAnimationForBelizeSingle : UserControl
    {
        /// <summary>
        /// Null when the resource lookup fails; Play and Stop then do nothing, and IsPLaying stays
        /// false.
        /// </summary>
        Storyboard _animation = null;
        Dispatcher _dispatcher = null;
        bool _isPlaying = false;

        public LoadingAnimationForBelizeSingle()
        {
            InitializeComponent();


            _animation = this.Resources["LoadingAnimationBoard"] as Storyboard;
            // Captured here so the timer ticks run on the thread that built this control, which
            // owns the storyboard.
            _dispatcher = Dispatcher.CurrentDispatcher;
            _isPlaying = false;
        }


        public bool IsPLaying { get { return _isPlaying; } }


        public void Stop()
        {
            if (_animation != null)
            {
                // A 1 ms timer at Render priority on the captured dispatcher; its tick stops the
                // storyboard and then stops the timer itself, so it fires only once.
                var delayTimer = new DispatcherTimer(TimeSpan.FromMilliseconds(1), DispatcherPriority.Render,
                delegate(object sender, EventArgs args)
                {
                   _animation.Stop();
                    // workaround the case that storyboard stop doesn't work but its status changes to stopped state.
                    DispatcherTimer timer = sender as DispatcherTimer;
                    if (timer.IsEnabled)
                    {
                        timer.Stop();
                        if (timer.IsEnabled) Log.Warn("Unexpected: timer should be disabled after stop");
                    }
                    else
                    {
                        Log.Warn("timer is not enabled"); 
                    }

                }, _dispatcher);

                delayTimer.Start();
                // Set right away, before the tick has actually stopped the storyboard.
                _isPlaying = false;
            }
        }


        public void Play()
        {
            if (_animation != null)
            {
                // Same one-shot timer pattern as Stop, but the tick calls Begin instead.
                var delayTimer = new DispatcherTimer(TimeSpan.FromMilliseconds(1), DispatcherPriority.Render,
                delegate(object sender, EventArgs args)
                {
                    _animation.Begin();

                    DispatcherTimer timer = sender as DispatcherTimer;
                    if (timer.IsEnabled)
                    {
                        timer.Stop();
                        if (timer.IsEnabled) Log.Warn("Unexpected: timer should be disabled after stop");
                    }
                    else
                    {
                        Log.Warn("timer is not enabled");
                    }
                }, _dispatcher);

                delayTimer.Start();
                _isPlaying = true;
            }
        }
    }
}
