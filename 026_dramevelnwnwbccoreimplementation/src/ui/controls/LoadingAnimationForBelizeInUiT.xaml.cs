using System;
using System.Windows;
using System.Windows.Media;
using System.Windows.Controls;
using System.Threading;
using dramevel.nw.nwbc.util.trace;
using System.Windows.Threading;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util.config;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Interaction logic for LoadingAnimationForBelizeInUiT.xaml
    /// </summary>
    public partial class LoadingAnimationForBelizeInUiT : UserControl, IDisposable
    {
        private readonly AutoResetEvent _threadInitializedEvent = new AutoResetEvent(false);
        object _lock = new object();

        // whether to show loading animation
        bool ShowAnimation = ConfigManager.Instance.ReadValue<bool>(ConfigEntry.DisplayLoadingAnimation);

        private AnimationMode _visualizationMode;

        private UserControl _loadingAnimation = null;

        private bool _isPlaying = false;

        public AnimationMode VisualizationMode
        {
            get { return _visualizationMode; }
            set { _visualizationMode = value; }
        }


        public LoadingAnimationForBelizeInUiT()
        {
            InitializeComponent();

            // Visibility drives playback: becoming visible plays, becoming hidden stops.
            this.IsVisibleChanged += new DependencyPropertyChangedEventHandler(LoadingAnimation_IsVisibleChanged);

            this.Loaded += (a, b) =>
            {
                // Assumes the control sits inside a CanvasWindow; Ancestor's result is used
                // without a null check.
                CanvasWindow parentWindow = UiUtil.Ancestor<CanvasWindow>(this);
                
                // when parent window is closed, dispose animation thread
                parentWindow.Closed += (f, h) =>
                {
                    Dispose();
                };

                // create hostvisual which will be used in animation thread flush asyn for drawing visual
                HostVisual hostVisual = new HostVisual();

                // Start image animation task in UIT thread
                Thread T = new Thread(DoInImageAnimatorUiThread);
                // The WPF dispatcher and visuals on the new thread need a single-threaded
                // apartment.
                T.SetApartmentState(ApartmentState.STA); //needs to be STA or throws exception
                T.Name = "LoadingAnimationForBelize";
                // Background so an unshut animation thread does not keep the process alive.
                T.IsBackground = true;
                T.Priority = ThreadPriority.BelowNormal;
                T.Start(hostVisual);
                // Blocks until the thread has built its visual tree, so _loadingAnimation is set
                // before Play can reach internalPlay.
                _threadInitializedEvent.WaitOne();

                // set hostvisual
                _visualWrapper.Child = hostVisual;

                // The wrapper may load after this point; a Play requested before then is replayed
                // from its Loaded handler.
                _visualWrapper.Loaded += _visualWrapper_Loaded;

                // Play may have been called before the animation existed; it only recorded
                // _isPlaying, so start now.
                if (_isPlaying)
                {
                    internalPlay();
                }

            };
        }

        void _visualWrapper_Loaded(object sender, RoutedEventArgs e)
        {
            if (_isPlaying)
            {
                internalPlay();
            }

        }

        /// <summary>
        /// event handler for IsVisibleChanged for Loading Animation
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void LoadingAnimation_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Only this control's own visibility changes count.
            if (sender == this)
            {
                if (e.NewValue.Equals(true))
                {
                    Play();
                }
                else
                {
                    Stop();
                }
            }
        }


        private void DoInImageAnimatorUiThread(object arg)
        {
           using (new Footprint())
            {
                HostVisual hostVisual = (HostVisual)arg;
                // Links the visual tree built on this thread to the HostVisual shown in the main
                // window's tree.
                VisualTargetPresentationSource vPresentationSource =
                    new VisualTargetPresentationSource(hostVisual);
                vPresentationSource.RootVisual = CreateImagePort();
                // signal the created thread has been initialized
                _threadInitializedEvent.Set(); 
                // start the message loop
                Dispatcher.Run();
            }
        }


        /// <summary>
        /// Runs on the animation thread but reads ActualWidth/ActualHeight of this control, so the
        /// scale depends on its size when Loaded fired.
        /// </summary>
        private FrameworkElement CreateImagePort()
        {
            // load loading animation
            if (_visualizationMode == AnimationMode.Single)
            {
                _loadingAnimation = new LoadingAnimationForBelizeSingle();
                // scale according to control size
                double wFactor = ActualWidth / 32;
                double hFactor = ActualHeight / 32;
                _loadingAnimation.LayoutTransform = new ScaleTransform(wFactor, hFactor);
            }
            else
            {
                _loadingAnimation = new LoadingAnimationForBelize(); 
                // scale according to control size
                double wFactor = ActualWidth / 220;
                double hFactor = ActualHeight / 80;
                _loadingAnimation.LayoutTransform = new ScaleTransform(wFactor, hFactor);
               
            }

            return _loadingAnimation;
        }


        /// <summary>
        /// control animation to play
        /// </summary>
        public void Play()
        {
            // The configuration flag turns all playback off; Stop still runs.
            if (ShowAnimation == false) return;

            if (_loadingAnimation == null)
            {
                _isPlaying = true;
            }
            else
            {
                // Recorded also here, so a wrapper that loads again after this replays it.
                _isPlaying = true;
                internalPlay();
            }
        }

        private void internalPlay()
        {
            using (new Footprint())
            {
                if (_visualizationMode == AnimationMode.Single)
                {
                    LoadingAnimationForBelizeSingle loadingAnimationSingle = _loadingAnimation as LoadingAnimationForBelizeSingle;

                    // when animation host visual is loaded but invisible and animation is not playing
                    if (_visualWrapper.IsLoaded && !_visualWrapper.IsVisible && !loadingAnimationSingle.IsPLaying)
                    {
                        _visualWrapper.Visibility = Visibility.Visible;

                        loadingAnimationSingle.Play();

                        // Flags navigation only when playback actually starts; Stop clears it.
                        App.Current.IsNavigating = true;
                    }
                }
                else if (_visualizationMode == AnimationMode.Triple)
                {
                    LoadingAnimationForBelize loadingAnimationTriple = _loadingAnimation as LoadingAnimationForBelize;

                    // when animation host visual is loaded but invisible and animation is not playing
                    if (_visualWrapper.IsLoaded && !_visualWrapper.IsVisible && !loadingAnimationTriple.IsPLaying)
                    {
                        _visualWrapper.Visibility = Visibility.Visible;

                        loadingAnimationTriple.Play();

                        App.Current.IsNavigating = true;
                    }
                }
            }
        }

        /// <summary>
        /// control animaiton to stop
        /// </summary>
        public void Stop()
        {
            using (new Footprint())
            {
                _isPlaying = false;

                // Stops only if the wrapper is loaded and visible, so Stop is a no-op when already
                // hidden.
                if (_visualWrapper.IsLoaded && _visualWrapper.Visibility == Visibility.Visible)
                {
                    _visualWrapper.Visibility = System.Windows.Visibility.Hidden;

                    if (VisualizationMode == AnimationMode.Single)
                    {
                        (_loadingAnimation as LoadingAnimationForBelizeSingle).Stop();
                    }
                    else if (VisualizationMode == AnimationMode.Triple)
                    {
                        (_loadingAnimation as LoadingAnimationForBelize).Stop();
                    }

                    App.Current.IsNavigating = false;
                }
            }
        }


        /// <summary>
        /// called when parent window is closed, the animation ui thread will be also shutdown
        /// it will trigger potential animation's storyboard ending event.
        /// </summary>
        public void Dispose()
        {
            using (new Footprint())
            {
                Stop();
                // Ends the animation thread's Dispatcher.Run loop, letting the thread exit;
                // _loadingAnimation belongs to that thread.
                _loadingAnimation.Dispatcher.InvokeShutdown();
            }
        }
    }
}
