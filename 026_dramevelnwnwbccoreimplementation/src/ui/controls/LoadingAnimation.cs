/*
 * Draws a busy indicator as a ring segment that grows clockwise from the top to a full ring, then
 * shrinks away, repeating every two seconds. A render-priority timer writes elapsed seconds modulo
 * 2 into AnimationProgress, and that property's change callback rebuilds the Image's Source.
 * StartAnimation records the start time before starting the timer; StopAnimation halts the timer
 * and leaves the last frame shown. Ring size follows ActualHeight and ring width follows
 * Thickness, both read again at every frame.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Threading;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// This class provides a circle snake animation.
    /// </summary>
    internal class LoadingAnimation : Image
    {
        /// <summary>Dependency property AnimationProgress</summary>
        public static readonly DependencyProperty AnimationProgressProperty = DependencyProperty.Register(
            "AnimationProgress", typeof(double), typeof(LoadingAnimation), new UIPropertyMetadata(
            0.0, AnimationProgressChanged));

        /// <summary>Dependency property Thickness</summary>
        public static readonly DependencyProperty ThicknessProperty = DependencyProperty.Register(
            "Thickness", typeof(double), typeof(LoadingAnimation), new UIPropertyMetadata(4d));

        /// <summary>Dependency property Fill</summary>
        public static readonly DependencyProperty FillProperty = DependencyProperty.Register(
            "Fill", typeof(Brush), typeof(LoadingAnimation), new UIPropertyMetadata(Brushes.Black));

        /// <summary>
        /// Fires about every 33 ms, roughly 30 frames per second, and does nothing until
        /// StartAnimation starts it.
        /// </summary>
        private DispatcherTimer _timer;
        protected int _startTicks;

        /// <summary>Gets or sets the animation progress.</summary>
        public double AnimationProgress
        {
            get { return (double)GetValue(AnimationProgressProperty); }
            set { SetValue(AnimationProgressProperty, value); }
        }
        /// <summary>Gets or sets the thickness.</summary>
        public double Thickness
        {
            get { return (double)GetValue(ThicknessProperty); }
            set { SetValue(ThicknessProperty, value); }
        }
        /// <summary>Gets or sets the fill color brush.</summary>
        public Brush Fill
        {
            get { return (Brush)GetValue(FillProperty); }
            set { SetValue(FillProperty, value); }
        }
        /// <summary>Gets the timer.</summary> 
        internal DispatcherTimer Timer { get { return _timer; } }

        /// <summary>Initializes a new instance of the <see cref="LoadingAnimation"/> class.</summary>
        public LoadingAnimation()
        {
            // to make animation smoother,  ( instead of Background priority )       
            _timer = new System.Windows.Threading.DispatcherTimer(DispatcherPriority.Render)
                {
                    Interval = TimeSpan.FromMilliseconds(33d)
                };
            _timer.Tick += (s, ev) =>
                {
                    // Example: 2500 ms after start gives 2.5 % 2.0 = 0.5, halfway through the
                    // growing phase.
                    AnimationProgress = ((Environment.TickCount - _startTicks) / 1000.0) % 2.0;
                };
        }


        /// <summary>Starts the animation.</summary>
        public void StartAnimation()
        {
            // Resetting the baseline first makes the first tick give a value near 0, so the cycle
            // restarts from an empty ring.
            _startTicks = Environment.TickCount;
            _timer.Start();
        }

        /// <summary>Stops the animation.</summary>
        public void StopAnimation()
        {
            _timer.Stop();
        }

        private static void AnimationProgressChanged(DependencyObject sender, DependencyPropertyChangedEventArgs ev)
        {
            var circle = sender as LoadingAnimation;
            // Below 1 is the growing phase, from 1 to 2 the shrinking phase, and the fraction maps
            // to 0..360 degrees. Example: 0.25 draws 0 to 90 degrees, while 1.25 draws 90 to 360.
            bool drawSnake = circle.AnimationProgress < 1;
            double progress = (circle.AnimationProgress % 1) * 360;

            if (drawSnake)
            {
                circle.Source = circle.BuildSnake(0, progress);
            }
            else
            {
                circle.Source = circle.BuildSnake(progress, 360);
            }
        }

        private DrawingImage BuildSnake(double startDegrees, double endDegrees, double maxStepDegrees = 15d, bool filled = true)
        {
            bool invert = !filled;
            // Half the height is the outer radius, and Thickness is taken inward from it.
            double radius = ActualHeight * 0.5;
            // A transparent square spanning -radius..radius fixes the drawing's bounds, so the
            // image keeps its size and position whatever part of the ring is drawn.
            var background = new GeometryDrawing(
                Brushes.Transparent, new Pen(Brushes.Transparent, 0),
                new RectangleGeometry(new Rect(new Point(-radius, -radius), new Point(radius, radius))));

            var sweep = new StreamGeometry();
            using (var context = sweep.Open())
            {
                var arcs = new System.Collections.Generic.List<double>();
                arcs.Add(startDegrees);
                arcs.Add(endDegrees);
                // Midpoints are inserted until neighbouring angles are at most maxStepDegrees
                // apart, so straight segments approximate the arc.
                Refine(arcs, maxStepDegrees);

                // With filled true the closed figure is filled and its segments are left
                // unstroked, since invert is false.
                context.BeginFigure(CreatePoint(arcs[0], radius), filled, true); //outer start point
                for (int i = 1; i < arcs.Count; i++)
                {
                    context.LineTo(CreatePoint(arcs[i], radius), invert, false); //outer rim
                }
                for (int i = arcs.Count - 1; i >= 0; i--)
                {
                    // Walking the inner rim backwards joins outer and inner edges into one outline
                    // that closes back to the start point.
                    context.LineTo(CreatePoint(arcs[i], radius - Thickness), invert, false); //inner rim
                }

            }


            var group = new DrawingGroup();
            group.Children.Add(background);
            group.Children.Add(new GeometryDrawing(Fill, new Pen(Fill, 0), sweep));
            return new DrawingImage(group);
        }

        private void Refine(System.Collections.Generic.List<double> arcs, double maxStepDegrees)
        {
            // The step is measured from the first two points only, so points must be evenly
            // spaced. Example: 0 to 90 with 15 gives steps 45, 22.5, then 11.25, ending with 9
            // points; equal start and end return at once.
            double diff = arcs[1] - arcs[0];
            if (diff <= maxStepDegrees)
            {
                return;
            }

            System.Collections.Generic.List<double> points = new System.Collections.Generic.List<double>();
            for (int i = 0; i < arcs.Count - 1; i++)
            {
                points.Add(arcs[i]);
                points.Add(arcs[i] + (diff * 0.5));
            }
            points.Add(arcs[arcs.Count - 1]);
            Refine(points, maxStepDegrees);
            arcs.Clear();
            arcs.AddRange(points);
        }

        private Point CreatePoint(double arc, double radius)
        {
            // Subtracting 90 puts 0 degrees at the top; with WPF's downward y axis larger angles
            // run clockwise. Example: 0 gives (0, -radius), 90 gives (radius, 0).
            arc = (arc - 90) * Math.PI / 180.0;
            return new Point(radius * Math.Cos(arc), radius * Math.Sin(arc));

        }
    }
}
