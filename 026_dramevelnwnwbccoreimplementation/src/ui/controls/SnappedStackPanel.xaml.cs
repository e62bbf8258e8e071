/*
 * Lays out children in one row or column and passes each child's desired size through CeilingSize
 * in both the measure and the arrange pass, so the size reported to the parent matches the slots
 * the children get. MeasureOverride adds up these sizes along Orientation and takes the largest
 * across it. ArrangeOverride places the children back to back at a running offset. Two internal
 * flags can lift clipping on one axis in GetLayoutClip, and SnappedStackPanel2 uses the raw
 * desired sizes instead.
 */
using System.Collections;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
  internal class SnappedStackPanel : StackPanel {

    private bool _isVerticalClipless;
    private bool _isHorizontalClipless;

    /// <summary>
    /// Each slot is as long as the child's snapped size along the axis and as wide as the whole
    /// arrangeSize across it. For example, with horizontal snapped widths of 30 and 20, the second
    /// child starts at x = 30.
    /// </summary>
    protected override Size ArrangeOverride(Size arrangeSize) {
      double x = 0;
      double y = 0;

      bool isHorizontal = Orientation == Orientation.Horizontal;
      for (int i = 0; i < Children.Count; i++) {
        UIElement child = Children[i];
        Size desiredSize = child.DesiredSize;
        Size snappedDesiredSize = CeilingSize(desiredSize);
        Rect rect = new Rect(new Point(x, y), isHorizontal ? new Size(snappedDesiredSize.Width, arrangeSize.Height) : new Size(arrangeSize.Width, snappedDesiredSize.Height));
        child.Arrange(rect);

        if (isHorizontal) {
          x += snappedDesiredSize.Width;
        } else {
          y += snappedDesiredSize.Height;
        }
      }

      // The full arrangeSize is returned even when the children together take less or more room.
      return arrangeSize;
    }

    protected virtual Size CeilingSize(Size size) {
      return SnappedUtil.CeilingSize(size);
    }

    protected override Geometry GetLayoutClip(Size layoutSlotSize) {
      // Both flags set means no clip at all. So does ClipToBounds being false.
      if (this._isHorizontalClipless && this._isVerticalClipless) {
        return null;
      }
      if (!ClipToBounds) {
        return null;
      }

      Rect rect;
      var source = base.GetLayoutClip(layoutSlotSize);
      // A clipless axis has its rectangle stretched to span -999999 to 999999, so content can
      // overflow that axis while the other axis stays clipped.
      if (source != null && source is RectangleGeometry) {
        rect = (source as RectangleGeometry).Rect;
        if (this._isHorizontalClipless) {
          rect.Width = 1999998;
          rect.X = -999999;
        }
        if (this._isVerticalClipless) {
          rect.Height = 1999998;
          rect.Y = -999999;
        }

        if (!this._isHorizontalClipless && !this._isVerticalClipless) {
          return source;
        }

        return new RectangleGeometry(rect);
      }

      // A null or non-rectangular base clip is passed through unchanged.
      return source;
    }

    internal bool IsVerticalClipless {
      get {
        return this._isVerticalClipless;
      }
      set {
        this._isVerticalClipless = value;
      }
    }

    internal bool IsHorizontalClipless {
      get {
        return this._isHorizontalClipless;
      }
      set {
        this._isHorizontalClipless = value;
      }
    }

    protected override Size MeasureOverride(Size constraint) {
      // The base pass makes every child measure itself, which refreshes DesiredSize. Its result is
      // then discarded. For example, vertical snapped sizes 50x20 and 40x30 give 50x50.
      base.MeasureOverride(constraint);
      bool isHorizontal = Orientation == Orientation.Horizontal;
      double renderWidth = 0;
      double renderHeight = 0;

      int count = VisualChildrenCount;
      for (int i = 0; i < count; i++) {
        Visual child = GetVisualChild(i);
        UIElement childIE = child as UIElement;
        if (childIE != null) {
          Size desiredSize = childIE.DesiredSize;
          Size snappedDesiredSize = CeilingSize(desiredSize);
          if (isHorizontal) {
            renderWidth += snappedDesiredSize.Width;
            renderHeight = System.Math.Max(renderHeight, snappedDesiredSize.Height);
          } else {
            renderWidth = System.Math.Max(renderWidth, snappedDesiredSize.Width);
            renderHeight += snappedDesiredSize.Height;
          }
        }
      }

      return new Size(renderWidth, renderHeight);
    }
    

  }

  /// <summary>
  /// Stack panel that dosent ceil the size
  /// </summary>
  internal class SnappedStackPanel2 : SnappedStackPanel {
    /// <summary>
    /// This type has no snapping: its measure and arrange work on the unrounded desired sizes.
    /// </summary>
    protected override Size CeilingSize(Size size) {
      return size;
    }
  }
}
