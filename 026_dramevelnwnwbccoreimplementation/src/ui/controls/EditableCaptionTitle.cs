using System.Linq;
using System.Windows;
using dramevel.nw.nwbc.core.implementation.ui.controls;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using static dramevel.nw.nwbc.util.win32.Native;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
	/// <summary>
	///   Editable caption title
	/// </summary>

	public class EditableCaptionTitle : EditableTextBlock, INonClientArea
    {

       /// <summary>
       ///   Identifies the <see cref="IsNCMouseOver">IsNCMouseOver</see> dependency propery
       /// </summary>
       public static readonly DependencyProperty IsNCMouseOverProperty =
           DependencyProperty.Register(
              "IsNCMouseOver", typeof(bool), typeof(EditableCaptionTitle), new FrameworkPropertyMetadata(false));

       /// <summary>
       ///   Identifies the <see cref="IsNCPressed">IsNCPressed</see> dependency propery
       /// </summary>
       public static readonly DependencyProperty IsNCPressedProperty =
           DependencyProperty.Register(
              "IsNCPressed", typeof(bool), typeof(EditableCaptionTitle), new FrameworkPropertyMetadata(false));


       /// <summary>
       ///   Identifies the <see cref="HitTestResult">HitTestResult</see> dependency property.
       /// </summary>
       public static readonly DependencyProperty HitTestResultProperty =
          DependencyProperty.Register(
             "HitTestResult", typeof(HT), typeof(EditableCaptionTitle), new FrameworkPropertyMetadata(HT.CLIENT));
        
       /// <summary>
       /// Gets/sets the <see cref="HT"></see> result from a hit test in the NonClientArea.
       /// </summary>
       public HT HitTestResult
       {
          get { return (HT)GetValue(HitTestResultProperty); }
          set { SetValue(HitTestResultProperty, value); }
       }


       /// <summary>Whether a double-click on the title puts it into edit mode.</summary>
       public bool EditableByMouseClick { get; set; } = true;

       // INonClientArea interface implementation
       #region INonClientArea Members

       /// <summary>
       /// Returns a value indicating if a MouseOver is set over the non-client area.
       /// </summary>
       public bool IsNCMouseOver
       {
          get { return (bool)GetValue(IsNCMouseOverProperty); }
          set { SetValue(IsNCMouseOverProperty, value); }
       }

       public bool IsNCPressed
       {
          get { return (bool)GetValue(IsNCPressedProperty); }
          set { SetValue(IsNCPressedProperty, value); }
       }

       HT INonClientArea.HitTest(System.Windows.Point point)
       {
          return HitTestCore(point);
       }

       /// <summary>
       /// Hit-test result for the window's non-client handling; the whole title area gives the same
       /// answer whatever the point.
       /// </summary>
       protected virtual HT HitTestCore(System.Windows.Point point)
       {
          // check if in edit mode
          if (IsInEditMode)
          {
             // In edit mode the title acts as client area so the text box gets clicks and caret
             // placement.
             return HT.CLIENT; // so it can receive mouse events when in edit mode
          }
          else
          {
             // Outside edit mode the title reports itself as caption, so dragging it moves the
             // window like a normal title bar.
             return HT.CAPTION; // so it can be used to move the window
          }
       }

       #endregion

    }
}
