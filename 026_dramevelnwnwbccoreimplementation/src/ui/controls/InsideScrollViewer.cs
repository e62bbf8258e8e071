using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// This scrollviewer is for the case, when the scroll viewer is behind another scrollviewer
    /// In that situation, the mousewheel event shouldn't go to the outer scrollviewer, but only
    /// scroll one of them. 
    /// 
    /// Therefore, this special scrollviewer will stop the event when it's scrollbar is active
    /// </summary>
    public class InsideScrollViewer : ScrollViewer
    {
        private ScrollBar verticalScrollbar;

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            // This is null when the template has no scrollbar part of that name, and then the
            // wheel is never handled here.
            verticalScrollbar = GetTemplateChild("PART_VerticalScrollBar") as ScrollBar;
        }

        protected override void OnMouseWheel(MouseWheelEventArgs e)
        {
            // The wheel scrolls this viewer only while its vertical scrollbar is shown and
            // enabled. Otherwise the event is left unprocessed and keeps bubbling to the outer
            // viewer.
            if (verticalScrollbar != null && verticalScrollbar.Visibility == System.Windows.Visibility.Visible && verticalScrollbar.IsEnabled)
            {
                base.OnMouseWheel(e);
            }
        }
    }
}
