using System.Windows;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// The presenter is for modifying the size of TreeViewItem children collection 
    /// in the index page. 
    /// Because in index page, treeView should have the same height as its parent(when the parent is a TreeViewItem)
    /// It also works for the expanded TreeViewItem in Index page.
    /// </summary>
    class IndexPageItemsPresenter : ItemsPresenter
    {
        protected override Size MeasureOverride(Size constraint)
        {
            // Height is left unbounded so the children report their full height, which can exceed
            // the height this presenter is offered.
            Size sizeConstraint = new Size(constraint.Width, double.PositiveInfinity);
            return base.MeasureOverride(sizeConstraint);
        }

        protected override Size ArrangeOverride(Size arrangeSize)
        {
            return base.ArrangeOverride(arrangeSize);
        }
    }
}
