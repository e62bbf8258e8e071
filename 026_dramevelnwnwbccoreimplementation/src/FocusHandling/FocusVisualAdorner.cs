/*
 * Draws a focus visual over an element by hosting one Control, styled with the given focus-visual
 * style, as the adorner's only visual child. Measuring and arranging size that child to the
 * adorned element's render size. The adorner itself is clipped, excluded from hit testing and
 * disabled, so it only paints and takes no mouse input.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;

namespace dramevel.nw.nwbc.core.implementation.FocusHandling
{
  public class FocusVisualAdorner : Adorner
  {
    private UIElement _adorderChild;

    public FocusVisualAdorner(UIElement adornedElement, Style focusVisualStyle)
      : base(adornedElement)
    {
      Control control = new Control();
      control.Style = focusVisualStyle;
      _adorderChild = control;
      IsClipEnabled = true;
      IsHitTestVisible = false;
      IsEnabled = false;

      // Registers the control as a visual child; VisualChildrenCount and GetVisualChild report it
      // as index 0, which is how layout and rendering reach it.
      AddVisualChild(_adorderChild);
    }

    protected override Size MeasureOverride(Size constraint)
    {
      // cannot use constraint size because of some strange sizing issues
      Size elementSize = new Size();
      // The adorned element's current render size replaces the incoming constraint, so the focus
      // visual always matches the element it covers.
      elementSize = AdornedElement.RenderSize;
      constraint = elementSize;

      ((UIElement)GetVisualChild(0)).Measure(constraint);
      // use adorned element size
      return elementSize;
    }

    protected override Size ArrangeOverride(Size size)
    {
      Size availSize = base.ArrangeOverride(size);
      ((UIElement)GetVisualChild(0)).Arrange(new Rect(new Point(), availSize));
      return availSize;
    }

    protected override int VisualChildrenCount
    {
      get
      {
        return 1;
      }
    }

    protected override Visual GetVisualChild(int index)
    {
      if (index == 0)
      {
        return _adorderChild;
      }
      else
      {
        throw new System.ArgumentOutOfRangeException("index", index, "FocusVisualAdorner: index Out Of Range");
      }
    }
  }
}
