using System.Windows;
using System.Windows.Media;

namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerControls
{
    internal abstract class GraphConnector
    {
        private GraphNodeInfo _startnode;
        private GraphNodeInfo _endnode;

        /// <summary>
        /// Start node. Child/Parent relation depends on whether it is a child/parent connector 
        /// </summary>
        protected GraphNodeInfo StartNode => _startnode;

        /// <summary>
        /// End node. Child/Parent relation depends on whether it is a child/parent connector 
        /// </summary>
        protected GraphNodeInfo EndNode => _endnode;

        /// <summary>
        /// Gets or sets the pen that is used to draw the line
        /// </summary>
        protected Pen LinePen { get; set; }

        /// <summary>
        /// Gets or sets the brush that is used to draw the ends of the line
        /// </summary>
        protected Brush PlugBrush { get; set; }

        protected GraphConnector(GraphNodeInfo startNode, GraphNodeInfo endnode)
        {
            _startnode = startNode;
            _endnode = endnode;
        }

        /// <summary>
        /// Draws the line
        /// </summary>
        /// <param name="drawingContext">The drawing context</param>
        /// <returns><c>true</c> if the line was drawn successfully; otherwise <c>false</c></returns>
        public virtual bool Draw(DrawingContext drawingContext)
        {
            // Nothing is drawn if either end node is hidden. Subclasses draw only when this
            // returns true.
            if (this._startnode.Node.Visibility != Visibility.Visible || this._endnode.Node.Visibility != Visibility.Visible)
            {
                return false;
            }

            return true;
        }
    }

    internal class ChildGraphConnector : GraphConnector
    {
        public ChildGraphConnector(GraphNodeInfo startNode, GraphNodeInfo endnode)
            : base(startNode, endnode)
        {
            this.LinePen = (Pen)Application.Current.TryFindResource("ChildConnectionPen");
            this.PlugBrush = (Brush)Application.Current.TryFindResource("ChildPlugBrush");
        }

        internal GraphNodeInfo Child => this.EndNode;

        public override bool Draw(DrawingContext drawingContext)
        {
            if (!base.Draw(drawingContext))
            {
                return false;
            }

            // The line ends 10 units below the end node's bottom center and starts 20 units above
            // the start node's top center, so the plugs sit just outside the nodes.
            Point endPoint = new Point(this.EndNode.BottomCenter.X, EndNode.BottomCenter.Y + 10);
            Point startPoint = new Point(this.StartNode.TopCenter.X, this.StartNode.TopCenter.Y - 20);
            
            drawingContext.DrawGeometry(null, this.LinePen, this.CreateBezierline(startPoint, endPoint));
            drawingContext.DrawEllipse(this.PlugBrush, null, endPoint, null, 5, null, 5, null);
            // Several children can share one parent. The flag makes the parent's outgoing plug get
            // drawn only once per render, and Graph clears it on each arrange.
            if (!this.StartNode.Node.OutPlugDrawn) 
            {
                drawingContext.DrawEllipse(this.PlugBrush, null, startPoint, null, 5, null, 5, null);
                this.StartNode.Node.OutPlugDrawn = true;
            }

            return true;
        }

        private Geometry CreateBezierline(Point startPoint, Point endPoint)
        {
            #region Create bezier line with predefined tangent_constants

            // distance text: tangent_constantX * horizontal distance of connected nodes, tangent_constantY * vertical distance of connected nodes
            double tangent_constantX = endPoint.X - startPoint.X;
            // Positive when the start node lies below the end node, which is the case for child
            // connectors.
            double tangent_constantY = startPoint.Y - endPoint.Y;
            // divide by predefined constants to create lines starting and ending tangent to start and end node
            tangent_constantX /= 6;
            // Example: a start at (100, 300) and an end at (160, 200) give offsets of 10 and 25,
            // so the control points are (110, 225) and (150, 275).
            tangent_constantY /= 4;

            PathGeometry line = new PathGeometry();
            PathFigureCollection pathFigureCollection = new PathFigureCollection();
            PathFigure pathFigure = new PathFigure();
            pathFigure.StartPoint = startPoint;
            PathSegmentCollection pathSegmentCollection = new PathSegmentCollection();

            // Each control point mixes the X of one end with the Y of the other, which bends the
            // curve into an S-shape between the two nodes.
            BezierSegment bezier = new BezierSegment(
                point1: new Point(startPoint.X + tangent_constantX, endPoint.Y + tangent_constantY),
                point2: new Point(endPoint.X - tangent_constantX, startPoint.Y - tangent_constantY),
                point3: endPoint,
                isStroked: true);
            pathSegmentCollection.Insert(0, bezier);
            pathFigure.Segments = pathSegmentCollection;
            pathFigureCollection.Insert(0, pathFigure);
            line.Figures = pathFigureCollection;

            #endregion

            return line;
        }
    }
}
