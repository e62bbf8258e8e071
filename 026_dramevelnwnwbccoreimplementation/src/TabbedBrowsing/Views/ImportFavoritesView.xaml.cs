/*
 * Code-behind for the import favorites view, a WPF user control whose constructor only loads its
 * XAML-defined content via InitializeComponent.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Views
{
    /// <summary>
    /// Interaction logic for ImportFavoritesView.xaml
    /// </summary>
    public partial class ImportFavoritesView : System.Windows.Controls.UserControl
    {
        public ImportFavoritesView()
        {
            InitializeComponent();
        }
    }
}
