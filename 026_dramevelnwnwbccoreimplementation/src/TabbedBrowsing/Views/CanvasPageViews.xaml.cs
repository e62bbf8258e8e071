using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Views
{
    /// <summary>The views of the tab pages (new tab, index, history, Edge extensions) the WPF canvas shows.</summary>
    public partial class CanvasPageViews : ResourceDictionary
    {
        public CanvasPageViews()
        {
            InitializeComponent();
        }
    }
}
