// Stand-in for the SVG rendering library "SVGImage" (SVGImage.SVG.SVGRender), written from what the shell calls:
// LoadDrawing(stream or reader) gives a DrawingGroup and SVG gives the document's view box and size. It draws the
// plain shapes of an SVG (rect, circle, ellipse, line, polygon, polyline, path) with their fill and stroke colours;
// gradients, text, styles sheets and transforms are not drawn.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using System.Xml.Linq;

namespace SVGImage.SVG
{
    /// <summary>The root of a loaded SVG: its view box and its size (when given).</summary>
    public class SVG
    {
        public Rect? ViewBox { get; internal set; }

        public Size? Size { get; internal set; }
    }

    public class SVGRender
    {
        public SVG SVG { get; private set; }

        public DrawingGroup LoadDrawing(Stream stream)
        {
            return Load(XDocument.Load(stream));
        }

        public DrawingGroup LoadDrawing(TextReader reader)
        {
            return Load(XDocument.Load(reader));
        }

        private DrawingGroup Load(XDocument document)
        {
            XElement root = document.Root;
            SVG = new SVG();
            double[] viewBox = Numbers((string)root.Attribute("viewBox"));
            if (viewBox.Length == 4)
            {
                SVG.ViewBox = new Rect(viewBox[0], viewBox[1], viewBox[2], viewBox[3]);
            }
            double width = Length(root, "width"), height = Length(root, "height");
            if (width > 0 && height > 0)
            {
                SVG.Size = new Size(width, height);
            }
            var group = new DrawingGroup();
            foreach (XElement element in root.Descendants())
            {
                Geometry geometry = ToGeometry(element);
                if (geometry == null)
                {
                    continue;
                }
                Brush fill = Paint(element, "fill", Brushes.Black);
                Brush stroke = Paint(element, "stroke", null);
                // Widths below 1, zero among them, are drawn as 1, where SVG does not draw a
                // zero-width stroke at all.
                Pen pen = stroke == null ? null : new Pen(stroke, Math.Max(Length(element, "stroke-width"), 1));
                group.Children.Add(new GeometryDrawing(fill, pen, geometry));
            }
            return group;
        }

        private static Geometry ToGeometry(XElement e)
        {
            switch (e.Name.LocalName)
            {
                case "rect":
                    return new RectangleGeometry(new Rect(Length(e, "x"), Length(e, "y"), Length(e, "width"), Length(e, "height")), Length(e, "rx"), Length(e, "ry"));
                case "circle":
                    return new EllipseGeometry(new Point(Length(e, "cx"), Length(e, "cy")), Length(e, "r"), Length(e, "r"));
                case "ellipse":
                    return new EllipseGeometry(new Point(Length(e, "cx"), Length(e, "cy")), Length(e, "rx"), Length(e, "ry"));
                case "line":
                    return new LineGeometry(new Point(Length(e, "x1"), Length(e, "y1")), new Point(Length(e, "x2"), Length(e, "y2")));
                case "polygon":
                case "polyline":
                    double[] p = Numbers((string)e.Attribute("points"));
                    if (p.Length < 4)
                    {
                        return null;
                    }
                    var figure = new PathFigure { StartPoint = new Point(p[0], p[1]), IsClosed = e.Name.LocalName == "polygon" };
                    for (int i = 2; i + 1 < p.Length; i += 2)
                    {
                        figure.Segments.Add(new LineSegment(new Point(p[i], p[i + 1]), true));
                    }
                    return new PathGeometry(new[] { figure });
                case "path":
                    string d = (string)e.Attribute("d");
                    return string.IsNullOrWhiteSpace(d) ? null : Geometry.Parse(d);
                default:
                    return null;
            }
        }

        private static Brush Paint(XElement e, string name, Brush inherited)
        {
            string value = (string)e.Attribute(name);
            // Fill and stroke are inherited only through a chain of g parents, so a colour set on
            // the svg root or another container is not used, unlike SVG, where they inherit from
            // any ancestor.
            if (value == null && e.Parent != null && e.Parent.Name.LocalName == "g")
            {
                return Paint(e.Parent, name, inherited);
            }
            if (value == null)
            {
                return inherited;
            }
            if (value == "none")
            {
                return null;
            }
            try
            {
                return new SolidColorBrush((Color)ColorConverter.ConvertFromString(value));
            }
            catch (FormatException)
            {
                return inherited;
            }
        }

        private static double Length(XElement e, string name)
        {
            double[] n = Numbers(((string)e.Attribute(name) ?? "").Replace("px", ""));
            return n.Length > 0 ? n[0] : 0;
        }

        private static double[] Numbers(string text)
        {
            if (string.IsNullOrWhiteSpace(text))
            {
                return new double[0];
            }
            double parsed;
            return text.Split(new[] { ' ', ',', '\t', '\n', '\r' }, StringSplitOptions.RemoveEmptyEntries)
                       .Select(s => double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out parsed) ? parsed : double.NaN)
                       .Where(v => !double.IsNaN(v)).ToArray();
        }
    }
}
