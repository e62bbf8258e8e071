using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>One entry (a work center) of the index page; the index page panel gives all entries the same width within their limits.</summary>
    public class IndexPageNaviItem : ContentControl
    {
    }
}
