/*
 * Renders a progress indicator as an image: setting AnimationProgress rebuilds Source as a filled
 * ring segment that runs clockwise from the top to that angle in degrees. BuildSnake has Refine
 * split the angle range, traces the outer edge forward and the inner edge back through
 * CreatePoint, and draws the result over a transparent square. Thickness and Fill are read only
 * during that rebuild, so changing either alone leaves the current image unchanged.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Draws a round progress indicator for xml downloads.
    /// </summary>
    class DownloadAnimation : System.Windows.Controls.Image
    {
        public double AnimationProgress
        {
            get { return (double)GetValue(AnimationProgressProperty); }
            set { SetValue(AnimationProgressProperty, value); }             
        }
        public double Thickness
        {
            get { return (double)GetValue(ThicknessProperty); }
            set { SetValue(ThicknessProperty, value); }
        }
        public System.Windows.Media.Brush Fill
        {
            get { return (System.Windows.Media.Brush)GetValue(FillProperty); }
            set { SetValue(FillProperty, value); }
        }

        /// <summary>
        /// Its change callback is the only trigger for a redraw, and the value is used directly as
        /// the end angle, so 360 closes the ring.
        /// </summary>
        public static readonly DependencyProperty AnimationProgressProperty = DependencyProperty.Register("AnimationProgress",
                                                                                                          typeof(double),
                                                                                                          typeof(DownloadAnimation),
                                                                                                          new UIPropertyMetadata(0.0, AnimationProgressChanged));

        /// <summary>
        /// Ring width subtracted from the outer radius 15, so the default 4 gives an inner radius
        /// of 11.
        /// </summary>
        public static readonly DependencyProperty ThicknessProperty = DependencyProperty.Register("Thickness",
                                                                                                  typeof(double),
                                                                                                  typeof(DownloadAnimation),
                                                                                                  new UIPropertyMetadata(4.0));

        public static readonly DependencyProperty FillProperty = DependencyProperty.Register("Fill",
                                                                                             typeof(Brush),
                                                                                             typeof(DownloadAnimation),
                                                                                             new UIPropertyMetadata(Brushes.Black));

        private static void AnimationProgressChanged(DependencyObject sender, DependencyPropertyChangedEventArgs ev)
        {
            // The callback is static, so the sender is cast back and any other type is ignored.
            var canvas = sender as DownloadAnimation;
            if (canvas != null)
            {
                canvas.Source = canvas.BuildSnake(0, canvas.AnimationProgress, filled: true);
            }
        }

        /// <summary>
        /// Builds a new DrawingImage on each call; filled sets whether the figure is filled, and
        /// its inverse sets whether joins are smooth.
        /// </summary>
        System.Windows.Media.DrawingImage BuildSnake(double startDegrees, double endDegrees, double maxStepDegrees = 10.0, bool filled = true)
        {
            var rectFilled = !filled;

            // for the xml download we just want to show an animation that the progress is still ongoing
            //    but we don't know what it implies for the length of the download
            // so we only implement an endless spinning wheel

            // build the transparent background
            var drg = new GeometryDrawing(Brushes.Transparent, new Pen(Brushes.Transparent, 0),
                            new RectangleGeometry(new Rect(new System.Windows.Point(-15, -15), new System.Windows.Point(15, 15))));

            var geom = new StreamGeometry();
            using (var ctx = geom.Open())
            {
                var arcs = new List<double>();
                arcs.Add(startDegrees);
                arcs.Add(endDegrees);

                // Afterwards arcs runs from start to end in equal steps of at most maxStepDegrees;
                // for 0 to 90 it holds 17 angles 5.625 degrees apart.
                Refine(arcs, maxStepDegrees);

                // first pass at drawing
                ctx.BeginFigure(CreatePoint(arcs[0], 15), isFilled: filled, isClosed: true);

                for (var i = 1; i < arcs.Count; i++)
                {
                    ctx.LineTo(CreatePoint(arcs[i], 15), isSmoothJoin: rectFilled, isStroked: false);
                }
                // The inner edge is walked backwards so the outline does not cross itself, and
                // closing the figure joins the last inner point to the first outer one.
                for (var i = arcs.Count - 1; i >= 0; --i)
                {
                    ctx.LineTo(CreatePoint(arcs[i], 15 - Thickness), isSmoothJoin: rectFilled, isStroked: false);
                }
            }

            // The transparent square spanning -15 to 15 goes first, so the image bounds stay 30 by
            // 30 and centred whatever the arc length.
            var dg = new DrawingGroup();
            dg.Children.Add(drg);
            dg.Children.Add(new GeometryDrawing(Fill, new Pen(Fill, 0), geom));

            return new DrawingImage(dg);    // this is the image we will use as our foundation
        }

        /// <summary>
        /// Halves every gap recursively until the first gap is at most maxStepDegrees. A zero or
        /// negative range returns at once, leaving only the two end angles. Example: 0 to 30
        /// becomes 0, 15, 30 and then 0, 7.5, 15, 22.5, 30.
        /// </summary>
        private void Refine(List<double> arcs, double maxStepDegrees)
        {
            var step = arcs[1] - arcs[0];
            if (step <= maxStepDegrees)
                return;

            var newArcs = new List<double>();
            for (var i = 0; i < arcs.Count - 1; ++i)
            {
                newArcs.Add(arcs[i]);
                newArcs.Add(arcs[i] + step * 0.5);
            }
            newArcs.Add(arcs[arcs.Count - 1]);
            Refine(newArcs, maxStepDegrees);
            arcs.Clear();
            arcs.AddRange(newArcs);
        }

        /// <summary>
        /// Subtracting 90 puts 0 degrees at the top, and because the y axis points down, angles
        /// grow clockwise: at radius 15, 0 gives (0, -15) and 90 gives (15, 0).
        /// </summary>
        System.Windows.Point CreatePoint(double arc, double radius)
        {
            arc = (arc - 90) * Math.PI / 180;
            return new System.Windows.Point(radius * Math.Cos(arc), radius * Math.Sin(arc));
        }
    }
}
