using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
  /// <summary>
  /// This is a replacement of WrapPanel. WrapPanel orders its children from left to right and then from top to bottom when it is in the horizontal orientation.
  /// In contrast, this SnappedWrapPanel thinks about the magnified size of its children, i.e., after scale transform, in deciding the order of them. The principle is:
  /// 1) consecutive children should not overlap after scale transform in the horizontal orientation; and 2) consecutive children should not overlap after scale
  /// transform in the vertical orientation. This class is suitable for scenarios like those when custom tile size is used on the initial screen.
  /// </summary>
  internal class SnappedWrapPanel : WrapPanel {

    /// <summary>
    /// Content arrangement.
    /// </summary>
    /// <param name="arrangeSize">The size that this Panel should use to arrange its Children.</param>
    protected override Size ArrangeOverride(Size arrangeSize) {

      // This must break lines exactly as MeasureOverride does, or children land outside the
      // measured area.
      double accumulatedWidth = 0;
      double accumulatedHeight = 0;
      double line_width = 0;
      double line_height = 0;
      bool isHorizontal = Orientation == Orientation.Horizontal;

      for (int i = 0; i < Children.Count; i++) {

        UIElement child = Children[i];
        Size desiredSize = child.DesiredSize;
        Size snappedDesiredSize = SnappedUtil.CeilingSize(desiredSize);

        Point pos;
        if (isHorizontal) {
          // Wraps when the next child would overflow the line. With width 100 and children of 41,
          // 31 and 35, the third starts a new line at the first line's height. A child wider than
          // the panel wraps without adding an empty line, because the line height is still 0, and
          // then overflows alone.
          if (line_width + snappedDesiredSize.Width > arrangeSize.Width) {
            accumulatedWidth = System.Math.Max(accumulatedWidth, line_width);
            line_width = 0;
            accumulatedHeight += line_height;
            line_height = 0;
          }
          pos = new Point(line_width, accumulatedHeight);
          line_width += snappedDesiredSize.Width;
          line_height = System.Math.Max(line_height, snappedDesiredSize.Height);
        } else {
          if (line_height + snappedDesiredSize.Height > arrangeSize.Height) {
            accumulatedHeight = System.Math.Max(accumulatedHeight, line_height);
            line_height = 0;
            accumulatedWidth += line_width;
            line_width = 0;
          }
          pos = new Point(accumulatedWidth, line_height);
          line_height += snappedDesiredSize.Height;
          line_width = System.Math.Max(line_width, snappedDesiredSize.Width);
        }

        // Children get their rounded size, not the line's height, so shorter tiles are not
        // stretched.
        Rect rect = new Rect(pos, new Size(snappedDesiredSize.Width, snappedDesiredSize.Height));
        child.Arrange(rect);
      }

      return arrangeSize;
    }

    /// <summary>
    /// Content measurement.
    /// </summary>
    /// <param name="constraint">Constraint size that is "cap" to the size.</param>
    protected override Size MeasureOverride(Size constraint) {
      // The base call measures the children so their DesiredSize is current; its result is
      // discarded.
      base.MeasureOverride(constraint);
      bool isHorizontal = Orientation == Orientation.Horizontal;
      double accumulatedWidth = 0;
      double accumulatedHeight = 0;
      double line_width = 0;
      double line_height = 0;

      int count = VisualChildrenCount;
      for (int i = 0; i < count; i++) {
        Visual child = GetVisualChild(i);
        UIElement childIE = child as UIElement;
        if (childIE != null) {
          Size desiredSize = childIE.DesiredSize;
          Size snappedDesiredSize = SnappedUtil.CeilingSize(desiredSize);

          if (isHorizontal) {
            // An infinite constraint never wraps, giving a single line.
            if ((line_width + snappedDesiredSize.Width) > constraint.Width) {
              accumulatedWidth = System.Math.Max(accumulatedWidth, line_width);
              line_width = 0;
              accumulatedHeight += line_height;
              line_height = 0;
            }
            line_width += snappedDesiredSize.Width;
            line_height = System.Math.Max(line_height, snappedDesiredSize.Height);
          } else {
            if ((line_height + snappedDesiredSize.Height) > constraint.Height) {
              accumulatedHeight = System.Math.Max(accumulatedHeight, line_height);
              line_height = 0;
              accumulatedWidth += line_width;
              line_width = 0;
            }
            line_height += snappedDesiredSize.Height;
            line_width = System.Math.Max(line_width, snappedDesiredSize.Width);
          }
        }
      }
      if (!isHorizontal) {
        return new Size((accumulatedWidth + line_width), System.Math.Max(accumulatedHeight, line_height));
      }

      // Horizontal result: width of the widest line and height as the sum of line heights. Lines
      // of 72 by 20 and 35 by 30 give 72 by 50.
      return new Size(System.Math.Max(accumulatedWidth, line_width), (accumulatedHeight + line_height));
    }

  }

  /// <summary>
  /// Replaces the rounding of SnappedElement with SnappedUtil.CeilingSize2.
  /// </summary>
  internal class SnappedElement2 : SnappedElement {
    internal override Size CeilingSize(Size size) {
      return SnappedUtil.CeilingSize2(size, true, true);
    }
  }

}
